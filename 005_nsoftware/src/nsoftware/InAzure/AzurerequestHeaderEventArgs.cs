/*
 * Event data for one header: field name and value, both read-only, with the backing fields filled
 * internally.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestHeaderEventArgs : EventArgs {
		public string Field {
			get {
				return _Field;
			}
		}

		public string Value {
			get {
				return _Value;
			}
		}
		internal String Charset = null;

		internal string _Field;
		internal string _Value;
	}
}
