/*
 * Event data for a closed connection: a status code and description, exposed read-only and filled
 * through internal fields.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestDisconnectedEventArgs : EventArgs {
		public int StatusCode {
			get {
				return _StatusCode;
			}
		}

		public string Description {
			get {
				return _Description;
			}
		}
		internal String Charset = null;

		internal int _StatusCode;
		internal string _Description;
	}
}
