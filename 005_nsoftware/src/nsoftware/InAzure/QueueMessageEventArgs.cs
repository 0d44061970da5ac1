using System;

namespace nsoftware.InAzure {//QueueMessageEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueMessageEventArgs : EventArgs
	{
        #region Fields

        /// <summary>
        /// Not read by any member of this class.
        /// </summary>
        internal string Charset = null;

        internal string _Id = null;

        internal string _InsertionTime = null;

        internal string _ExpirationTime = null;

        /// <summary>
        /// Exposed as read-only text; a handler keeps this value to delete the message later.
        /// </summary>
        internal string _PopReceipt = null;

        internal string _TimeNextVisible = null;

        /// <summary>
        /// An int that starts at zero, so a message not yet counted reads as 0.
        /// </summary>
        internal int _DequeueCount = 0;

        internal string _Text = null;

        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The ID of the message.
        /// </summary>
        public string Id{
            get{ return _Id; }
        }

        /// <summary>
        /// The date/time when the message was added to the queue.
        /// </summary>
        public string InsertionTime{
            // Times are passed as raw strings and never parsed here, so callers must convert them
            // themselves.
            get{ return _InsertionTime; }
        }

        /// <summary>
        /// The date/time when the message expires.
        /// </summary>
        public string ExpirationTime{
            get{ return _ExpirationTime; }
        }

        /// <summary>
        /// The pop receipt needed to delete the message.
        /// </summary>
        public string PopReceipt{
            get{ return _PopReceipt; }
        }

        /// <summary>
        /// The date/time when the message will reappear in the queue.
        /// </summary>
        public string TimeNextVisible{
            get{ return _TimeNextVisible; }
        }

        /// <summary>
        /// The number of time the message has been popped (dequeued).
        /// </summary>
        public int DequeueCount{
            get{ return _DequeueCount; }
        }

        /// <summary>
        /// The message text.
        /// </summary>
        public string Text{
            get{ return _Text; }
        }
        #endregion //Public Properties
	}
}
