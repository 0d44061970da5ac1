/*
 * Progress data for a transfer: Direction, a running byte count held as a long, percent done, and
 * the raw chunk of data that Text decodes on demand.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobTransferEventArgs : EventArgs {
		internal string Charset = null;

		internal int _Direction = 0;
		public int Direction {
			get { return _Direction; } 
		} /* get Direction */

		internal long _BytesTransferred = 0L;
		public long BytesTransferred {
			get { return _BytesTransferred; } 
		} /* get BytesTransferred */

		internal int _PercentDone = 0;
		public int PercentDone {
			get { return _PercentDone; } 
		} /* get PercentDone */

		internal byte[] _TextB = null;
		public byte[] TextB {
			get { return _TextB; } 
		} /* get TextB */

		/// <summary>
		/// Decodes TextB with Charset on every read and stores nothing, so TextB stays the only
		/// copy.
		/// </summary>
		public string Text {
			get { return TextCodec.Decode(TextB, Charset); }
		} /* get Text */

		public BlobTransferEventArgs() {}
	}
}
