/*
 * Event data for the end of an XML element: namespace, element name, QName and an IsEmpty flag,
 * all read-only, with the backing fields filled internally.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestEndElementEventArgs : EventArgs {
		public string Namespace {
			get {
				return _Namespace;
			}
		}

		public string Element {
			get {
				return _Element;
			}
		}

		public string QName {
			get {
				return _QName;
			}
		}

		public bool IsEmpty {
			get {
				return _IsEmpty;
			}
		}
		internal String Charset = null;

		internal string _Namespace;
		internal string _Element;
		internal string _QName;
		internal bool _IsEmpty;
	}
}
