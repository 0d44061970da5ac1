using System;

namespace nsoftware.InAzure {//QueueTransferEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueTransferEventArgs : EventArgs 
	{
        #region Fields

        internal string Charset = null;

        internal int _Direction = 0;

        /// <summary>
        /// A long, so totals above 2 GB do not overflow.
        /// </summary>
        internal long _BytesTransferred = 0;

        /// <summary>
        /// Stored separately from BytesTransferred, and zero by default.
        /// </summary>
        internal int _PercentDone = 0;

        internal byte[] _TextB = null;

        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The direction of the transfer.
        /// </summary>
        public int Direction{
            get{ return _Direction; }
        }

        /// <summary>
        /// The total number of bytes transferred so far.
        /// </summary>
        public long BytesTransferred{
            get{ return _BytesTransferred; }
        }

        /// <summary>
        /// The percent of the download/upload that has been completed.
        /// </summary>
        public int PercentDone{
            get{ return _PercentDone; }
        }
        /// <summary>
        /// A chunk of data being transferred.
        /// </summary>
        public byte[] TextB {
            // Returns the raw chunk with no copy made, so the array may hold only part of the
            // whole transfer.
            get{ return _TextB; }
        }
        /// <summary>
        /// A chunk of data being transferred.
        /// </summary>
        public string Text {   
		get{
					// Decodes each time it is read using Charset; a chunk may cut through a
					// multibyte character, which then decodes incorrectly.
					return App.Caching.Responses.TextCodec.Decode(TextB, Charset);
				}
        }
        #endregion //Public Properties
	}
}
