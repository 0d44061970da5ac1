using System;
using System.Text;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace App.Caching.Responses {
	internal sealed class ContainerBlobClient : SharedKeyRequest {

		//default constructor
		public ContainerBlobClient(object owner, object context) : base(owner, context) {

			if (owner is IAzureBlobEvents)
			{
				events = (IAzureBlobEvents)owner;
			}

			pf = true;

			publicAccessLevel = 2;
			this.StorageHost.eX("blob.core.windows.net");
			includeContentMd5 = true;

			try
			{
				//initialize property variables
				Reset();
			}
			catch (StorageException){}

		}

		public int GetAccountName()
		{
			return publicAccessLevel;
		}

		public string GetAccessKey()
		{
			return prefix.LT();
		}

		public string IsAnonymous()
		{
			return containerName.LT();
		}

		public string GetApiVersion()
		{
			return (delimiter.LT());
		}

		public string GetAuthScheme()
		{
			return ifMatch.LT();
		}

		public string GetRawHeaders()
		{
			return range.LT();
		}

		public string AddMetadataHeaders()
		{
			return localFile.ec();
		}

		public byte[] ResetState()
		{
			return blobData.eI();
		}

		public int SetPublicAccessLevel(int level)
		{
			publicAccessLevel = level;
			return 0;
		}

		public int SetPrefix(string value)
		{
			prefix.eX(value);
			return 0;
		}

		public int SetAccountName(string value)
		{
			containerName.eX(value);
			return 0;
		}

		public int SetApiVersion(string value)
		{
			delimiter.eX(value);
			return 0;
		}

		public int SetIfMatch(string value)
		{
			ifMatch.eX(value);
			return 0;
		}

		public void SetRawHeaders(string value)
		{
			range.eX(value);
		}

		public void SetLocalFilePath(string path)
		{
			localFile.Xy(path);
			if (localFile.ef() > 0)
				sourceStream = null;
		}

		public void SetSourceStream(StreamAdapter stream)
		{
			sourceStream = stream;
			if (sourceStream != null) localFile.eI();
		}

		public int WriteBuffer(byte[] data)
		{
			return blobData.Xe(data);
		}

		private static System.Int64 MaxSingleUploadSize = 67108864; //max message size in single put operation
		private static string ContentMd5Header = "Content-MD5";
		private static string BlobContentMd5Header = "x-ms-blob-content-md5";

		//attributes (properties)
		private int publicAccessLevel;
		private int maxResults;
		private bool includeMetadata;
		private bool includeSnapshots;
		private bool includeUncommitted;
		private bool setBlobProperties;
		private bool includeProperties;
		private bool encodeBlockId;
		private bool overwrite;
		private bool includeContentMd5;

		private StreamAdapter sourceStream;
		private System.Int64 startByte;

		private TextBuilder marker = new TextBuilder();
		private TextBuilder prefix = new TextBuilder();
		private TextBuilder delimiter = new TextBuilder();
		private TextBuilder encryptionKeyData = new TextBuilder();
		private TextBuilder encryptionIVData = new TextBuilder();
		private TextBuilder encryptionPassword = new TextBuilder();
		private TextBuilder snapshot = new TextBuilder();
		private TextBuilder containerName = new TextBuilder();
		private TextBuilder leaseId = new TextBuilder();
		private TextBuilder blobContentEncoding = new TextBuilder();
		private TextBuilder blobContentType = new TextBuilder();
		private TextBuilder sourceLeaseId = new TextBuilder();
		private TextBuilder ifMatch = new TextBuilder();
		private TextBuilder sourceIfMatch = new TextBuilder();
		private TextBuilder range = new TextBuilder();
		private DataBlock blobData = new DataBlock();

		private LocalFileInfo localFile = new LocalFileInfo();


		private ItemList containers = new ItemList();

		private ItemList blobs = new ItemList();

		private ItemList blocks = new ItemList();

		private IAzureBlobEvents events = null;


		public override void Reset()
		{
			marker.eX("");
			prefix.eX("");
			this.delimiter.eX("");
			encryptionKeyData.eX("");
			encryptionIVData.eX("");
			this.encryptionPassword.eX("");
			blobData.XL("");
			snapshot.eX("");
			containerName.eX("");
			this.leaseId.eX("");
			ifMatch.eX("");
			sourceIfMatch.eX("");
			sourceLeaseId.eX("");
			localFile.Xy("");
			blobContentEncoding.eX("");
			range.eX("");
			blobContentType.eX("application/octet-stream");
			containers.Clear();
			blobs.Clear();
			blocks.Clear();
			eI(4);
			XN(0L);
			Lj(64000);
			SetDateHeader();
			publicAccessLevel = 2;
			maxResults = 0;
			includeMetadata = false;
			includeSnapshots = false;
			includeUncommitted = false;
			setBlobProperties = false;
			includeProperties = false;
			encodeBlockId = true;
			startByte = 0;
			publicAccessLevel = 2;
			sourceStream = null;
			base.Reset();
		}

		public void SetDateHeader()
		{
			RawHeaders.LI();
			localFile.eI();
		}


		/**
			List containers
		*/
		public int SetVersionHeader()
		{
			int retVal = 0;

			//clear container collection
			containers.Clear();

			this.ValidStatusCodes.eX("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("GET");
			base.ValidateCredentials();
			base.ResourcePath.eX("/");

			//set up query parameters
			AddQueryParameter("comp", "list");

			if (prefix.Lc() > 0)
				AddQueryParameter("prefix", prefix.LT());
			if (marker.Lc() > 0)
				AddQueryParameter("marker", marker.LT());
			if (maxResults > 0)
			{
				TextBuilder maxResultsText = new TextBuilder();
				maxResultsText.ee(maxResults);
				AddQueryParameter("maxresults", maxResultsText.LT());
			}
			if (includeMetadata == true)
				AddQueryParameter("include", "metadata");

			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				ConfigureRequest(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			//now process the http response
			base.ValidateResponseStatus();
			HttpRequest reader = new HttpRequest(null, this);
			reader.eK(true);
			reader.eG(Base64Helper.ys(((BaseTransport)this).XL()));

			XmlValueReader values = new XmlValueReader();
			string nextMarker = values.A(reader, "/EnumerationResults/NextMarker");

			//store the nextmarker for next list
			SetMarker(nextMarker);

			reader.eT("/EnumerationResults/Containers/");
			int count = reader.eN();
			for (int index = 0; index < count; index++)
			{
				string name = values.B(reader, "/EnumerationResults/Containers/[%i]/Name", index);
				string url = values.B(reader, "/EnumerationResults/Containers/[%i]/Url", index);

				string lastModified = values.B(reader, "/EnumerationResults/Containers/[%i]/Properties/Last-Modified", index);
				string etag = values.B(reader, "/EnumerationResults/Containers/[%i]/Properties/Etag", index);

				TextBuilder metadataPath = new TextBuilder();
				metadataPath.eX("/EnumerationResults/Containers/Container[");
				metadataPath.ee(index + 1);
				metadataPath.eR("]/Metadata");

				//save containers info to the container collection
				PropertyEntry container = new PropertyEntry();
				TextBuilder modifiedText = new TextBuilder();
				container.SetName(etag);
				BuildUri(modifiedText, lastModified);
				//get date string
				container.SetValue(modifiedText.LT());
				container.SetKind(name);
				container.SetScope(url);

				FireContainerList(container.GetKind(), container.GetName(), container.GetScope(), container.GetValue());

				//also save metadata for this container into metadata collection
				if (includeMetadata == true)
				{
					try
					{
						reader.eT(metadataPath.LT());
						for (int i = 0; i < reader.eN(); i++)
						{
							PageEntry node = reader.eU(i);
							string mdKey = node.Lf();
							string mdVal = node.ee();
							FireMetadata(container.GetKind(), mdKey, mdVal);
						}
					}
					catch (Exception)
					{
						//continue
					}
				}

				containers.Add(container);
			}

			return retVal;
		}

		//create container has different response
		public int SetDataServiceHeaders()
		{
			int retVal = 0;

			this.ValidStatusCodes.eX("201");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());

			//set up query parameters
			AddQueryParameter("restype", "container");

			base.SetDateHeader();
			base.SetVersionHeader();
			SetHeader("Content-Length", "0");
			if (publicAccessLevel == 0)
				SetHeader("x-ms-blob-public-access", "container");
			else if (publicAccessLevel == 1)
				SetHeader("x-ms-blob-public-access", "blob");

			base.AddMetadataHeaders();

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				LT(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			//get Etag and last-modified list from the response headers
			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			return retVal;
		}

		public int GetResultCount()
		{
			int retVal = 0;

			//clear metadata collection
			MetadataItems.Clear();

			this.ValidStatusCodes.eX("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());

			//set up query parameters
			AddQueryParameter("restype", "container");
			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				ConfigureRequest(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");
			//add the container's metadata to the metadata collection, the container name is passed in
			ReadResponseHeader("x-ms-meta-", containerName.LT());

			return retVal;
		}

		public int ValidateResponseStatus()
		{
			int retVal = 0;

			this.ValidStatusCodes.eX("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());

			//set up query parameters
			AddQueryParameter("restype", "container");
			AddQueryParameter("comp", "metadata");

			base.AddMetadataHeaders();

			base.SetDateHeader();
			base.SetVersionHeader();
			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				LT(base.CanonicalResource.LT());
			}catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			return retVal;
		}

		/**
		Get Blob Metadata
		reads the response headers of the blob into properties and the metadata collection
		*/
		public int GetBlobMetadata(string name)
		{
			int retVal = 0;

			//clear metadata collection
			MetadataItems.Clear();

			this.ValidStatusCodes.eX("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			//set up query parameters
			if (includeProperties == false) //only metadata unless properties are requested
				AddQueryParameter("comp", "metadata");
			if (snapshot.Lc() > 0) //if a snapshot name is provided
			{
				AddQueryParameter("snapshot", snapshot.LT());
			}
			if (ifMatch.Lc() > 0)
				SetHeader("If-Match", ifMatch.LT());

			base.SetDateHeader();
			base.SetVersionHeader();
			if (this.leaseId.Lc() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.LT());

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				ConfigureRequest(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");
			//add the blob's metadata to the metadata collection, the blob name is passed in
			ReadResponseHeader("x-ms-meta-", name);

			return retVal;
		}

		public int SetBlobPropertiesOrMetadata(string name)
		{

			int retVal = 0;

			this.ValidStatusCodes.eX("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			//set up query parameters
			if (setBlobProperties == false) //if not setting properties
			{
				AddQueryParameter("comp", "metadata");
				base.AddMetadataHeaders();
			}
			else//setting properties only
			{
				AddQueryParameter("comp", "properties");
			}
			base.SetDateHeader();
			base.SetVersionHeader();

			if (ifMatch.Lc() > 0)
				SetHeader("If-Match", ifMatch.LT());
			if (this.leaseId.Lc() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.LT());

			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();

			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				LT(base.CanonicalResource.LT());
			}catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			return retVal;
		}

		public int ValidateCredentials()
		{

			int retVal = 0;

			this.ValidStatusCodes.eX("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());

			//set up query parameters
			AddQueryParameter("restype", "container");
			AddQueryParameter("comp", "acl");

			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				ConfigureRequest(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			//parse public access of container from public-access response header
			publicAccessLevel = 2;
			ReadResponseHeader("x-ms-blob-public-access", "");
			//get Etag and last-modified list from the response headers
			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			return retVal;
		}

		public int AddTimeoutQuery()
		{

			int retVal = 0;

			this.ValidStatusCodes.eX("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());

			//set up query parameters
			AddQueryParameter("restype", "container");
			AddQueryParameter("comp", "acl");

			base.SetDateHeader();
			base.SetVersionHeader();
			switch (publicAccessLevel)
			{
				case 0:
					SetHeader("x-ms-blob-public-access", "container");
					break;

				case 1:
					SetHeader("x-ms-blob-public-access", "blob");
					break;
			}
			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				LT(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();
			//get Etag and last-modified list from the response headers
			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			return retVal;
		}

		public int DeleteContainer()
		{
			int retVal = 0;

			this.ValidStatusCodes.eX("202");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("DELETE");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());

			//set up query parameters
			AddQueryParameter("restype", "container");

			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				es(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			return retVal;
		}

		//list blobs chunk by chunk
		public int ListBlobs()
		{
			int retVal = 0;

			//clear blob list
			blobs.Clear();

			this.ValidStatusCodes.eX("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());

			//set up query parameters
			AddQueryParameter("restype", "container");
			AddQueryParameter("comp", "list");
			if (prefix.ew("") == false)
				AddQueryParameter("prefix", prefix.LT());
			if (delimiter.ew("") == false)
				AddQueryParameter("delimiter", delimiter.LT());
			if (marker.ew("") == false)
				AddQueryParameter("marker", marker.LT());
			if (maxResults > 0)
			{
				TextBuilder maxResultsText = new TextBuilder();
				maxResultsText.ee(maxResults);
				AddQueryParameter("maxresults", maxResultsText.LT());
			}
			if (includeMetadata)
				AddQueryParameter("include", "metadata");
			if (includeSnapshots)
			{
				//you cannot pass in a delimiter and specify snapshots in the inclusion set
				if (delimiter.ew("") == false)
					throw new StorageException(601, "If you call List Blobs with a delimiter, you cannot also include snapshots in the enumeration.");
				AddQueryParameter("include", "snapshots");
			}
			if (includeUncommitted)
				AddQueryParameter("include", "uncommittedblobs");

			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				ConfigureRequest(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			//now process the http response
			base.ValidateResponseStatus();
			HttpRequest reader = new HttpRequest(null, this);
			reader.eK(true);
			TextBuilder responseText = new TextBuilder();
			responseText.eO(((BaseTransport)this).XL());
			reader.eG(responseText.LT());
			XmlValueReader values = new XmlValueReader();
			string nextMarker = values.A(reader, "/EnumerationResults/NextMarker");

			//store the nextmarker for next list
			SetMarker(nextMarker);

			//parse the Blob and BlobPrefix elements
			reader.eT("/EnumerationResults/Blobs/");
			int count = reader.eN();
			for (int index = 0; index < count; index++)
			{
				reader.eT("/EnumerationResults/Blobs/");//go back to root Blobs Node
				string nodeName = "";
				PageEntry node = reader.eU(index);
				nodeName = node.Lf();
				if (this.M(nodeName, "BlobPrefix") == 0)
				{
					string prefixName = values.B(reader, "/EnumerationResults/Blobs/[%i]/Name", index);
					FirePrefixList(prefixName, "");
					continue;
				}
				string name = values.B(reader, "/EnumerationResults/Blobs/[%i]/Name", index);
				string url = values.B(reader, "/EnumerationResults/Blobs/[%i]/Url", index);
				string snapshotName = "";

				values.B(reader, "/EnumerationResults/Blobs/[%i]", index); //placeholder, do not use return value

				int childCount = reader.eN();
				for (int child = 0; child < childCount; child++)
				{
					node = reader.eU(child);
					nodeName = node.Lf();
					if (this.M(nodeName, "Snapshot") == 0)
					{
						snapshotName = values.B(reader, "/EnumerationResults/Blobs/[%i]/Snapshot", index);
						break;
					}
				}
				string lastModified = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/Last-Modified", index);
				string etag = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/Etag", index);
				string contentLength = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-Length", index);
				System.Int64 size = 0;
				if (this.M(contentLength, "") != 0)
					size = Base64Helper.yL(contentLength);

				string contentType = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-Type", index);
				string contentEncoding = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-Encoding", index);
				string contentLanguage = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-Language", index);
				string cacheControl = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/Cache-Control", index);
				string blobType = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/BlobType", index);
				string contentMd5 = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-MD5", index);
				string leaseStatus = "";

				values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties", index); //placeholder, do not use return value

				int propertyCount = reader.eN();
				for (int property = 0; property < propertyCount; property++)
				{
					node = reader.eU(property);
					nodeName = node.Lf();
					if (this.M(nodeName, "LeaseStatus") == 0)
					{
						leaseStatus = values.B(reader, "/EnumerationResults/Blobs/[%i]/Properties/LeaseStatus", index);
					}
				}

				StorageObjectInfo blob = new StorageObjectInfo();
				TextBuilder modifiedText = new TextBuilder();
				blob.SetName(name);
				blob.SetCategory(blobType);
				blob.SetLocation(etag);
				blob.SetOwner(url);
				blob.SetCreated(leaseStatus);
				blob.SetModified(snapshotName);
				blob.SetSize(size);
				blob.SetEtag(contentType);
				blob.SetContentMd5(contentEncoding);
				blob.SetContentType(contentLanguage);
				blob.SetTag(contentMd5);
				blob.SetLanguage(cacheControl);
				BuildUri(modifiedText, lastModified);
				blob.SetNote(modifiedText.LT());

				FireBlobList(blob.GetName(), blob.GetCategory(), blob.GetLocation(), blob.GetOwner(), blob.GetCreated(), blob.GetModified(), blob.GetSize(), blob.GetEtag(), blob.GetContentMd5(), blob.GetContentType(), blob.GetLanguage(), blob.GetNote());

				//save blob object to blob collection
				blobs.Add(blob);

				//fire metadata items of the blob
				values.B(reader, "/EnumerationResults/Blobs/[%i]", index); //placeholder, do not use return value
				propertyCount = reader.eN();
				for (int child = 0; child < propertyCount; child++)
				{
					node = reader.eU(child);
					nodeName = node.Lf();
					if (this.M(nodeName, "Metadata") == 0)
					{
						values.B(reader, "/EnumerationResults/Blobs/[%i]/Metadata", index); //placeholder, do not use return value
						int metadataCount = reader.eN();
						for (int i = 0; i < metadataCount; i++)
						{
							PageEntry item = reader.eU(i);
							string mdKey = item.Lf();
							string mdVal = item.ee();
							FireMetadata(blob.GetName(), mdKey, mdVal);
						}
					}
				}
			}

			return retVal;
		}

		/**
		This method implements the Put Blob REST api call, switching to block uploads for large data.
		*/
		public int UploadBlob(string name)
		{
			int retVal = 0;

			this.ValidStatusCodes.eX("201");

			StreamAdapter input;
			bool ownsInput = false;

			base.ResetState(); //reset sockets and other properties

			eI(4);
			base.ValidateCredentials();
			this.ValidateContainerName();

			//pick the upload source: stream, blob data or local file
			if (sourceStream != null)
			{
				input = sourceStream;
			}
			else if (localFile.ef() == 0)
			{
				input = new ByteStream(blobData.eI());
				ownsInput = true;
			}
			else
			{
				FileHandle file = new FileHandle(localFile.ec());
				if (!file.U())
					throw new StorageException(604, "Cannot open file \"" + AddMetadataHeaders() + "\" for reading.");
				try
				{
					input = new FileInputStream(AddMetadataHeaders());
					ownsInput = true;
				}
				catch (Exception)
				{
					throw new StorageException(604, "Cannot open file \"" + localFile.ec() + "\" for reading.");
				}
			}

			//encrypt the data on the fly if a key is set
			if (encryptionPassword.Lc() > 0 || encryptionKeyData.Lc() > 0 || encryptionIVData.Lc() > 0)
			{
				KeyDerivation derivation = new KeyDerivation();

				byte[] key = null;
				byte[] iv = null;

				int keySize = 32;
				int ivSize = 16;

				try
				{
					if (encryptionKeyData.Lc() > 0 && encryptionIVData.Lc() > 0)
					{
						//key and iv were given as encoded strings, convert them back into raw bytes
						TextBuilder decoded = new TextBuilder();
						DecodeKeyBytes(encryptionKeyData.Lf(), decoded);
						key = decoded.Lf();
						decoded.LI();
						DecodeKeyBytes(encryptionIVData.Lf(), decoded);
						iv = decoded.Lf();
					}
					else
					{
						//derive key and iv from the password
						key = new byte[keySize];
						iv = new byte[ivSize];
						derivation.N(encryptionPassword.LT());
						derivation.y(0, key, iv, false);
					}
					SymmetricCipher cipher = new SymmetricCipher(key, iv, System.Security.Cryptography.CipherMode.ECB, System.Security.Cryptography.PaddingMode.PKCS7);
					input = new EncryptingStream(input, cipher);
				}
				catch (Exception)
				{
					throw new StorageException(2801, "Error decrypting object.");
				}
			}

			BlockStream buffer = new BlockStream();
			byte[] chunk = new byte[65536];
			int read = 0;
			bool useBlocks = false;
			try
			{
				while ((read = input.q(chunk)) > 0)
				{
					if (buffer.N() > MaxSingleUploadSize - read)
					{
						useBlocks = true;
						break;
					}
					buffer.e(chunk, 0, read);
				}

				if (!useBlocks)
				{
					//the whole blob fits into a single put
					base.XK("PUT");
					base.ResourcePath.eX("/"); //set object name to container name
					base.ResourcePath.eR(containerName.LT());
					base.ResourcePath.eR("/");
					base.ResourcePath.eR(name);
					base.SetDateHeader();
					base.SetVersionHeader();
					if (ifMatch.Lc() > 0)
						SetHeader("If-Match", ifMatch.LT());
					XR(buffer.G());
					SetHeader("x-ms-blob-type", "BlockBlob");
					SetHeader("Content-Length", "" + buffer.N());
					if (includeContentMd5)
						AddContentMd5Header(ContentMd5Header);
					if (blobContentType.Lc() > 0)
						SetHeader("Content-Type", blobContentType.LT());
					if (blobContentEncoding.Lc() > 0)
						SetHeader("Content-Encoding", blobContentEncoding.LT());
					base.AddMetadataHeaders();
					if (this.leaseId.Lc() > 0) //lease id provided
						SetHeader("x-ms-lease-id", this.leaseId.LT());

					BuildResourcePath(base.CanonicalResource);
					try
					{
						//parse response
						LT(base.CanonicalResource.LT());
					}
					catch (StorageException ex)
					{
						TextBuilder errorText = new TextBuilder();
						ParseErrorResponse(errorText);
						if (errorText.ew(""))
							throw ex;
						else
							throw new StorageException(601, errorText.LT());
					}
				}
				else
				{
					//upload in blocks, resuming at the start byte if set
					if (startByte == 0)
						blocks.Clear();
					System.Int64 skip = startByte;
					if (skip > 0)
					{
						int removed = skip > buffer.N() ? buffer.N() : (int)skip;
						buffer.x(0, removed);
						skip -= removed;
					}
					if (skip > 0)
						input.M(skip);

					System.Security.Cryptography.HashAlgorithm md5 = null;
					TextBuilder md5Text = new TextBuilder();
					if (includeContentMd5)
					{
						md5 = CryptoFactory.v("md5");
						md5.Initialize();
					}
					do
					{
						buffer.e(chunk, 0, read);
						UploadBlockChunk(buffer, name, md5, md5Text);
					} while ((read = input.q(chunk)) > 0);
					UploadFinalBlock(buffer, name, md5, md5Text);
				}
			}
			catch (Exception ex)
			{
				throw new StorageException(601, ex.Message);
			}

			base.ValidateResponseStatus();

			if (oc || ownsInput)
			{
				try
				{
					input.q();
				}
				catch (Exception)
				{
				}
			}

			return retVal;
		}

		public int CommitBlockList(string name)
		{
			return PutBlockList(name, false, null);
		}


		/**
		This method implements the Put Block List REST api call to the server.
		*/
		public int PutBlockList(string name, bool includeMd5, TextBuilder md5Text)
		{

			int retVal = 0;

			this.ValidStatusCodes.eX("201");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();

			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			//set up query parameters
			AddQueryParameter("comp", "blocklist");

			base.SetDateHeader();
			base.SetVersionHeader();

			TextBuilder body = new TextBuilder();
			body.eR("<?xml version=\"1.0\" encoding=\"utf-8\"?>");

			body.eR("<BlockList>");

			for (int index = 0; index < blocks.N(); index++)
			{
				NamedRange block = (NamedRange)blocks.H(index);
				string tag = "Latest";

				switch (block.GetStart())
				{
					case 0:
						tag = "Committed";
						break;
					case 1:
						tag = "Uncommitted";
						break;
					case 2:
						tag = "Latest";
						break;
				}
				body.eR("<");
				body.eR(tag);
				body.eR(">");
				if (encodeBlockId)
					body.eR(block.GetEncodedName());
				else
					body.eR(block.GetName());
				body.eR("</");
				body.eR(tag);
				body.eR(">");
			}

			body.eR("</BlockList>");
			base.AddMetadataHeaders();
			XR(body.Lf());

			TextBuilder lengthText = new TextBuilder();
			lengthText.ee(body.Lc());
			SetHeader("Content-Length", lengthText.LT());

			if (this.leaseId.Lc() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.LT());
			if (ifMatch.Lc() > 0)
				SetHeader("If-Match", ifMatch.LT());
			if (blobContentType.Lc() > 0)
				SetHeader("x-ms-blob-content-type", blobContentType.LT());
			if (blobContentEncoding.Lc() > 0)
				SetHeader("x-ms-blob-content-encoding", blobContentEncoding.LT());
			if (includeContentMd5 && includeMd5 != false && md5Text.Lc() > 0)//include blob content md5 header if set and requested
				SetHeader(BlobContentMd5Header, md5Text.LT());

			base.AddTimeoutQuery();

			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				LT(base.CanonicalResource.LT());
			}catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();


			//get Etag and last-modified list from the response headers
			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			return retVal;
		}

		public int GetBlockList(string name, int listType)
		{
			int retVal = 0;

			//clear blocklist
			blocks.Clear();

			this.ValidStatusCodes.eX("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			//set up query parameters
			AddQueryParameter("comp", "blocklist");
			if (snapshot.Lc() > 0) //if a snapshot name is provided
			{
				AddQueryParameter("snapshot", snapshot.LT());
			}
			switch (listType)
			{
				case 1: //uncommitted
					AddQueryParameter("blocklisttype", "uncommitted");
					break;

				case 2: //all
					AddQueryParameter("blocklisttype", "all");
					break;

				default: //this covers case 0: committed, the default
					AddQueryParameter("blocklisttype", "committed");
					break;
			}

			if (ifMatch.Lc() > 0)
				SetHeader("If-Match", ifMatch.LT());

			base.SetDateHeader();
			base.SetVersionHeader();

			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				ConfigureRequest(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			//now process the http response into the block list
			base.ValidateResponseStatus();

			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			HttpRequest reader = new HttpRequest(null, this);
			reader.eK(true);
			reader.eG(Base64Helper.ys(((BaseTransport)this).XL()));
			XmlValueReader values = new XmlValueReader();

			reader.eT("/BlockList");

			for (int listIndex = 0; listIndex < reader.eN(); listIndex++)
			{
				PageEntry listNode = (PageEntry)reader.eL().P(listIndex);
				string listName = listNode.Lf();
				bool committed = (this.q(listName, "CommittedBlocks") == 0);
				string listTag = committed ? "CommittedBlocks" : "UncommittedBlocks";

				TextBuilder listPath = new TextBuilder();
				listPath.eX("/BlockList/");
				listPath.eR(listTag);
				reader.eT(listPath.LT());
				int blockCount = reader.eN();
				for (int blockIndex = 0; blockIndex < blockCount; blockIndex++)
				{
					TextBuilder path = new TextBuilder();
					path.eX(listPath.LT());
					path.eR("/[%i]/Name");
					string blockName = values.B(reader, path.LT(), blockIndex);

					path.eX(listPath.LT());
					path.eR("/[%i]/Size");
					int blockSize = (int)(Base64Helper.yL(values.B(reader, path.LT(), blockIndex)));

					NamedRange block = new NamedRange();
					TextBuilder blockId = new TextBuilder();
					blockId.eR(blockName);
					if (encodeBlockId == true)
						blockId.eL(); //convert decoded base64enc blockid back to text

					block.SetName(blockId.LT());
					block.SetStart(committed ? 0 : 1);
					block.SetEnd(blockSize);

					blocks.Add(block);

					FireBlockList(block.GetName(), block.GetStart(), block.GetEnd());
				}
				reader.eT("/BlockList");//reset base back
			}
			return retVal;
		}

		/**
			puts the blob data as a block with the given block id
		*/
		public int ComputeSignature(string name, string blockId)
		{
			TextBuilder blockIdText = new TextBuilder();
			blockIdText.eX(blockId);
			if (encodeBlockId == true)
			{
				int length = 0;
				length = blockIdText.Lc();
				blockIdText.LI();
				blockIdText.M(blockId, length);
			}
			return this.PutBlock(name, blockIdText.LT(), blobData);

		}

		public int AddQueryParameter(string name, int action)
		{
			int retVal = 0;

			this.ValidStatusCodes.eX("200, 201, 202");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			//set up query parameters
			AddQueryParameter("comp", "lease");

			base.SetDateHeader();
			base.SetVersionHeader();

			if (this.leaseId.Lc() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.LT());
			if (ifMatch.Lc() > 0)
				SetHeader("If-Match", ifMatch.LT());
			switch (action)
			{
				case 0:
					SetHeader("x-ms-lease-action", "acquire");
					break;

				case 1:
					SetHeader("x-ms-lease-action", "renew");
					break;

				case 2:
					SetHeader("x-ms-lease-action", "release");
					break;

				case 3:
					SetHeader("x-ms-lease-action", "break");
					break;
				default:
					SetHeader("x-ms-lease-action", "acquire");
					break;
			}

			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();

			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				LT(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			//put the server generated lease id into the primary lease id slot
			ReadResponseHeader("x-ms-lease-id", "");

			return retVal;
		}


		/**
		This method implements the Copy Blob REST api call.
		*/
		public int CopyBlob(string sourceName, string targetContainer, string targetName)
		{
			int retVal = 0;

			this.ValidStatusCodes.eX("201");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("PUT");
			base.ResourcePath.eX("/"); //set object name to the target container and blob
			base.ResourcePath.eR(targetContainer);
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(targetName);

			base.ValidateCredentials();
			ValidateContainerName();

			TextBuilder source = new TextBuilder();
			source.eR("/");
			source.eR(base.GetAccountName());
			source.eR("/");
			source.eR(containerName.LT());
			source.eR("/");
			source.eR(sourceName);
			//add query parameters to first part of path
			if (snapshot.Lc() > 0)
			{
				source.eR("?snapshot=");
				source.eR(snapshot.LT());
			}
			//encode the actual source url path
			TextBuilder encSRC = new TextBuilder();
			UrlEncode(encSRC, source.LT());

			SetHeader("x-ms-copy-source", encSRC.LT());

			base.AddMetadataHeaders();

			if (this.leaseId.Lc() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.LT());
			if (sourceLeaseId.Lc() > 0) //source lease id provided
				SetHeader("x-ms-source-lease-id", sourceLeaseId.LT());
			if (ifMatch.Lc() > 0)
				SetHeader("If-Match", ifMatch.LT());
			if (sourceIfMatch.Lc() > 0)
				SetHeader("x-ms-source-if-match", sourceIfMatch.LT());
			base.SetDateHeader();
			base.SetVersionHeader();
			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				LT(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			//get Etag and last-modified list from the response headers
			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			return retVal;
		}

		public int AddHeader(string name, int deleteSnapshots)
		{
			int retVal = 0;

			this.ValidStatusCodes.eX("202");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("DELETE");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			//set up query parameters
			if (snapshot.Lc() > 0) //if a snapshot name is provided
			{
				AddQueryParameter("snapshot", snapshot.LT());
			}
			else
			{
				switch (deleteSnapshots)
				{
				case 0:
					SetHeader("x-ms-delete-snapshots", "include");
				break;

				case 1:
					SetHeader("x-ms-delete-snapshots", "only");
					break;
				}
			}

			base.SetDateHeader();
			base.SetVersionHeader();

			if (this.leaseId.Lc() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.LT());
			if (ifMatch.Lc() > 0)
				SetHeader("If-Match", ifMatch.LT());

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				es(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();
			return retVal;
		}

		/**
			Download Blob
			Set the range to download a specified byte range.

		This method implements the Get Blob REST api call.
		*/
		public int GetBlob(string name)
		{
			int retVal = 0;
			bool ownsTarget = false;
			AesTransform decryptor = null;

			//clear blocklist
			blocks.Clear();
			//clear metadata
			MetadataItems.Clear();

			this.ValidStatusCodes.eX("200, 206");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			//set up query parameters
			if (snapshot.Lc() > 0) //if a snapshot name is provided
			{
				AddQueryParameter("snapshot", snapshot.LT());
			}

			if (this.leaseId.Lc() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.LT());
			if (ifMatch.Lc() > 0)
				SetHeader("If-Match", ifMatch.LT());

			//partition file (byte offsets)
			if (range.Lc() > 0)
			{
				TextBuilder rangeText = new TextBuilder();
				rangeText.eX("bytes=");
				rangeText.eR(range.LT());
				SetHeader("x-ms-range", rangeText.LT());
			}

			//end set up the http request
			base.SetDateHeader();
			base.SetVersionHeader();
			BuildResourcePath(base.CanonicalResource);

			StreamAdapter target = null; //output target: given stream, local file or memory

			if (vm != null)
			{
				target = vm;
			}
			//prepare the local file as output target
			else if (localFile.ef() > 0)
			{
				FileHandle file = new FileHandle(AddMetadataHeaders());
				if (file.U())
				{
					if (!overwrite)
						throw new StorageException(605, "LocalFile exists and Overwrite is set to False.");
				}
				else
				{
					if (!file.U())
					{
						try
						{
							file.M();
						}
						catch (Exception)
						{
							throw new StorageException(601, "The local file cannot be created.");
						}
					}
				}

				try
				{
					target = new FileWriter(AddMetadataHeaders(), false);
					ownsTarget = true;
				}
				catch (Exception)
				{
					throw new StorageException(604, "Cannot open the localfile to write.");
				}

			}
			else
			{
				target = new MemoryWriter();
				ownsTarget = true;
			}


			//check if we need to decrypt the data on the fly
			if (encryptionPassword.Lc() > 0 || encryptionKeyData.Lc() > 0 || encryptionIVData.Lc() > 0)
			{

				KeyDerivation derivation = new KeyDerivation();

				byte[] key = null;
				byte[] iv = null;

				int keySize = 32;
				int ivSize = 16;

				try
				{
					if (encryptionKeyData.Lc() > 0 && encryptionIVData.Lc() > 0)
					{
						//key and iv were given as encoded strings, convert them back into raw bytes
						TextBuilder decoded = new TextBuilder();

						DecodeKeyBytes(encryptionKeyData.Lf(), decoded);
						key = decoded.Lf();
						decoded.LI();

						DecodeKeyBytes(encryptionIVData.Lf(), decoded);
						iv = decoded.Lf();
					}
					else
					{
						//derive key and iv from the password
						key = new byte[keySize];
						iv = new byte[ivSize];
						derivation.N(encryptionPassword.LT());
						derivation.y(0, key, iv, false);
					}
					decryptor = new AesTransform(key, iv, System.Security.Cryptography.CipherMode.ECB, System.Security.Cryptography.PaddingMode.PKCS7);
				}
				catch (Exception)
				{
					throw new StorageException(2801, "Error decrypting object.");
				}
			}


			//deliver data as it's received to the output target
			if (decryptor != null)
				eO(new EncryptedWriter(target, decryptor));
			else
				eO(target);


			try
			{
				//parse ordinary response
				ConfigureRequest(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			//finalize the http response
			base.ValidateResponseStatus();

			//set blob content
			if (target is MemoryWriter)
				blobData.Xe(((MemoryWriter)target).T()); //store for outside access

			if (!oc)
			{
				try
				{
					target.P();
				}
				catch (Exception)
				{
				}
			}
			if (!oc && ownsTarget) //the local target is closed, a given one stays open
			{
				try
				{
					target.q();
				}
				catch (Exception)
				{
				}
			}

			ReadResponseHeader("x-ms-lease-id", "");

			return retVal;
		}

		/**
		Snapshot Blob

		This method implements the Snapshot Blob REST api call.
		*/
		public int CreateSnapshot(string name)
		{

			int retVal = 0;

			this.ValidStatusCodes.eX("201");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			eI(4);
			base.XK("PUT");
			base.ValidateCredentials();
			ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			//set up query parameters
			AddQueryParameter("comp", "snapshot");
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddMetadataHeaders();
			if (leaseId.Lc() > 0) //lease id provided
				SetHeader("x-ms-lease-id", leaseId.LT());
			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();
			BuildResourcePath(base.CanonicalResource);
			if (ifMatch.Lc() > 0)
				SetHeader("If-Match", ifMatch.LT());
			try
			{
				//parse response
				LT(base.CanonicalResource.LT());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();

			//get Etag, last-modified and snapshot from the response headers
			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");
			ReadResponseHeader("x-ms-snapshot", ""); //snapshot

			return retVal;
		}

		public int AddBlockEntry(int type, string name)
		{
			NamedRange block = new NamedRange();
			block.SetStart(type);
			block.SetName(name);
			blocks.Add(block);

			return 0;
		}

		//generate an SAS for blobs
		public string GetSharedAccessSignature(string name, System.Int64 expiry)
		{
			bool containerSource = (((ConfigurationProvider)this).eO(name) == 0);

			TextBuilder resource = new TextBuilder();
			resource.eX("/");
			resource.eR(base.GetAccountName());
			resource.eR("/");
			resource.eR(containerName.LT());
			resource.eR("/");
			resource.eR(name);


			TextBuilder startTime = new TextBuilder();
			TextBuilder endTime = new TextBuilder();
			SetTimestampWithOffset(startTime, 0L);
			SetTimestampWithOffset(endTime, expiry);
			string permissions = "r";

			string signedIdentifier = "";

			string version = "2012-02-12";


			TextBuilder stringToSign = new TextBuilder();
			TextBuilder signature = new TextBuilder();
			stringToSign.eR(permissions);
			stringToSign.eR("\n");
			stringToSign.eR(startTime.LT());
			stringToSign.eR("\n");
			stringToSign.eR(endTime.LT());
			stringToSign.eR("\n");
			stringToSign.eR(resource.LT());
			stringToSign.eR("\n");
			stringToSign.eR(signedIdentifier);
			stringToSign.eR("\n");
			stringToSign.eR(version);
			ComputeSignature(stringToSign, signature);

			base.ResetState();
			base.ValidateCredentials();
			ValidateContainerName();

			AddQueryParameter("sv", version);
			AddQueryParameter("st", startTime.LT()); //"s"tart "t"ime
			AddQueryParameter("se", endTime.LT()); //"e"nd "t"ime
			AddQueryParameter("sr", containerSource ? "c" : "b"); //"s" signed "r"esource
			AddQueryParameter("sp", permissions); //"s" signed "p"ermissions
			if (((ConfigurationProvider)this).eO(signedIdentifier) > 0)
				AddQueryParameter("si", signedIdentifier); //"s" signed "i"dentifier
			AddQueryParameter("sig", signature.LT()); //"sig" signature
			base.ResourcePath.eX("/");
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			BuildResourcePath(base.CanonicalResource);
			return base.CanonicalResource.LT();
		}

		public void ApplySourceStream(StreamAdapter source)
		{
			SetSourceStream(source);
		}

		#region Properties

		//methods: get/set 
		public string GetSnapshot()
		{
			return snapshot.LT();
		}

		public ItemList GetBlobList()
		{
			return blobs;
		}

		public ItemList GetBlocks()
		{
			return blocks;
		}

		public ItemList GetContainerList()
		{
			return containers;
		}

		public ItemList GetMetadataList()
		{
			return MetadataItems;
		}

		public string GetEncryptionKey()
		{
			return encryptionPassword.LT();
		}

		public string GetLeaseId()
		{
			return leaseId.LT();
		}

		public string GetMarker()
		{
			return marker.LT();
		}

		public bool IsOverwriteEnabled()
		{
			return overwrite;
		}

		public void SetSnapshot(string value)
		{
			snapshot.eX(value);
		}

		public void SetEncryptionKey(string value)
		{
			encryptionPassword.eX(value);
		}

		public void SetLeaseId(string value)
		{
			leaseId.eX(value);
		}

		public void SetOverwriteEnabled(bool value)
		{
			overwrite = value;
		}

		public void SetMarker(string value)
		{
			marker.eX(value);
		}

		#endregion

		#region Helpers

		//return the first instance of name's value, if there are duplicate entries in 
		//the response, the first one will be returned
		private void ReadResponseHeader(string name, string ownerName)
		{
			int itemCount = base.GetResultCount();
			TextBuilder keyhelp = new TextBuilder();
			int i = 0;
			for (i = 0; i < itemCount; i++) //go through list of collected items from current response
			{
				string k = GetHeaderValue(i);
				string v = GetHeaderName(i);
				keyhelp.eX(k);
				if (keyhelp.eN(name))
				{
					if (this.q("ETag", name) == 0)
					{
						base.ETag.eX(v);
						break;
					}
					else if (this.q("Last-Modified", name) == 0)
					{
						TextBuilder modifiedText = new TextBuilder();
						BuildUri(modifiedText, v);
						LastModified.eX(modifiedText.LT());
						break;
					}
					else if (this.q("x-ms-snapshot", name) == 0)
					{
						snapshot.eX(v);
						break;
					}
					else if (this.q("x-ms-lease-id", name) == 0)
					{
						this.leaseId.eX(v);
						break;
					}
					else if (this.q("x-ms-blob-public-access", name) == 0)
					{
						//container or blob, public access level string
						if (this.q("container", v) == 0)
						{
							publicAccessLevel = 0;
							break;
						}
						if (this.q("blob", v) == 0)
						{
							publicAccessLevel = 1;
							break;
						}
						//there is no private public access level string
					}
					else if (keyhelp.eN("x-ms-meta-")) //metadata item
					{
						KeyValueItem item = new KeyValueItem();

						keyhelp.ev(10);//get characters after x-ms-meta-

						item.SetName(keyhelp.LT());
						item.SetValue(v);
						MetadataItems.Add(item);
						FireMetadata(ownerName, keyhelp.LT(), v);

					}
				}
			}
		}

		private void UpdateHash(System.Security.Cryptography.HashAlgorithm md5, byte[] data, bool isFinal, TextBuilder md5Text)
		{
			byte[] output = new byte[data.Length];
			int outputOffset = 0;

			try
			{
				if (!isFinal)
				{
					md5.TransformBlock(data, 0, data.Length, output, outputOffset);
				}
				else
				{
					md5.TransformFinalBlock(data, 0, data.Length);
					byte[] hash = md5.Hash;
					md5Text.q(hash, hash.Length);
				}
			}
			catch (Exception)
			{
				throw new StorageException(2801, "Error when using MD5 hashing input stream.");
			}
		}

		//returns an MD5 hash of the data in md5Text
		private void ComputeMd5Base64(byte[] data, TextBuilder md5Text)
		{
			byte[] hash = new byte[0];
			try
			{
				hash = CryptoFactory.j("md5", data);
			}
			catch (Exception)
			{
				throw new StorageException(2801, "Error when using MD5 hashing post data.");
			}

			md5Text.q(hash, hash.Length);

		}

		private void AddContentMd5Header(string headerName)
		{
			TextBuilder md5Text = new TextBuilder();
			ComputeMd5Base64(((BaseTransport)this).ev(), md5Text);

			SetHeader(headerName, md5Text.LT());
		}

		//upload a non complete blob by the unit of Block
		private int UploadBlockChunk(BlockStream buffer, string name, System.Security.Cryptography.HashAlgorithm md5, TextBuilder md5Text)
		{
			return UploadBlocks(buffer, name, false, md5, md5Text);
		}

		//end block upload by switching to last block
		private int UploadFinalBlock(BlockStream buffer, string name, System.Security.Cryptography.HashAlgorithm md5, TextBuilder md5Text)
		{
			return UploadBlocks(buffer, name, true, md5, md5Text);
		}

		//internal helper for block blob uploads
		private int UploadBlocks(BlockStream buffer, string name, bool isLast, System.Security.Cryptography.HashAlgorithm md5, TextBuilder md5Text)
		{
			int retVal = 0;

			//keep full blocks buffered until the last call, then send the rest
			int threshold = isLast ? 0 : 4194303;
			while (buffer.N() > threshold)
			{
				base.ValidateResponseStatus();

				byte[] data = buffer.D(0, buffer.N() > 4194304 ? 4194304 : buffer.N()); //no more than 4mb in one put

				DataBlock block = new DataBlock();
				block.Xy(data);

				if (includeContentMd5)
					UpdateHash(md5, block.eI(), false, md5Text);

				//build input block id
				TextBuilder blockId = new TextBuilder();
				CreateBlockId(blockId);

				NamedRange entry = new NamedRange();
				entry.SetName(blockId.LT());
				entry.SetStart(1);
				entry.SetEnd(block.eA());

				//send block to service
				retVal = PutBlock(name, encodeBlockId ? entry.GetEncodedName() : entry.GetName(), block);
				startByte += block.eA();

				blocks.Add(entry);

				FireBlockList(entry.GetName(), entry.GetStart(), entry.GetEnd());

				//remove the data that was sent
				buffer.x(0, block.eA());
			}

			if (isLast == true)
			{
				//commit the block list, with the blob md5 if requested
				if (includeContentMd5)
				{
					byte[] empty = new byte[0];
					UpdateHash(md5, empty, true, md5Text);
					PutBlockList(name, true, md5Text);
				}
				else
					CommitBlockList(name);

				startByte = 0;
			}

			return retVal;
		}

		//get a unique block id
		private void CreateBlockId(TextBuilder blockId)
		{
			blockId.LI(); //clear block id to build a new one

			string id = "";
			id = System.Guid.NewGuid().ToString("N");

			//build input block id
			blockId.eX(id);
		}

		//send an individual block to the server
		private int PutBlock(string name, string blockId, DataBlock block)
		{
			int retVal = 0;

			base.ResetState(); //reset sockets and other properties

			this.ValidStatusCodes.eX("201");

			//set up the http request
			eI(4);
			base.XK("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.eX("/"); //set object name to container name
			base.ResourcePath.eR(containerName.LT());
			base.ResourcePath.eR("/");
			base.ResourcePath.eR(name);

			//set up query parameters
			AddQueryParameter("comp", "block"); //this param must be set before calling base.SetDateHeader();
			AddQueryParameter("blockid", blockId);

			base.SetDateHeader();
			base.SetVersionHeader();

			XR(block.eI());
			if (includeContentMd5)
				AddContentMd5Header(BlobContentMd5Header);

			TextBuilder lengthText = new TextBuilder();
			lengthText.ee(block.eA());
			SetHeader("Content-Length", lengthText.LT());

			if (this.leaseId.Lc() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.LT());

			BuildResourcePath(base.CanonicalResource);
			try
			{
				//parse response
				LT(base.CanonicalResource.LT());
			}catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.ew(""))
					throw ex;
				else
					throw new StorageException(601, errorText.LT());
			}

			base.ValidateResponseStatus();


			return retVal;
		}

		//decode an encoded key or iv string into raw bytes
		private int DecodeKeyBytes(byte[] encoded, TextBuilder decoded)
		{
			int retVal = 0;
			ByteStreamProcessor processor = new ByteStreamProcessor(null, new object());
			processor.LM(false);
			processor.LP(encoded);

			processor.LH(8);
			try
			{
				processor.Lq();
			}
			catch (StorageException)
			{
				decoded.es(ConfigurationProvider.kh); //error
			}

			decoded.es(processor.LH()); //store result


			return retVal;
		}

		//helper function that checks the container name to ensure std compliance:
		//container names must be from 3-63 chars
		//only letters, numbers and dashes, all letters lower case
		//must not start or end with a dash, no two dashes in a row
		//the root container name is always accepted
		private int ValidateContainerName()
		{
			int retVal = 0;

			//check container name for std compliance
			if (containerName.Lc() == 0)
				throw new StorageException(603, "Container name is not set.");

			if (containerName.Lc() < 3 || containerName.Lc() > 63)
				throw new StorageException(603, "Container names must be from 3 through 63 characters long");

			if (containerName.ew("$root")) //it's the root container name
				return 0;

			//get the first and last chars in the container name string
			char currChar;

			char lastChar;

			currChar = containerName.eq(0);
			lastChar = containerName.eq(containerName.Lc() - 1);
			if (currChar == '-' || lastChar == '-')
			{
				throw new StorageException(603, "Every dash (-) character must be immediately preceded and followed by a letter or number.");
			}

			//now loop through each char and make sure it is either alphanumeric, a dash, or lowercase
			for (int i = 0; i < containerName.Lc(); i++)
			{
				if (!IsUnreservedChar(containerName.eq(i))) //this method ensures both dash, alphanumeric, or lower case
					throw new StorageException(603, "Container names must start with a letter or number, and can contain only letters, numbers, and the dash (-) character, and all letters in a container name must be lowercase.");

				if (containerName.eq(i) == '-' && containerName.eq(i - 1) == '-') //the second check is never reached for the first char since it can never be a dash
					throw new StorageException(603, "Every dash (-) character must be immediately preceded and followed by a letter or number.");
			}
			return retVal;
		}

		#endregion

		#region Events
		private void FireContainerList(string name, string etag, string url, string modified)
		{
			if(events!=null) events.FireContainerList(name, etag, url, modified);
		}

		private void FireBlobList(string name, string type, string etag, string url, string leaseStatus, string snapshot, long size, string contentType, string contentEncoding, string contentLanguage, string cacheControl, string modified)
		{
			if(events!=null) events.FireBlobList(name, type, etag, url, leaseStatus, snapshot, size, contentType, contentEncoding, contentLanguage, cacheControl, modified);
		}

		private void FireBlockList(string name, int type, int size)
		{
			if(events!=null) events.FireBlockList(name, type, size);
		}

		private void FireMetadata(string owner, string name, string value)
		{
			if(events!=null) events.FireMetadata(owner, name, value);
		}

		private void FirePrefixList(string name, string value)
		{
			if(events!=null) events.FirePrefixList(name, value);
		}

		public override void OnConnected(int statusCode, string description)
		{
			if (events!=null)
			{
				events.FireConnected(statusCode, description);
			}
		}

		public override void OnDisconnected(int statusCode, string description)
		{
			if (events!=null)
			{
				events.FireDisconnected(statusCode, description);
			}
		}

		public override void OnEndTransfer (int direction)
		{
			if (events!=null)
			{
				events.FireEndTransfer(direction);
			}
		}

		public override void OnError(int errorCode, string description)
		{
			if (events!=null)
			{
				events.FireError(errorCode, description);
			}
		}

		public override void OnHeader(string field, string value)
		{
			if (events!=null)
			{
				events.FireHeader(field, value);
			}
		}

		public override void OnStartTransfer (int direction)
		{
			base.OnStartTransfer (direction);
			if (events!=null)
			{
				events.FireStartTransfer(direction);
			}
		}

		public override void OnTransfer(int direction, System.Int64 bytesTransferred, int percentDone, byte[] text)
		{
			base.OnTransfer(direction, bytesTransferred, percentDone, text);
			if(events!=null) events.FireTransfer(direction, bytesTransferred, percentDone, text);
		}

		public override void OnStatus(string httpVersion, int statusCode, string description)
		{
			base.OnStatus(httpVersion, statusCode, description);
			if(events!=null) events.FireStatus(httpVersion, statusCode, description);
		}

		public override void OnSslStatus(string message)
		{
			base.OnSslStatus(message);
			if(events!=null) events.FireSSLStatus(message);
		}

		public override void OnSslServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept)
		{
			base.OnSslServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
			if(events!=null) events.FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
		}
		#endregion

		protected internal override string GetProperty(ParameterArgs property)
		{
			int index;

			if (property.K("BlobContentEncoding"))
			{
				if (property.G())
					return blobContentEncoding.LT(); //get current value
				blobContentEncoding.eX(property.B()); //set new value
				return ConfigurationProvider.kj;
			}
			if (property.K("BlobContentType"))
			{
				if (property.G())
					return blobContentType.LT();
				blobContentType.eX(property.B());
				return ConfigurationProvider.kj;
			}
			if (property.K("SourceLeaseID"))
			{
				if (property.G())
					return sourceLeaseId.LT();
				sourceLeaseId.eX(property.B());
				return ConfigurationProvider.kj;
			}
			if (property.K("EncryptionIV"))
			{
				if (property.G())
					return encryptionIVData.LT();
				encryptionIVData.eX(property.B());
				return ConfigurationProvider.kj;
			}
			if (property.K("EncryptionKey"))
			{
				if (property.G())
					return encryptionKeyData.LT();
				encryptionKeyData.eX(property.B());
				return ConfigurationProvider.kj;
			}
			if (property.K("IncludeMetadata"))
			{
				if (property.G())
					return "" + includeMetadata;
				includeMetadata = property.K();
				return ConfigurationProvider.kj;
			}
			if (property.K("IncludeSnapshots"))
			{
				if (property.G())
					return "" + includeSnapshots;
				includeSnapshots = property.K();
				return ConfigurationProvider.kj;
			}
			if (property.K("IncludeUncommittedBlobs"))
			{
				if (property.G())
					return "" + includeUncommitted;
				includeUncommitted = property.K();
				return ConfigurationProvider.kj;
			}
			if (property.K("MaxResults"))
			{
				if (property.G())
					return "" + maxResults;
				maxResults = property.M();
				return ConfigurationProvider.kj;
			}
			if (property.K("StartByte"))
			{
				if (property.G())
					return "" + startByte;
				startByte = property.q();
				return ConfigurationProvider.kj;
			}
			if (property.K("SetBlobProperties"))
			{
				if (property.G())
					return "" + setBlobProperties;
				setBlobProperties = property.K();
				return ConfigurationProvider.kj;
			}
			if (property.K("SourceIfMatch"))
			{
				if (property.G())
					return "" + sourceIfMatch.LT();
				sourceIfMatch.eX(property.B());
				return ConfigurationProvider.kj;
			}
			if (property.K("EncodeBlockID"))
			{
				if (property.G())
					return "" + encodeBlockId;
				encodeBlockId = property.K();
				return ConfigurationProvider.kj;
			}
			if (property.K("IncludeProperties"))
			{
				if (property.G())
					return "" + includeProperties;
				includeProperties = property.K();
				return ConfigurationProvider.kj;
			}
			if (property.K("IncludeContentMD5"))
			{
				if (property.G())
					return "" + includeContentMd5;
				includeContentMd5 = property.K();
				return ConfigurationProvider.kj;
			}
			if (property.K("BlobContentMD5"))
			{
				index = property.j();
				if (property.G())
					return ((StorageObjectInfo)blobs.H(index)).GetTag();
				return ConfigurationProvider.kj;
			}
			return base.GetProperty(property); //check base class for property implementation
		}
	}
}
