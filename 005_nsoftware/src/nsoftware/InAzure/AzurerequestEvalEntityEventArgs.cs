/*
 * Event data for an entity: Entity is read-only, while Value has a setter, so a handler can write
 * a value back through it.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestEvalEntityEventArgs : EventArgs {
		public string Entity {
			get {
				return _Entity;
			}
		}

		public string Value {
			get {
				return _Value;
			}
			set {
				_Value = value;
			}
		}
		internal String Charset = null;

		internal string _Entity;
		internal string _Value;
	}
}
