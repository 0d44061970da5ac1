using System;
using System.ComponentModel;
using System.Security;
using App.Caching.Responses;

namespace nsoftware.InAzure {
  /// <summary>
  ///   The Firewall type.
  /// </summary>
  [TypeConverter(typeof(System.ComponentModel.ExpandableObjectConverter))]
  public class Firewall: IDescriptiveObject, IDisposable,ICloneable {
    /// <summary>
    /// Every property delegates to this inner object, which is shared rather than copied when built
    /// from the internal constructor.
    /// </summary>
    private FirewallSettings obj = null;
    public Firewall() {
      obj = new FirewallSettings();
    }
    /// <summary>
    /// Wraps an existing settings object without copying it, so changes through this wrapper reach
    /// the list or component that owns it.
    /// </summary>
    internal Firewall(FirewallSettings obj) {
      this.obj = obj;
    }
    /// <summary>
    /// Gives the internal lists the shared inner object back.
    /// </summary>
    internal FirewallSettings Unwrap() {
      return obj;
    }

    /// <summary>
    ///   A flag indicating whether to attempt to auto-detect the firewall type.
    /// </summary>
    [DefaultValue(false)]
    public bool AutoDetect {
      get {
        try {
          // Every getter and setter turns StorageException into InAzureException, so callers only
          // ever see the public exception type.
          return obj.GetAutoDetect();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetAutoDetect(value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    /// <summary>
    ///   The type of firewall to connect through.
    /// </summary>
    [DefaultValue(FirewallTypes.fwNone)]
    public FirewallTypes FirewallType {
      get {
        try {
          // The inner value is an int, cast straight to the enum; values without a named member
          // pass through unchanged.
          return (FirewallTypes)obj.GetFirewallType();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetFirewallType((int)value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    /// <summary>
    ///   The fully qualified domain name or IP address of the firewall.
    /// </summary>
    [DefaultValue("")]
    public string Host {
      get {
        try {
          return obj.GetHost();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetHost(value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    /// <summary>
    ///   A password if authentication is to be used when connecting through the firewall.
    /// </summary>
    [DefaultValue("")]
    public string Password {
      get {
        try {
          return obj.GetPassword();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetPassword(value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    /// <summary>
    ///   The TCP port for the firewall.
    /// </summary>
    [DefaultValue(0)]
    public int Port {
      get {
        try {
          return obj.GetPort();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetPort(value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    /// <summary>
    ///   A user name if authentication is to be used when connecting through a firewall.
    /// </summary>
    [DefaultValue("")]
    public string User {
      get {
        try {
          return obj.GetUser();
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
      set {
        try {
          obj.SetUser(value);
        } catch(StorageException e) {
          throw new InAzureException(e);
        }
      }
    }

    /// <summary>
    /// After Dispose obj is null, so any later property access or Clone throws
    /// NullReferenceException.
    /// </summary>
    public void Dispose() {
      if ((obj != null) && (obj is IDisposable)) ((IDisposable)obj).Dispose();
      obj = null;
    }

    /// <summary>
    /// A deep copy: the inner settings are cloned too, so the copy is independent of this wrapper.
    /// </summary>
    public object Clone() {
      return new Firewall((FirewallSettings)obj.Clone());
    }
    [EditorBrowsable(EditorBrowsableState.Never)]
    public string[] GetDescriptiveProps() {
      // When the inner object doesn't describe itself, an empty list and false are reported.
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
