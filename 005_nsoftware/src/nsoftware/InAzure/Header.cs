/*
 * Wraps a NameValuePair as a header with a Field and a Value, both read and written straight
 * through to the wrapped pair, where Field maps to the pair's name. Any StorageException raised by
 * the pair surfaces as InAzureException. Dispose releases the inner pair when it is disposable and
 * clears the reference, and Clone wraps a clone of the inner pair, so the two Header objects do
 * not share a wrapper.
 */
using System;
using System.ComponentModel;
using System.Security;
using App.Caching.Responses;

namespace nsoftware.InAzure {
  /// <summary>
  ///   The Header type.
  /// </summary>
  [TypeConverter(typeof(System.ComponentModel.ExpandableObjectConverter))]
  public class Header: IDescriptiveObject, IDisposable,ICloneable {
    private NameValuePair obj = null;
    public Header() {
      obj = new NameValuePair();
    }
    public Header(System.String field,System.String value) {
      obj = new NameValuePair(field,value);
    }
    internal Header(NameValuePair obj) {
      // Shares the given pair instead of copying it.
      this.obj = obj;
    }
    internal NameValuePair Unwrap() {
      return obj;
    }

    /// <summary>
    ///   The field component of the header.
    /// </summary>
    [DefaultValue("")]
    public string Field {
      get {
        try {
          return obj.GetName();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetName(value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    /// <summary>
    ///   The value component of the header.
    /// </summary>
    [DefaultValue("")]
    public string Value {
      get {
        try {
          return obj.GetValue();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetValue(value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    public void Dispose() {
      if ((obj != null) && (obj is IDisposable)) ((IDisposable)obj).Dispose();
      // After Dispose obj is null, so any property access throws NullReferenceException.
      obj = null;
    }

    public object Clone() {
      return new Header((NameValuePair)obj.Clone());
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public string[] GetDescriptiveProps() {
      // Falls back to an empty array when the inner pair does not implement IDescriptiveObject.
      if (obj is IDescriptiveObject) return ((IDescriptiveObject)obj).GetDescriptiveProps();
      return new string[0];
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public bool GetShouldSerialize() {
      // Reports false when the inner pair cannot describe itself.
      if (obj is IDescriptiveObject) return ((IDescriptiveObject)obj).GetShouldSerialize();
      return false;
    }
  }
}
