/*
 * Read-only event data carrying one meta text string; Charset starts null.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestMetaEventArgs : EventArgs {
		public string Text {
			get {
				return _Text;
			}
		}
		internal String Charset = null;

		internal string _Text;
	}
}
