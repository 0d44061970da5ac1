using System;

namespace nsoftware.InAzure {//QueueEndTransferEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueEndTransferEventArgs : EventArgs
	{
        #region Fields

        /// <summary>
        /// Not used by this class, since Direction is a plain integer.
        /// </summary>
        internal string Charset = null;

        internal int _Direction = 0;

        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The direction of the transfer.
        /// </summary>
        public int Direction{
            // Handlers receive a number with no enum attached, so compare it against the same
            // values the start event uses.
            get{ return _Direction; }
        }
        #endregion //Public Properties
	}
}
