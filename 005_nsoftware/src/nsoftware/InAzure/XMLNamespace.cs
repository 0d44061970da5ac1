/*
 * Wraps an XmlNamespaceCore and exposes its prefix and URI as read-write strings, passing each get
 * and set straight to the inner object and rethrowing StorageException as InAzureException. The
 * public constructors create a new inner object, optionally from a name and a prefix, while the
 * internal constructor and Unwrap let XMLNamespaceList share an existing one. Dispose releases the
 * inner object when it is disposable and nulls the field, and Clone wraps a clone of it.
 */
using System;
using System.ComponentModel;
using System.Security;
using App.Caching.Responses;

namespace nsoftware.InAzure {
  /// <summary>
  ///   The XMLNamespace type.
  /// </summary>
  [TypeConverter(typeof(System.ComponentModel.ExpandableObjectConverter))]
  public class XMLNamespace: IDescriptiveObject, IDisposable,ICloneable {
    private XmlNamespaceCore obj = null;
    public XMLNamespace() {
      obj = new XmlNamespaceCore();
    }
    public XMLNamespace(System.String name,System.String prefix) {
      obj = new XmlNamespaceCore(name,prefix);
    }
    internal XMLNamespace(XmlNamespaceCore obj) {
      // Keeps the given object by reference, so changes through this wrapper show in the stored
      // item.
      this.obj = obj;
    }
    internal XmlNamespaceCore Unwrap() {
      return obj;
    }

    /// <summary>
    ///   A namespace prefix.
    /// </summary>
    [DefaultValue("")]
    public string Prefix {
      get {
        try {
          return obj.GetPrefix();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetPrefix(value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    /// <summary>
    ///   The namespace URI.
    /// </summary>
    [DefaultValue("")]
    public string URI {
      get {
        try {
          return obj.GetUri();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetUri(value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    public void Dispose() {
      if ((obj != null) && (obj is IDisposable)) ((IDisposable)obj).Dispose();
      // With obj cleared, Prefix and URI then throw NullReferenceException.
      obj = null;
    }

    public object Clone() {
      return new XMLNamespace((XmlNamespaceCore)obj.Clone());
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public string[] GetDescriptiveProps() {
      // Returns an empty array when the inner object is not an IDescriptiveObject;
      // GetShouldSerialize returns false in the same case.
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
