/*
 * Read-only event data carrying processing-instruction text; Charset starts null.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestPIEventArgs : EventArgs {
		public string Text {
			get {
				return _Text;
			}
		}
		internal String Charset = null;

		internal string _Text;
	}
}
