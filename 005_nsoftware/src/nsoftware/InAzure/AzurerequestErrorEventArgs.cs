/*
 * Event data for an error: a numeric code and description, read-only, with the backing fields
 * filled internally.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestErrorEventArgs : EventArgs {
		public int ErrorCode {
			get {
				return _ErrorCode;
			}
		}

		public string Description {
			get {
				return _Description;
			}
		}
		internal String Charset = null;

		internal int _ErrorCode;
		internal string _Description;
	}
}
