using System;

namespace nsoftware.InAzure {//QueueSSLStatusEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueSSLStatusEventArgs : EventArgs 
	{
        #region Fields

        /// <summary>
        /// Unused by this class's getters.
        /// </summary>
        internal string Charset = null;

        internal string _Message = null;

        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The message received from the server.
        /// </summary>
        public string Message{
            // Null unless filled before the event is raised.
            get{ return _Message; }
        }
        #endregion //Public Properties
	}
}
