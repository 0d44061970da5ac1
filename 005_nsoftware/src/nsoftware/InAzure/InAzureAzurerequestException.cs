/*
 * Exception type deriving from InAzureException, with the standard constructors and serialization
 * support. The internal constructor passes a StorageException straight to the base, and
 * GetObjectData only defers to the base, so this type adds no serialized fields.
 */
using System;
using System.Runtime.Serialization;

namespace nsoftware.InAzure {
	[Serializable]
	public class InAzureAzurerequestException : InAzureException {
		public InAzureAzurerequestException () {}
		public InAzureAzurerequestException (String msg) : base (msg) {}
		public InAzureAzurerequestException (String msg, Exception e) : base (msg, e) {}
		protected InAzureAzurerequestException(SerializationInfo info, StreamingContext context) : base(info, context) { }

		/// <summary>
		/// Callers of GetObjectData must hold serialization-formatter permission.
		/// </summary>
		[System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter = true)]
		public override void GetObjectData(SerializationInfo info, StreamingContext context) {
			base.GetObjectData(info, context);
		}

		internal InAzureAzurerequestException(App.Caching.Responses.StorageException ex) : base(ex) {}
	}
}
