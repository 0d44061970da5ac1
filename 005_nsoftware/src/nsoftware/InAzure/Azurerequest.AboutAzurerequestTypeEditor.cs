/*
 * A design-time value editor that hands every edit to the inherited EditValueAction, passing the
 * fixed code 14 along with the context, provider and value as received.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Windows.Forms.Design;

using App.Caching.Responses;

namespace nsoftware.InAzure {
		[ComVisible(false)]
		public class AboutAzurerequestTypeEditor : ValueEditorBase {
			public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
			{
				return EditValueAction(14, context, provider, value);
			} /* EditValue */
		} /* AboutAzurerequestTypeEditor */
}
