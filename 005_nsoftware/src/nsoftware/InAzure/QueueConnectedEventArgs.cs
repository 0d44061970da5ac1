using System;

namespace nsoftware.InAzure {//QueueConnectedEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueConnectedEventArgs : EventArgs 
	{
        #region Fields

        /// <summary>
        /// Charset is internal and has no public getter, so handlers cannot see which encoding the
        /// event used.
        /// </summary>
        internal string Charset = null;

        internal int _StatusCode = 0;

        internal string _Description = null;


        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The status code of the connect.
        /// </summary>
        public int StatusCode{
            // Reads only; the value is fixed before the event is raised and handlers cannot change
            // it.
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
