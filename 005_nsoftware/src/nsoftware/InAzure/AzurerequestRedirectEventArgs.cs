/*
 * Event data for a redirect: Location is read-only, and Accept has a setter so a handler can
 * change the decision.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestRedirectEventArgs : EventArgs {
		public string Location {
			get {
				return _Location;
			}
		}

		public bool Accept {
			get {
				return _Accept;
			}
			set {
				_Accept = value;
			}
		}
		internal String Charset = null;

		internal string _Location;
		internal bool _Accept;
	}
}
