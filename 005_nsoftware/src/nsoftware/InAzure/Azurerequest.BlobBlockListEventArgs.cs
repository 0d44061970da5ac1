/*
 * Event data for one block in a block list: an Id string, plus integer BlockType and Size values
 * that read 0 until they are set internally.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobBlockListEventArgs : EventArgs {
		internal string Charset = null;

		internal string _Id = null;
		public string Id {
			get { return _Id; } 
		} /* get Id */

		internal int _BlockType = 0;
		public int BlockType {
			get { return _BlockType; } 
		} /* get BlockType */

		internal int _Size = 0;
		public int Size {
			get { return _Size; } 
		} /* get Size */

		public BlobBlockListEventArgs() {}
	}
}
