using System;
using System.ComponentModel;
using App.Caching.Responses;
namespace nsoftware.InAzure
{
    /// <summary>
    /// Editor for an entity that holds information about the product.
    /// </summary>
    /// <exclude/>
    [System.Runtime.InteropServices.ComVisible(false)]
    public class AboutTableTypeEditor : ValueEditorBase
    {
        /// <summary>
        /// Ignores the value being edited and shows the product's about information, passing the
        /// same product code 13 that the licence lookup uses.
        /// </summary>
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) 
        {
            return this.ShowAbout(13, context, provider, value);
        }
    }
}
