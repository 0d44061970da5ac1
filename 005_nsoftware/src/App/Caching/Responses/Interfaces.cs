/*
 * Declares the contracts the rest of the program codes against, with no behaviour of its own. They
 * cover event sinks for connections, transfers, XML parsing and queue, table and blob listings;
 * reader, writer and stream shapes; key and byte-source types; and the certificate store. Several
 * interfaces extend others, so an implementer must supply the inherited members too. As an
 * IRsaKey, RsaKeyNumbers also answers GetBytes and GetInfoResult; as an IDsaKey, DsaKeyNumbers
 * answers GetFactory and GetBytes. CertificateStoreProvider implements ICertificateStore, and
 * DescriptiveObjectBase implements IDescriptiveObject.
 */
using System;
namespace App.Caching.Responses {
	/// <summary>
	/// The combined contracts for streams and clients follow. Each GetXResult accessor exposes a
	/// separate async result. Implementations must return the one matching the name.
	/// </summary>
	internal interface IDsaKey : IStreamProvider, IPrivateKey, IByteSource {
		/// <summary>
		/// DsaKeyNumbers returns null here, so callers must allow for a missing result.
		/// </summary>
		IAsyncResult2 GetSourceResult();
		/// <summary>
		/// Gives the P, Q, G and Y numbers; in DsaKeyNumbers, GetY returns the same value as
		/// GetParameters().GetY().
		/// </summary>
		DsaParameterSet GetParameters();
		System.Numerics.BigInteger GetY();
	}
	/// <summary>
	/// DsaKeyNumbers, which gets this member through IDsaKey, returns null from GetFactory.
	/// </summary>
	internal interface IStreamProvider {
		IStreamFactory GetFactory();
	}
	/// <summary>
	/// Three separate async results, each fetched through its own accessor.
	/// </summary>
	internal interface IStreamFactory {
		IAsyncResult2 GetFirstResult();
		IAsyncResult2 GetSecondResult();
		IAsyncResult2 GetThirdResult();
	}
	/// <summary>
	/// Because it is an IPublicKey, an implementation can be returned wherever IPublicKey is
	/// expected, such as from GetPublicKey or OpenChannel.
	/// </summary>
	internal interface IStreamSink : IStreamProvider, IPublicKey, IByteSource {
		IAsyncResult2 GetSinkResult();
	}
	/// <summary>
	/// Five overloads told apart by argument types: the first takes an offset and length into data,
	/// and the second takes a flag in their place.
	/// </summary>
	internal interface IRequestWriter {
		void Write(byte[] data, string first, string second, string third, int offset, int length);
		void Write(byte[] data, string first, string second, string third, bool flag);
		void Write(string text, int code, string description, int flags);
		void Write(int code, string description);
		void Write(string text);
	}
	/// <summary>
	/// Read and Write take the usual buffer, offset and count; WriteAt adds a flags argument, like
	/// IEntityProperties.WriteAt.
	/// </summary>
	internal interface IResponseWriter {
		bool IsOpen();
		int Read(byte[] buffer, int offset, int count);
		void Write(byte[] buffer, int offset, int count);
		void WriteAt(byte[] buffer, int offset, int count, int flags);
		object GetOwner();
		void SetDataStream(IDataStream stream);
		void SetHost(string value);
		void SetPath(string value);
		void SetOpen(bool value);
		/// <summary>
		/// Takes the Certificate2 wrapper, the same type that GetChain returns.
		/// </summary>
		void SetCertificate(Certificate2 certificate);
		void SetOwner(object owner);
		void SetTimeout(int value);
		void SetOptions(IRequestOptions options);
		void SetSecure(bool value);
		void SetPersistent(bool value);
		void SetEntityWriter(IEntityWriter writer);
		void Reset();
		void SetAsync(bool value);
	}
	/// <summary>
	/// IBlobStream already brings in IPublicKey, IByteSource and IBlobInfo, so listing them again
	/// adds no members. An implementer supplies the six numbered results plus GetStreamResult,
	/// GetInfoResult and GetBytes.
	/// </summary>
	internal interface IBlobSource : IBlobStream, IPublicKey, IByteSource, IBlobInfo {
		IAsyncResult2 GetFirstResult();
		IAsyncResult2 GetSecondResult();
		IAsyncResult2 GetThirdResult();
		IAsyncResult2 GetFourthResult();
		IAsyncResult2 GetFifthResult();
		IAsyncResult2 GetSixthResult();
	}
	/// <summary>
	/// RsaKeyNumbers implements this. GetModulus and GetExponent are positive BigIntegers built
	/// from the exported big-endian bytes, GetBytes returns the raw modulus, and GetQueryResult and
	/// GetInfoResult both return null.
	/// </summary>
	internal interface IRsaKey : IPrivateKey, IByteSource, IBlobInfo {
		IAsyncResult2 GetQueryResult();
		System.Numerics.BigInteger GetExponent();
		System.Numerics.BigInteger GetModulus();
	}
	/// <summary>
	/// What the bytes mean depends on the implementer: RsaKeyNumbers gives the modulus and
	/// DsaKeyNumbers an empty array.
	/// </summary>
	internal interface IByteSource {
		byte[] GetBytes();
	}
	internal interface IBlobStream : IPublicKey, IByteSource, IBlobInfo {
		IAsyncResult2 GetStreamResult();
	}
	internal interface IBlobInfo {
		IAsyncResult2 GetInfoResult();
	}
	/// <summary>
	/// The parse callbacks from OnCharacters to OnStartPrefixMapping take the same arguments as the
	/// matching Fire members of IXmlEvents; only this interface has OnSetCookie.
	/// </summary>
	internal interface IBlobCommands {
		void OnConnected(int statusCode, string description);
		void OnConnectionStatus(string connectionEvent, int statusCode, string description);
		void OnDisconnected(int statusCode, string description);
		void OnHeader(string field, string value);
		/// <summary>
		/// The accept array is an out-parameter for handlers: an element written by the handler is
		/// read back by the caller after the call.
		/// </summary>
		void OnRedirect(string location, bool[] accept);
		void OnSetCookie(string name, string value, string expires, string domain, string path, bool secure);
		void OnStatus(string httpVersion, int statusCode, string description);
		/// <summary>
		/// Character data arrives as bytes, unlike OnComment and the other text callbacks, which
		/// take strings.
		/// </summary>
		void OnCharacters(byte[] text);
		void OnComment(string text);
		/// <summary>
		/// isEmpty is passed to both the start and the end element callbacks.
		/// </summary>
		void OnEndElement(string ns, string element, string qName, bool isEmpty);
		void OnEndPrefixMapping(string prefix);
		void OnError(int errorCode, string description);
		/// <summary>
		/// value is an array so that a handler can supply the replacement text through its element.
		/// </summary>
		void OnEvalEntity(string entity, string[] value);
		void OnIgnorableWhitespace(string text);
		void OnMeta(string text);
		void OnPI(string text);
		void OnSpecialSection(string sectionId, string text);
		void OnStartElement(string ns, string element, string qName, bool isEmpty);
		void OnStartPrefixMapping(string prefix, string uri);
	}
	/// <summary>
	/// Repeats the connection, header, redirect, cookie, status and error callbacks of
	/// IBlobCommands with the same arguments, and adds transfer start, progress and end.
	/// </summary>
	internal interface IStatusEvents {
		void OnConnected(int statusCode, string description);
		void OnConnectionStatus(string connectionEvent, int statusCode, string description);
		void OnDisconnected(int statusCode, string description);
		/// <summary>
		/// direction is an int, the same kind of value passed to OnStartTransfer and OnTransfer.
		/// </summary>
		void OnEndTransfer(int direction);
		void OnError(int errorCode, string description);
		void OnHeader(string field, string value);
		void OnRedirect(string location, bool[] accept);
		void OnSetCookie(string name, string value, string expires, string domain, string path, bool secure);
		void OnStatus(string httpVersion, int statusCode, string description);
		void OnStartTransfer(int direction);
		/// <summary>
		/// bytesTransferred is a long so that transfers over 2 GB do not overflow.
		/// </summary>
		void OnTransfer(int direction, long bytesTransferred, int percentDone, byte[] text);
	}
	/// <summary>
	/// A smaller event set for incoming data: OnDataIn carries a flag telling whether the bytes end
	/// a line, and OnReadyToSend takes no arguments.
	/// </summary>
	internal interface IMessageEvents {
		void OnConnected(int statusCode, string description);
		void OnConnectionStatus(string connectionEvent, int statusCode, string description);
		void OnDataIn(byte[] text, bool endOfLine);
		void OnDisconnected(int statusCode, string description);
		void OnError(int errorCode, string description);
		void OnReadyToSend();
	}
	internal interface IErrorEvents {
		void OnError(int errorCode, string description);
		void OnComplete(int code);
	}
	/// <summary>
	/// Append takes a range of a caller's buffer, while GetBytes returns the collected bytes as one
	/// array and GetLength their count as a long.
	/// </summary>
	internal interface IByteReader {
		void Append(byte[] buffer, int offset, int count);
		byte[] GetBytes();
		long GetLength();
	}
	internal interface IEntityEvents {
		void WriteBytes(byte[] data);
		void WriteLine(string text);
		void RaiseError(int code, string description);
		void WriteWarning(string message);
		void WriteStatus(string message);
	}
	/// <summary>
	/// The first eight members here match IQueueEvents and IAzureBlobEvents in name and arguments,
	/// so one handler can serve all three. Each interface then adds its own listing events and the
	/// two SSL events.
	/// </summary>
	internal interface ITableEvents {
		void FireConnected(int statusCode, string description);
		void FireDisconnected(int statusCode, string description);
		void FireHeader(string field, string value);
		void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text);
		void FireError(int errorCode, string description);
		void FireStartTransfer(int direction);
		void FireEndTransfer(int direction);
		void FireStatus(string httpVersion, int statusCode, string description);
		/// <summary>
		/// The entity's keys, timestamp and etag all arrive as strings.
		/// </summary>
		void FireEntityList(string partitionKey, string rowKey, string timestamp, string etag);
		void FireTableList(string name, string id, string lastUpdated);
		void FireSSLStatus(string message);
		/// <summary>
		/// certEncoded carries the server certificate's encoded bytes next to its subject and
		/// issuer text. The same five arguments appear in every FireSSLServerAuthentication and in
		/// IEntityWriter.OnServerAuthentication.
		/// </summary>
		void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
	}
	/// <summary>
	/// Fire-form counterpart of IBlobCommands, without the cookie event but with the two SSL
	/// events.
	/// </summary>
	internal interface IXmlEvents {
		void FireConnected(int statusCode, string description);
		void FireConnectionStatus(string connectionEvent, int statusCode, string description);
		void FireDisconnected(int statusCode, string description);
		void FireHeader(string field, string value);
		void FireRedirect(string location, bool[] accept);
		void FireStatus(string httpVersion, int statusCode, string description);
		void FireCharacters(byte[] text);
		void FireComment(string text);
		void FireEndElement(string ns, string element, string qName, bool isEmpty);
		void FireEndPrefixMapping(string prefix);
		void FireError(int errorCode, string description);
		void FireEvalEntity(string entity, string[] value);
		void FireIgnorableWhitespace(string text);
		void FireMeta(string text);
		void FirePI(string text);
		void FireSpecialSection(string sectionId, string text);
		void FireStartElement(string ns, string element, string qName, bool isEmpty);
		void FireStartPrefixMapping(string prefix, string uri);
		void FireSSLStatus(string message);
		void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
	}
	internal interface IQueueEvents {
		void FireConnected(int statusCode, string description);
		void FireDisconnected(int statusCode, string description);
		void FireHeader(string field, string value);
		void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text);
		void FireError(int errorCode, string description);
		void FireStartTransfer(int direction);
		void FireEndTransfer(int direction);
		void FireStatus(string httpVersion, int statusCode, string description);
		/// <summary>
		/// The times and popReceipt are passed as strings just as received, so callers parse them
		/// themselves.
		/// </summary>
		void FireMessage(string id, string insertionTime, string expirationTime, string popReceipt, string timeNextVisible, int dequeueCount, string text);
		/// <summary>
		/// Each listed queue is reported by its name and URL.
		/// </summary>
		void FireQueueList(string name, string url);
		void FireMetadata(string name, string value);
		void FireSSLStatus(string message);
		void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
	}
	internal interface IAzureBlobEvents {
		void FireConnected(int statusCode, string description);
		void FireDisconnected(int statusCode, string description);
		void FireHeader(string field, string value);
		void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text);
		void FireError(int errorCode, string description);
		void FireStartTransfer(int direction);
		void FireEndTransfer(int direction);
		void FireStatus(string httpVersion, int statusCode, string description);
		/// <summary>
		/// blockType carries a TBlockTypes value as an int.
		/// </summary>
		void FireBlockList(string blockId, int size, int blockType);
		/// <summary>
		/// lastModified and etag arrive as strings, unparsed.
		/// </summary>
		void FireContainerList(string name, string url, string lastModified, string etag);
		/// <summary>
		/// Unlike IQueueEvents.FireMetadata, this form also carries a level string.
		/// </summary>
		void FireMetadata(string name, string value, string level);
		void FirePrefixList(string prefix, string containerName);
		/// <summary>
		/// length is a long because blob sizes can exceed the int range.
		/// </summary>
		void FireBlobList(string name, string url, string snapshot, string lastModified, string etag, string blobType, long length, string contentType, string contentEncoding, string contentLanguage, string contentMD5, string cacheControl);
		void FireSSLStatus(string message);
		void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
	}
	/// <summary>
	/// SSL callbacks in On form, with the same arguments as FireSSLStatus and
	/// FireSSLServerAuthentication above.
	/// </summary>
	internal interface IEntityWriter {
		void OnSSLStatus(string message);
		void OnServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
	}
	/// <summary>
	/// Every setter here has a matching getter, so implementations should round-trip each value.
	/// </summary>
	internal interface IEntityAccessor {
		void SetRemoteHost(string value);
		string GetRemoteHost();
		void SetRemotePort(int value);
		int GetRemotePort();
		void SetLocalPort(int value);
		int GetLocalPort();
		void SetTimeout(int value);
		int GetTimeout();
		void SetConnected(bool value);
		bool IsConnected();
		/// <summary>
		/// IsSecure and IsReady can only be read through this interface; no setter pairs with
		/// either.
		/// </summary>
		bool IsSecure();
		bool IsReady();
		void SetCertificate(Certificate2 certificate);
		Certificate2 GetCertificate();
	}
	/// <summary>
	/// Each numbered accessor pairs with its setter of the same number. Flag1 has no setter and
	/// Flag14 and Flag18 have no getter, so code should not expect the missing halves.
	/// </summary>
	internal interface IEntityProperties {
		/// <summary>
		/// Tag is typed object, so any value can be attached through this getter and setter.
		/// </summary>
		object GetTag();
		void SetTag(object value);
		string GetText1();
		void SetText1(string value);
		int GetNumber1();
		void SetNumber1(int value);
		string GetText2();
		void SetText2(string value);
		int GetNumber2();
		void SetNumber2(int value);
		bool GetFlag1();
		bool GetFlag2();
		void SetFlag2(bool value);
		bool GetFlag3();
		void SetFlag3(bool value);
		/// <summary>
		/// Size is a long, unlike the numbered properties, which are int.
		/// </summary>
		long GetSize();
		void SetSize(long value);
		bool GetFlag4();
		void SetFlag4(bool value);
		bool GetFlag5();
		void SetFlag5(bool value);
		bool GetFlag6();
		void SetFlag6(bool value);
		bool GetFlag7();
		void SetFlag7(bool value);
		int GetNumber3();
		void SetNumber3(int value);
		bool GetFlag8();
		void SetFlag8(bool value);
		bool GetFlag9();
		void SetFlag9(bool value);
		int GetNumber4();
		void SetNumber4(int value);
		bool GetFlag10();
		void SetFlag10(bool value);
		bool GetFlag11();
		void SetFlag11(bool value);
		bool GetFlag12();
		void SetFlag12(bool value);
		int GetNumber5();
		void SetNumber5(int value);
		int GetNumber6();
		void SetNumber6(int value);
		int GetNumber7();
		void SetNumber7(int value);
		int GetNumber8();
		void SetNumber8(int value);
		/// <summary>
		/// Data round-trips a byte array, whereas SetBuffer also takes an array but has no getter.
		/// </summary>
		byte[] GetData();
		void SetData(byte[] value);
		int GetNumber9();
		void SetNumber9(int value);
		bool GetFlag13();
		void SetFlag13(bool value);
		void SetFlag14(bool value);
		bool GetFlag15();
		void SetFlag15(bool value);
		bool GetFlag16();
		void SetFlag16(bool value);
		bool GetFlag17();
		void SetFlag17(bool value);
		void Reset();
		void SetFlag18(bool value);
		/// <summary>
		/// Sets two flags together in one call.
		/// </summary>
		void SetFlags(bool first, bool second);
		void SetBuffer(byte[] value);
		void Write(byte[] buffer, int offset, int count);
		void WriteAt(byte[] buffer, int offset, int count, int flags);
		int GetCount();
		void Send(byte[] data);
		void Close();
		/// <summary>
		/// The response writer is set and read through this pair; IResponseWriter keeps its own
		/// owner through SetOwner and GetOwner.
		/// </summary>
		void SetResponseWriter(IResponseWriter writer);
		IResponseWriter GetResponseWriter();
		void Abort();
		/// <summary>
		/// AddError, SetError and RaiseError all take a StorageException, the exception type the
		/// certificate code throws.
		/// </summary>
		void AddError(StorageException error);
		void SetError(StorageException error);
		/// <summary>
		/// This Write overload carries a final flag instead of an offset and count.
		/// </summary>
		void Write(byte[] data, bool final);
		void RaiseError(StorageException error);
		void Disconnect();
		void SendCommand(int code, byte[] data);
	}
	internal interface IDataStream {
		int Read(byte[] buffer, int offset, int count);
		/// <summary>
		/// Processes the count bytes starting at offset, while start and length mark a sub-range
		/// within them.
		/// </summary>
		void Process(byte[] buffer, int offset, int count, int start, int length);
		void Write(byte[] data);
		/// <summary>
		/// Fail takes the error as a StorageException, while Complete ends the stream without
		/// arguments.
		/// </summary>
		void Fail(StorageException error);
		void Complete();
		/// <summary>
		/// The overload with no argument performs a plain flush, and Flush(bool) lets the caller
		/// mark the final flush.
		/// </summary>
		void Flush(bool final);
		void Flush();
	}
	internal interface IBufferWriter {
		void Write(byte[] buffer, int offset, int count);
	}
	/// <summary>
	/// DescriptiveObjectBase implements this, returning an empty array and false.
	/// </summary>
	internal interface IDescriptiveObject {
		string[] GetDescriptiveProps();
		bool GetShouldSerialize();
	}
	/// <summary>
	/// Used by the list and enumerator to convert inner items into public wrappers. It must accept
	/// any non-null item that the inner list holds.
	/// </summary>
	internal delegate object WrapFunc(object value);
	/// <summary>
	/// CertificateStoreProvider implements this. In that class the store, load and query members at
	/// the end work, while most connection-style members throw StorageException 271.
	/// </summary>
	internal interface ICertificateStore {
		/// <summary>
		/// Open and Reopen take the same arguments in the same order. Keep the two signatures in
		/// step.
		/// </summary>
		void Open(string host, int port, int timeout, Certificate2 certificate, CertificateInfo entity, ItemList items, string user, int flags, string password);
		void SetAuthInfo(IAuthInfo info);
		void SetAccount(string value);
		/// <summary>
		/// CertificateStoreProvider sends both CreateEntity overloads to Load; the string form
		/// passes UTF-8 bytes.
		/// </summary>
		CertificateInfo CreateEntity(string name, byte[] data);
		CertificateInfo CreateEntity(string name, string data);
		void SetHeader(string name, string value);
		Certificate2[] GetCertificates(string store);
		/// <summary>
		/// In CertificateStoreProvider, GetHandle returns what SetHandle stored, whereas
		/// GetHandlePointer returns the loaded certificate's handle.
		/// </summary>
		IntPtr GetHandle();
		int GetTimeout();
		string Lookup(string section, string name);
		bool HasValue(string name);
		string GetValue(string name);
		IPublicKey OpenChannel(string name, string value);
		string ComputeText(string name, byte[] data);
		IPrivateKey OpenStream(string name, byte[] data);
		void Report(string name, string value, string detail, int code);
		void Report(byte[] data, string value, string detail, int code);
		void Reopen(string host, int port, int timeout, Certificate2 certificate, CertificateInfo entity, ItemList items, string user, int flags, string password);
		void Log(int level, byte[] data, string message);
		void Close();
		void SetHandle(IntPtr handle);
		/// <summary>
		/// offset is a long but length is an int, so one call encodes at most int.MaxValue bytes.
		/// </summary>
		string Encode(byte[] data, long offset, int length);
		/// <summary>
		/// This three-argument Open selects the certificate store and is separate from the
		/// nine-argument Open above.
		/// </summary>
		void Open(int storeType, byte[] store, string password);
		/// <summary>
		/// In CertificateStoreProvider, an empty subject with nothing found gives an info object
		/// without a certificate rather than null.
		/// </summary>
		CertificateInfo Load(string subject, byte[] data);
		Certificate2[] GetChain(IntPtr certificate);
		string GetKeyUsageDescription(IntPtr certificate);
		bool HasPrivateKey(IntPtr certificate);
		string GetFriendlyName(IntPtr certificate, string password);
		string GetStoreSecret(string subject, byte[] data);
		/// <summary>
		/// -1 when nothing is loaded or the key is neither RSA nor DSA.
		/// </summary>
		int GetKeyAlgorithmCode();
		IPublicKey GetPublicKey(IntPtr certificate, string password);
		/// <summary>
		/// Can be null: when nothing is loaded, when the certificate has no private key, or when
		/// the key is neither RSA nor DSA.
		/// </summary>
		IPrivateKey GetPrivateKey(string subject, byte[] data);
		IntPtr GetHandlePointer();
	}
}
