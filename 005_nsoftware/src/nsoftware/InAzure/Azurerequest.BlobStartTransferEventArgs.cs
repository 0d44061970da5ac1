/*
 * Event data for the start of a transfer, carrying only an integer Direction that reads 0 until
 * set.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobStartTransferEventArgs : EventArgs {
		internal string Charset = null;

		internal int _Direction = 0;
		public int Direction {
			get { return _Direction; } 
		} /* get Direction */

		public BlobStartTransferEventArgs() {}
	}
}
