/*
 * Read-only event data carrying one comment string; Charset starts null.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestCommentEventArgs : EventArgs {
		public string Text {
			get {
				return _Text;
			}
		}
		internal String Charset = null;

		internal string _Text;
	}
}
