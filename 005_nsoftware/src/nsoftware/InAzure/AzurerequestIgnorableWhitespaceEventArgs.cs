/*
 * Event data carrying ignorable whitespace text; read-only, and Charset starts null.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestIgnorableWhitespaceEventArgs : EventArgs {
		public string Text {
			get {
				return _Text;
			}
		}
		internal String Charset = null;

		internal string _Text;
	}
}
