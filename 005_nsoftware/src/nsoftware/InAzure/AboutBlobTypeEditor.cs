/*
 * Design-time value editor that forwards each edit request, together with the number 11, to the
 * shared base editor's EditValue overload.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;

namespace nsoftware.InAzure {
    /// <exclude/>
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    public class AboutBlobTypeEditor : App.Caching.Responses.ValueEditorBase 
	{
		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
			return base.EditValue(11, context, provider, value);
		}
	}
}
