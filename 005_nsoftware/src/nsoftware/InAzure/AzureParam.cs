/*
 * Wraps a QueryParameter and exposes its name and value as read-only strings, turning any
 * StorageException from the inner object into InAzureException. The internal constructor and
 * Unwrap let AzureParamList store the inner object and rebuild a wrapper around it on demand.
 * Dispose and Clone act on the inner object, and the descriptive-object calls forward to it when
 * it supports them.
 */
using System;
using System.ComponentModel;
using System.Security;
using App.Caching.Responses;

namespace nsoftware.InAzure {
  /// <summary>
  ///   The AzureParam type.
  /// </summary>
  [TypeConverter(typeof(System.ComponentModel.ExpandableObjectConverter))]
  public class AzureParam: IDescriptiveObject, IDisposable,ICloneable {
    private QueryParameter obj = null;
    public AzureParam() {
      obj = new QueryParameter();
    }
    internal AzureParam(QueryParameter obj) {
      // Keeps the given object by reference; no copy is made here.
      this.obj = obj;
    }
    internal QueryParameter Unwrap() {
      return obj;
    }

    /// <summary>
    ///   The parameter's name.
    /// </summary>
    [DefaultValue("")]
    public string Name {
      get {
        try {
          return obj.GetName();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    /// <summary>
    ///   The parameter's value.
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
    }

    public void Dispose() {
      if ((obj != null) && (obj is IDisposable)) ((IDisposable)obj).Dispose();
      // With obj cleared, later reads of Name or Value throw NullReferenceException.
      obj = null;
    }

    public object Clone() {
      return new AzureParam((QueryParameter)obj.Clone());
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public string[] GetDescriptiveProps() {
      if (obj is IDescriptiveObject) return ((IDescriptiveObject)obj).GetDescriptiveProps();
      return new string[0];
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public bool GetShouldSerialize() {
      if (obj is IDescriptiveObject) return ((IDescriptiveObject)obj).GetShouldSerialize();
      return false;
    }
  }
}
