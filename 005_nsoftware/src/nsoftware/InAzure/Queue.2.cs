using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Security;
using App.Caching.Responses;

namespace nsoftware.InAzure {
	/// <summary>
	/// License provider for Queue: at runtime it returns a license built from the saved key,
	/// otherwise it looks up a key and saves it into the context.
	/// </summary>
	internal sealed class QueueExtraValues : LicenseProvider {
		public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions) {
			int i=0;
			ByteLicense kb = null;
			string k = null; // the runtime license once found

			// Without a context neither a saved key can be read nor a found key stored.
			if (null == context)
				return null;

			if (context.UsageMode == LicenseUsageMode.Runtime) {
				k = null; // the runtime license once found
				try {
					// A SecurityException from reading the saved key is swallowed, leaving k null,
					// so the method falls through to the key lookup below.
					k = context.GetSavedLicenseKey(type, null);
				}
				catch (System.Security.SecurityException) {
				}
				if (null != k) {
					// The saved key is encoded with the system default code page and a trailing
					// NUL char is appended before the bytes are wrapped, so the license bytes
					// always end in a zero byte.
					kb = new ByteLicense(System.Text.Encoding.Default.GetBytes(k + (char)0));
					// The cast assumes the licensed instance is a Queue; any other non-null
					// instance makes this throw InvalidCastException, and a null instance throws
					// NullReferenceException on the next line.
					Queue c = (Queue)instance;
					// The raw key string is copied onto the component so it is available after
					// license validation returns.
					c.RuntimeLicense = k;
				}
				if (null != kb)
					return kb;
			}
			
			// Reached at design time, and at runtime when no saved key was read; kb is always null
			// here because a non-null kb has already been returned.
			if (null == kb){ // look up the license key
				k = null;
				// The lookup takes the same 12 that the About editor passes to baseEditValue, and
				// i is passed by reference, so Lookup may change it.
				try {k = LicenseStore.Lookup(12, type, ref i);}
				catch (System.Exception) {/*  if the lookup fails just ignore it */}
				// A key found here is saved into the license context, which at design time lets it
				// be embedded for later runtime reads through GetSavedLicenseKey.
				if (null != k)
					context.SetSavedLicenseKey(type, k);
			}

			// Design-time requests and runtime requests without a saved key both end here, with a
			// license holding no key bytes; null is returned only when the context is null.
			return new ByteLicense(null);
		}
	} 
	

	/**
	 * Class     : AboutQueueTypeEditor
	 * Use       : This class displays the About prompt.
	 */
	[ComVisible(false)]
	public class AboutQueueTypeEditor : ValueEditorBase {

		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) {
			// Delegates to the shared base editor with the same 12 used by the license lookup.
			return baseEditValue(12, context, provider, value);
		}

	}
    


	/// <summary>
	///    <para>The arguments class for the Connected event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The Connected event is fired after a connection with a host is established.</para>
	/// </remarks>
	public class TableConnectedEventArgs : EventArgs {
		/// <summary>
		/// Charset is kept on each args object so byte-valued properties can be converted to text
		/// on demand.
		/// </summary>
		internal string Charset;
		internal int _StatusCode;
		/// <summary>
		///    <para>Returns the status code from the host.</para>
		/// </summary>
		public int StatusCode { get { return _StatusCode; } }

		internal string _Description;
		/// <summary>
		///    <para>Returns the description that accompanied StatusCode.</para>
		/// </summary>
		public string Description { get { return _Description; } }

	}

	/// <summary>
	///    <para>The arguments class for the Disconnected event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The Disconnected event is fired when a connection with a host is broken.</para>
	/// </remarks>
	public class TableDisconnectedEventArgs : EventArgs {
		internal string Charset;
		internal int _StatusCode;
		/// <summary>
		///    <para>Returns the status code from the host.</para>
		/// </summary>
		public int StatusCode { get { return _StatusCode; } }

		internal string _Description;
		/// <summary>
		///    <para>Returns the description that accompanied StatusCode.</para>
		/// </summary>
		public string Description { get { return _Description; } }

	}

	/// <summary>
	///    <para>The arguments class for the EndTransfer event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The EndTransfer event is fired when a transfer finishes.</para>
	/// </remarks>
	public class TableEndTransferEventArgs : EventArgs {
		internal string Charset;
		internal int _Direction;
		/// <summary>
		///    <para>Returns the direction of the transfer.</para>
		/// </summary>
		public int Direction { get { return _Direction; } }

	}

	/// <summary>
	///    <para>The arguments class for the EntityList event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The EntityList event is fired for each entity being listed.</para>
	/// </remarks>
	public class TableEntityListEventArgs : EventArgs {
		internal string Charset;
		internal string _PartitionKey;
		/// <summary>
		///    <para>Returns the current entity's PartitionKey.</para>
		/// </summary>
		public string PartitionKey { get { return _PartitionKey; } }

		internal String _RowKey;
		/// <summary>
		///    <para>Returns the current entity's RowKey.</para>
		/// </summary>
		public String RowKey { get { return _RowKey; } }

		internal String _URL;
		/// <summary>
		///    <para>Returns the current entity's URL.</para>
		/// </summary>
		public String URL { get { return _URL; } }

		internal string _LastModified;
		/// <summary>
		///    <para>Returns the current entity's last modification time.</para>
		/// </summary>
		public string LastModified { get { return _LastModified; } }

	}

	/// <summary>
	///    <para>The arguments class for the Error event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The Error event is fired when information is available about errors that occur during processing.</para>
	/// </remarks>
	public class TableErrorEventArgs : EventArgs {
		internal string Charset;
		internal int _ErrorCode;
		/// <summary>
		///    <para>Returns the error code value.</para>
		/// </summary>
		public int ErrorCode { get { return _ErrorCode; } }

		internal string _Description;
		/// <summary>
		///    <para>Returns a textual description of the error.</para>
		/// </summary>
		public string Description { get { return _Description; } }

	}

	/// <summary>
	///    <para>The arguments class for the Header event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The Header event is fired for a header line returned from the server.</para>
	/// </remarks>
	public class TableHeaderEventArgs : EventArgs {
		internal string Charset;
		internal string _Field;
		/// <summary>
		///    <para>Returns the header field name.</para>
		/// </summary>
		public string Field { get { return _Field; } }

		internal string _Value;
		/// <summary>
		///    <para>Returns the header's value.</para>
		/// </summary>
		public string Value { get { return _Value; } }

	}

	/// <summary>
	///    <para>The arguments class for the SSLServerAuthentication event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The SSLServerAuthentication event is fired when the host's certificate is received.</para>
	/// </remarks>
	public class TableSSLServerAuthenticationEventArgs : EventArgs {
		internal string Charset;
		/// <summary>
		/// The certificate is held as raw bytes; CertEncoded converts them with Charset on every
		/// read.
		/// </summary>
		internal byte[] _CertEncodedB;
		/// <summary>
		///    <para>Returns the host's certificate.</para>
		/// </summary>
		public byte[] CertEncodedB { get { return _CertEncodedB; } }

		/// <summary>
		///    <para>Returns the host's certificate.</para>
		/// </summary>
		public string CertEncoded { get { return TextCodec.BytesToString(CertEncodedB, Charset); } }

		internal string _CertSubject;
		/// <summary>
		///    <para>Returns the subject of the certificate.</para>
		/// </summary>
		public string CertSubject { get { return _CertSubject; } }

		internal string _CertIssuer;
		/// <summary>
		///    <para>Returns the issuer of the certificate.</para>
		/// </summary>
		public string CertIssuer { get { return _CertIssuer; } }

		internal string _Status;
		/// <summary>
		///    <para>Returns the status of the certificate.</para>
		/// </summary>
		public string Status { get { return _Status; } }

		/// <summary>
		/// This is the only settable property among these args, so the handler's choice can be read
		/// back after the event returns.
		/// </summary>
		internal bool _Accept;
		/// <summary>
		///    <para>Indicates whether the certificate should be accepted.</para>
		/// </summary>
		public bool Accept { get { return _Accept; } set { _Accept = value; } }

	}

	/// <summary>
	///    <para>The arguments class for the SSLStatus event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The SSLStatus event shows the progress of the secure connection.</para>
	/// </remarks>
	public class TableSSLStatusEventArgs : EventArgs {
		internal string Charset;
		internal string _Message;
		/// <summary>
		///    <para>Returns the status message.</para>
		/// </summary>
		public string Message { get { return _Message; } }

	}

	/// <summary>
	///    <para>The arguments class for the StartTransfer event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The StartTransfer event is fired when a transfer starts.</para>
	/// </remarks>
	public class TableStartTransferEventArgs : EventArgs {
		internal string Charset;
		internal int _Direction;
		/// <summary>
		///    <para>Returns the direction of the transfer.</para>
		/// </summary>
		public int Direction { get { return _Direction; } }

	}

	/// <summary>
	///    <para>The arguments class for the Status event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The Status event is fired after the host has issued a response.</para>
	/// </remarks>
	public class TableStatusEventArgs : EventArgs {
		internal string Charset;
		internal string _HTTPVersion;
		/// <summary>
		///    <para>Returns the HTTP version.</para>
		/// </summary>
		public string HTTPVersion { get { return _HTTPVersion; } }

		internal int _StatusCode;
		/// <summary>
		///    <para>Returns the status code of the response.</para>
		/// </summary>
		public int StatusCode { get { return _StatusCode; } }

		internal string _Description;
		/// <summary>
		///    <para>Returns the description of the StatusCode.</para>
		/// </summary>
		public string Description { get { return _Description; } }

	}

	/// <summary>
	///    <para>The arguments class for the TableList event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The TableList event is fired for each table being listed.</para>
	/// </remarks>
	public class TableTableListEventArgs : EventArgs {
		internal string Charset;
		internal string _Name;
		/// <summary>
		///    <para>Returns the current table's Name.</para>
		/// </summary>
		public string Name { get { return _Name; } }

		internal String _URL;
		/// <summary>
		///    <para>Returns the current table's URL.</para>
		/// </summary>
		public String URL { get { return _URL; } }

		internal string _LastModified;
		/// <summary>
		///    <para>Returns the table's last modification time.</para>
		/// </summary>
		public string LastModified { get { return _LastModified; } }

	}

	/// <summary>
	///    <para>The arguments class for the Transfer event.</para>
	/// </summary>
	/// <remarks>
	///    <para>The Transfer event is fired while data is being transferred.</para>
	/// </remarks>
	public class TableTransferEventArgs : EventArgs {
		internal string Charset;
		internal int _Direction;
		/// <summary>
		///    <para>Returns the direction of the transfer.</para>
		/// </summary>
		public int Direction { get { return _Direction; } }

		/// <summary>
		/// BytesTransferred is a long, so counts above int.MaxValue are not truncated, while
		/// PercentDone stays an int.
		/// </summary>
		internal long _BytesTransferred;
		/// <summary>
		///    <para>Returns the total number of bytes transferred.</para>
		/// </summary>
		public long BytesTransferred { get { return _BytesTransferred; } }

		internal int _PercentDone;
		/// <summary>
		///    <para>Returns the percent of the total data that has been transferred thus far.</para>
		/// </summary>
		public int PercentDone { get { return _PercentDone; } }

		/// <summary>
		/// TextB exposes the same array the args hold, so a handler that changes its elements
		/// changes what Text returns too.
		/// </summary>
		internal byte[] _TextB;
		/// <summary>
		///    <para>Contains the transferred data.</para>
		/// </summary>
		public byte[] TextB { get { return _TextB; } }

		/// <summary>
		///    <para>Contains the transferred data.</para>
		/// </summary>
		public string Text { get { return TextCodec.BytesToString(TextB, Charset); } }

	}

}
