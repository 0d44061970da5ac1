using System;

namespace nsoftware.InAzure {//QueueHeaderEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueHeaderEventArgs : EventArgs
	{
        #region Fields

        /// <summary>
        /// Unused here, because Field and Value are stored as ready strings.
        /// </summary>
        internal string Charset = null;

        internal string _Field = null;

        internal string _Value = null;

        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// A field from the header.
        /// </summary>
        public string Field{
            get{ return _Field; }
        }

        /// <summary>
        /// The value of the field.
        /// </summary>
        public string Value{
            // Null unless set before the event is raised, so handlers should allow for a missing
            // value.
            get{ return _Value; }
        }
        #endregion //Public Properties
	}
}
