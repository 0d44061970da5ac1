using System;
using System.ComponentModel;
using System.Drawing.Design;

namespace App.Caching.Responses
{
    // The licence store. This build holds no key format and no key list, so no key is known:
    // every check refuses (LicenseException) and no lookup finds a key.
    internal static class LicenseStore
    {
        static LicenseException Refuse(Type type, string key)
        {
            return new LicenseException(type, null, key == null
                ? "No licence key is installed for " + type.Name + "."
                : "The licence key given for " + type.Name + " is not valid.");
        }

        public static void SetRuntimeKey(int product, Type type, string key) { throw Refuse(type, key); }
        public static void ValidateRuntimeKey(int product, Type type, string key) { throw Refuse(type, key); }
        public static void CheckRuntimeLicense(int product, Type type, string key) { throw Refuse(type, key); }

        static string NotFound(ref int fault) { fault = 1; return null; }
        public static string GetLicenseKey(int product, Type type, ref int fault) { return NotFound(ref fault); }
        public static string GetLicenseInfo(int product, Type type, ref int fault) { return NotFound(ref fault); }
        public static string GetRuntimeKey(int product, Type type, ref int fault) { return NotFound(ref fault); }
        public static string GetRuntimeLicense(int product, Type type, ref int fault) { return NotFound(ref fault); }
        public static string Lookup(int product, Type type, ref int fault) { return NotFound(ref fault); }

        // No process-wide licence exists without a known key.
        public static bool IsProcessLicensed() { return false; }
    }

    internal class ByteLicense : License
    {
        readonly byte[] key;
        public ByteLicense(byte[] key) { this.key = key; }
        public override string LicenseKey
        {
            get { return key == null ? null : System.Text.Encoding.Default.GetString(key).TrimEnd('\0'); }
        }
        public override void Dispose() { }
    }

    internal static class NodeInfo
    {
        public static string GetNodeId() { return Environment.MachineName; }
    }

    // Base of the About editors of the four components (product codes 11 to 14): the value is left as it is.
    public class ValueEditorBase : UITypeEditor
    {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) { return UITypeEditorEditStyle.Modal; }
        public object EditValue(int product, ITypeDescriptorContext context, IServiceProvider provider, object value) { return value; }
        public object baseEditValue(int product, ITypeDescriptorContext context, IServiceProvider provider, object value) { return value; }
        public object ShowAbout(int product, ITypeDescriptorContext context, IServiceProvider provider, object value) { return value; }
        public object EditValueAction(int product, ITypeDescriptorContext context, IServiceProvider provider, object value) { return value; }
    }
}

namespace nsoftware.InAzure
{
    // Runtime licence context used while a component validates inside a web host.
    internal class RuntimeLicenseContext : LicenseContext
    {
        public override LicenseUsageMode UsageMode { get { return LicenseUsageMode.Runtime; } }
    }
}
