/*
 * A serializable exception type for blob operations that adds no state of its own. Each of its
 * constructors passes its arguments straight to InAzureException.
 */
using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters;
using App.Caching.Responses;

namespace nsoftware.InAzure {
	[Serializable]
    public class InAzureBlobException : InAzureException {
        public InAzureBlobException() {}
        public InAzureBlobException(string msg) : base(msg) {}
        public InAzureBlobException(string msg, Exception e) : base(msg, e) {}

        /// <summary>
        /// The serialization constructor lets the type be rebuilt on deserialization, restoring
        /// only what the base class stored.
        /// </summary>
        protected InAzureBlobException(SerializationInfo info, StreamingContext context) : base(info, context) {}

        [System.Security.Permissions.SecurityPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter=true)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context) {
            base.GetObjectData(info, context);
        }
    
		/// <summary>
		/// Internal, so only code in this assembly can wrap a StorageException this way.
		/// </summary>
		internal InAzureBlobException(StorageException e) : base(e) {}
	}
}
