using System;

namespace nsoftware.InAzure {//QueueQueueListEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueQueueListEventArgs : EventArgs
	{
        #region Fields

        /// <summary>
        /// Unused by this class's getters.
        /// </summary>
        internal string Charset = null;

        internal string _Name = null;

        internal string _URL = null;

        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The name of the queue.
        /// </summary>
        public string Name{
            get{ return _Name; }
        }

        /// <summary>
        /// The URL for the queue.
        /// </summary>
        public string URL{
            // Given as a raw string; no check is made that it is a well-formed URL.
            get{ return _URL; }
        }
        #endregion //Public Properties
	}
}
