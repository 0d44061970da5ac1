/*
 * Event data for a special section: its identifier and text, both read-only, with the backing
 * fields filled internally.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestSpecialSectionEventArgs : EventArgs {
		public string SectionId {
			get {
				return _SectionId;
			}
		}

		public string Text {
			get {
				return _Text;
			}
		}
		internal String Charset = null;

		internal string _SectionId;
		internal string _Text;
	}
}
