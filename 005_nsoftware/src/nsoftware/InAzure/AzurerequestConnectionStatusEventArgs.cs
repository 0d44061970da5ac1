/*
 * Event data for a connection status change: the event name, status code and description, exposed
 * read-only, while the backing fields stay internal for filling.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestConnectionStatusEventArgs : EventArgs {
		public string ConnectionEvent {
			get {
				return _ConnectionEvent;
			}
		}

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

		internal string _ConnectionEvent;
		internal int _StatusCode;
		internal string _Description;
	}
}
