using System;

namespace nsoftware.InAzure {//QueueMetadataEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueMetadataEventArgs : EventArgs
	{
        #region Fields

        /// <summary>
        /// Unused by this class's getters.
        /// </summary>
        internal string Charset = null;

        internal string _Name = null;

        internal string _Value = null;

        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The name of the metadata element.
        /// </summary>
        public string Name{
            get{ return _Name; }
        }

        /// <summary>
        /// The value of the metadata element.
        /// </summary>
        public string Value{
            // Null if the element has no value assigned.
            get{ return _Value; }
        }
        #endregion //Public Properties
	}
}
