using System;

namespace nsoftware.InAzure {//QueueStatusEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueStatusEventArgs : EventArgs 
	{
        #region Fields

        /// <summary>
        /// Unused by this class's getters.
        /// </summary>
        internal string Charset = null;

        internal string _HTTPVersion = null;

        internal int _StatusCode = 0;

        internal string _Description = null;


        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The HTTP version of the response sent by the server.
        /// </summary>
        public string HTTPVersion{
            // Kept as text, the way the server's status line gives it.
            get{ return _HTTPVersion; }
        }

        /// <summary>
        /// The status code of the status line sent by the server.
        /// </summary>
        public int StatusCode{
            // Zero by default; a real status line always fills it in.
            get{ return _StatusCode; }
        }

        /// <summary>
        /// A description of the status code.
        /// </summary>
        public string Description{
            get{ return _Description; }
        }
        #endregion //Public Properties
	}
}
