using System;

namespace nsoftware.InAzure {//QueueStartTransferEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueStartTransferEventArgs : EventArgs
	{
        #region Fields

        /// <summary>
        /// Not read in this class.
        /// </summary>
        internal string Charset = null;

        internal int _Direction = 0;

        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// Direction of the transfer.
        /// </summary>
        public int Direction{
            // The same integer convention as the end and transfer events, so handlers can pair
            // them.
            get{ return _Direction; }
        }
        #endregion //Public Properties
	}
}
