/*
 * Event data holding raw bytes in TextB; Text decodes them with TextCodec using Charset, which
 * starts null.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestCharactersEventArgs : EventArgs {
		public byte[] TextB {
			get {
				return _TextB;
			}
		}

		public string Text {
			get {
				return App.Caching.Responses.TextCodec.GetString(TextB, Charset);
			}
		}
		internal String Charset = null;

		internal byte[] _TextB;
	}
}
