using System;

namespace nsoftware.InAzure {//QueueDisconnectedEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueDisconnectedEventArgs : EventArgs 
	{
        #region Fields

        /// <summary>
        /// Kept for parity with the other event arguments; nothing in this class reads it.
        /// </summary>
        internal string Charset = null;

        internal int _StatusCode = 0;

        internal string _Description = null;


        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The status code of the connection closed event.
        /// </summary>
        public int StatusCode{
            // Stays zero unless internal code sets the backing field before raising the event.
            get{ return _StatusCode; }
        }

        /// <summary>
        /// The description of the status code.
        /// </summary>
        public string Description{
            get{ return _Description; }
        }
        #endregion //Public Properties
	}
}
