using System;

namespace nsoftware.InAzure {//QueueErrorEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueErrorEventArgs : EventArgs 
	{
        #region Fields

        /// <summary>
        /// Unused here; Description is stored as text already decoded.
        /// </summary>
        internal string Charset = null;

        internal int _ErrorCode = 0;

        internal string _Description = null;


        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The error code.
        /// </summary>
        public int ErrorCode{
            // Defaults to zero, so a zero code may mean the field was never filled.
            get{ return _ErrorCode; }
        }

        /// <summary>
        /// A description of the error.
        /// </summary>
        public string Description{
            get{ return _Description; }
        }
        #endregion //Public Properties
	}
}
