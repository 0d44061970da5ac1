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
			this.StorageHost.Set("blob.core.windows.net");
			includeContentMd5 = true;

			try
			{
				//initialize property variables
				Reset();
			}
			catch (StorageException){}

		}

		public int GetPublicAccessLevel()
		{
			return publicAccessLevel;
		}

		public string GetPrefix()
		{
			return prefix.Text();
		}

		public string GetContainerName()
		{
			return containerName.Text();
		}

		public string GetDelimiter()
		{
			return (delimiter.Text());
		}

		public string GetIfMatch()
		{
			return ifMatch.Text();
		}

		public string GetRange()
		{
			return range.Text();
		}

		public string GetLocalFilePath()
		{
			return localFile.GetPath();
		}

		public byte[] GetBlobData()
		{
			return blobData.GetData();
		}

		public int SetPublicAccessLevel(int level)
		{
			publicAccessLevel = level;
			return 0;
		}

		public int SetPrefix(string value)
		{
			prefix.Set(value);
			return 0;
		}

		public int SetContainerName(string value)
		{
			containerName.Set(value);
			return 0;
		}

		public int SetDelimiter(string value)
		{
			delimiter.Set(value);
			return 0;
		}

		public int SetIfMatch(string value)
		{
			ifMatch.Set(value);
			return 0;
		}

		public void SetRange(string value)
		{
			range.Set(value);
		}

		public void SetLocalFilePath(string path)
		{
			localFile.SetPath(path);
			if (localFile.PathLength() > 0)
				sourceStream = null;
		}

		public void SetSourceStream(StreamAdapter stream)
		{
			sourceStream = stream;
			if (sourceStream != null) localFile.Clear();
		}

		public int SetBlobData(byte[] data)
		{
			return blobData.SetData(data);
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
			marker.Set("");
			prefix.Set("");
			this.delimiter.Set("");
			encryptionKeyData.Set("");
			encryptionIVData.Set("");
			this.encryptionPassword.Set("");
			blobData.SetText("");
			snapshot.Set("");
			containerName.Set("");
			this.leaseId.Set("");
			ifMatch.Set("");
			sourceIfMatch.Set("");
			sourceLeaseId.Set("");
			localFile.SetPath("");
			blobContentEncoding.Set("");
			range.Set("");
			blobContentType.Set("application/octet-stream");
			containers.Clear();
			blobs.Clear();
			blocks.Clear();
			PerformAction(4);
			SetStartOffset(0L);
			SetBufferSize(64000);
			ClearRawHeadersAndLocalFile();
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

		public void ClearRawHeadersAndLocalFile()
		{
			RawHeaders.Clear();
			localFile.Clear();
		}


		/**
			List containers
		*/
		public int ListContainers()
		{
			int retVal = 0;

			//clear container collection
			containers.Clear();

			this.ValidStatusCodes.Set("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("GET");
			base.ValidateCredentials();
			base.ResourcePath.Set("/");

			//set up query parameters
			AddQueryParameter("comp", "list");

			if (prefix.Length() > 0)
				AddQueryParameter("prefix", prefix.Text());
			if (marker.Length() > 0)
				AddQueryParameter("marker", marker.Text());
			if (maxResults > 0)
			{
				TextBuilder maxResultsText = new TextBuilder();
				maxResultsText.Append(maxResults);
				AddQueryParameter("maxresults", maxResultsText.Text());
			}
			if (includeMetadata == true)
				AddQueryParameter("include", "metadata");

			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				Get(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
			}

			//now process the http response
			base.ValidateResponseStatus();
			XmlDocumentReader reader = new XmlDocumentReader(null, this);
			reader.eK(true);
			reader.Parse(Base64Helper.GetString(((BaseTransport)this).GetResponseBody()));

			XmlValueReader values = new XmlValueReader();
			string nextMarker = values.ReadText(reader, "/EnumerationResults/NextMarker");

			//store the nextmarker for next list
			SetMarker(nextMarker);

			reader.SelectPath("/EnumerationResults/Containers/");
			int count = reader.GetChildCount();
			for (int index = 0; index < count; index++)
			{
				string name = values.ReadIndexedText(reader, "/EnumerationResults/Containers/[%i]/Name", index);
				string url = values.ReadIndexedText(reader, "/EnumerationResults/Containers/[%i]/Url", index);

				string lastModified = values.ReadIndexedText(reader, "/EnumerationResults/Containers/[%i]/Properties/Last-Modified", index);
				string etag = values.ReadIndexedText(reader, "/EnumerationResults/Containers/[%i]/Properties/Etag", index);

				TextBuilder metadataPath = new TextBuilder();
				metadataPath.Set("/EnumerationResults/Containers/Container[");
				metadataPath.Append(index + 1);
				metadataPath.Append("]/Metadata");

				//save containers info to the container collection
				ContainerInfo container = new ContainerInfo();
				TextBuilder modifiedText = new TextBuilder();
				container.SetEtag(etag);
				FormatHttpDate(modifiedText, lastModified);
				//get date string
				container.SetLastModified(modifiedText.Text());
				container.SetContainerName(name);
				container.SetUrl(url);

				FireContainerList(container.GetContainerName(), container.GetEtag(), container.GetUrl(), container.GetLastModified());

				//also save metadata for this container into metadata collection
				if (includeMetadata == true)
				{
					try
					{
						reader.SelectPath(metadataPath.Text());
						for (int i = 0; i < reader.GetChildCount(); i++)
						{
							XmlElementEntry node = reader.GetChild(i);
							string mdKey = node.GetName();
							string mdVal = node.GetText();
							FireMetadata(container.GetContainerName(), mdKey, mdVal);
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
		public int CreateContainer()
		{
			int retVal = 0;

			this.ValidStatusCodes.Set("201");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());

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
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendPut(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
			}

			base.ValidateResponseStatus();

			//get Etag and last-modified list from the response headers
			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			return retVal;
		}

		public int GetContainerMetadata()
		{
			int retVal = 0;

			//clear metadata collection
			MetadataItems.Clear();

			this.ValidStatusCodes.Set("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());

			//set up query parameters
			AddQueryParameter("restype", "container");
			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				Get(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
			}

			base.ValidateResponseStatus();

			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");
			//add the container's metadata to the metadata collection, the container name is passed in
			ReadResponseHeader("x-ms-meta-", containerName.Text());

			return retVal;
		}

		public int SetContainerMetadata()
		{
			int retVal = 0;

			this.ValidStatusCodes.Set("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());

			//set up query parameters
			AddQueryParameter("restype", "container");
			AddQueryParameter("comp", "metadata");

			base.AddMetadataHeaders();

			base.SetDateHeader();
			base.SetVersionHeader();
			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendPut(base.TargetUrl.Text());
			}catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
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

			this.ValidStatusCodes.Set("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

			//set up query parameters
			if (includeProperties == false) //only metadata unless properties are requested
				AddQueryParameter("comp", "metadata");
			if (snapshot.Length() > 0) //if a snapshot name is provided
			{
				AddQueryParameter("snapshot", snapshot.Text());
			}
			if (ifMatch.Length() > 0)
				SetHeader("If-Match", ifMatch.Text());

			base.SetDateHeader();
			base.SetVersionHeader();
			if (this.leaseId.Length() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.Text());

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				Get(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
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

			this.ValidStatusCodes.Set("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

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

			if (ifMatch.Length() > 0)
				SetHeader("If-Match", ifMatch.Text());
			if (this.leaseId.Length() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.Text());

			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();

			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendPut(base.TargetUrl.Text());
			}catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
			}

			base.ValidateResponseStatus();

			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			return retVal;
		}

		public int GetContainerAcl()
		{

			int retVal = 0;

			this.ValidStatusCodes.Set("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());

			//set up query parameters
			AddQueryParameter("restype", "container");
			AddQueryParameter("comp", "acl");

			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				Get(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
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

		public int SetContainerAcl()
		{

			int retVal = 0;

			this.ValidStatusCodes.Set("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());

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
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendPut(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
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

			this.ValidStatusCodes.Set("202");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("DELETE");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());

			//set up query parameters
			AddQueryParameter("restype", "container");

			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendDelete(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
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

			this.ValidStatusCodes.Set("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());

			//set up query parameters
			AddQueryParameter("restype", "container");
			AddQueryParameter("comp", "list");
			if (prefix.EqualsIgnoreCase("") == false)
				AddQueryParameter("prefix", prefix.Text());
			if (delimiter.EqualsIgnoreCase("") == false)
				AddQueryParameter("delimiter", delimiter.Text());
			if (marker.EqualsIgnoreCase("") == false)
				AddQueryParameter("marker", marker.Text());
			if (maxResults > 0)
			{
				TextBuilder maxResultsText = new TextBuilder();
				maxResultsText.Append(maxResults);
				AddQueryParameter("maxresults", maxResultsText.Text());
			}
			if (includeMetadata)
				AddQueryParameter("include", "metadata");
			if (includeSnapshots)
			{
				//you cannot pass in a delimiter and specify snapshots in the inclusion set
				if (delimiter.EqualsIgnoreCase("") == false)
					throw new StorageException(601, "If you call List Blobs with a delimiter, you cannot also include snapshots in the enumeration.");
				AddQueryParameter("include", "snapshots");
			}
			if (includeUncommitted)
				AddQueryParameter("include", "uncommittedblobs");

			base.SetDateHeader();
			base.SetVersionHeader();

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				Get(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
			}

			//now process the http response
			base.ValidateResponseStatus();
			XmlDocumentReader reader = new XmlDocumentReader(null, this);
			reader.eK(true);
			TextBuilder responseText = new TextBuilder();
			responseText.SetUtf8(((BaseTransport)this).GetResponseBody());
			reader.Parse(responseText.Text());
			XmlValueReader values = new XmlValueReader();
			string nextMarker = values.ReadText(reader, "/EnumerationResults/NextMarker");

			//store the nextmarker for next list
			SetMarker(nextMarker);

			//parse the Blob and BlobPrefix elements
			reader.SelectPath("/EnumerationResults/Blobs/");
			int count = reader.GetChildCount();
			for (int index = 0; index < count; index++)
			{
				reader.SelectPath("/EnumerationResults/Blobs/");//go back to root Blobs Node
				string nodeName = "";
				XmlElementEntry node = reader.GetChild(index);
				nodeName = node.GetName();
				if (this.CompareIgnoreCase(nodeName, "BlobPrefix") == 0)
				{
					string prefixName = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Name", index);
					FirePrefixList(prefixName, "");
					continue;
				}
				string name = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Name", index);
				string url = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Url", index);
				string snapshotName = "";

				values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]", index); //placeholder, do not use return value

				int childCount = reader.GetChildCount();
				for (int child = 0; child < childCount; child++)
				{
					node = reader.GetChild(child);
					nodeName = node.GetName();
					if (this.CompareIgnoreCase(nodeName, "Snapshot") == 0)
					{
						snapshotName = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Snapshot", index);
						break;
					}
				}
				string lastModified = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/Last-Modified", index);
				string etag = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/Etag", index);
				string contentLength = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-Length", index);
				System.Int64 size = 0;
				if (this.CompareIgnoreCase(contentLength, "") != 0)
					size = Base64Helper.ParseLong(contentLength);

				string contentType = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-Type", index);
				string contentEncoding = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-Encoding", index);
				string contentLanguage = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-Language", index);
				string cacheControl = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/Cache-Control", index);
				string blobType = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/BlobType", index);
				string contentMd5 = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/Content-MD5", index);
				string leaseStatus = "";

				values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties", index); //placeholder, do not use return value

				int propertyCount = reader.GetChildCount();
				for (int property = 0; property < propertyCount; property++)
				{
					node = reader.GetChild(property);
					nodeName = node.GetName();
					if (this.CompareIgnoreCase(nodeName, "LeaseStatus") == 0)
					{
						leaseStatus = values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Properties/LeaseStatus", index);
					}
				}

				StorageObjectInfo blob = new StorageObjectInfo();
				TextBuilder modifiedText = new TextBuilder();
				blob.SetName(name);
				blob.SetBlobType(blobType);
				blob.SetBlobEtag(etag);
				blob.SetUrl(url);
				blob.SetLeaseStatus(leaseStatus);
				blob.SetSnapshot(snapshotName);
				blob.SetSize(size);
				blob.SetBlobContentType(contentType);
				blob.SetContentEncoding(contentEncoding);
				blob.SetContentLanguage(contentLanguage);
				blob.SetBlobContentMd5(contentMd5);
				blob.SetCacheControl(cacheControl);
				FormatHttpDate(modifiedText, lastModified);
				blob.SetLastModified(modifiedText.Text());

				FireBlobList(blob.GetName(), blob.GetBlobType(), blob.GetBlobEtag(), blob.GetUrl(), blob.GetLeaseStatus(), blob.GetSnapshot(), blob.GetSize(), blob.GetBlobContentType(), blob.GetContentEncoding(), blob.GetContentLanguage(), blob.GetCacheControl(), blob.GetLastModified());

				//save blob object to blob collection
				blobs.Add(blob);

				//fire metadata items of the blob
				values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]", index); //placeholder, do not use return value
				propertyCount = reader.GetChildCount();
				for (int child = 0; child < propertyCount; child++)
				{
					node = reader.GetChild(child);
					nodeName = node.GetName();
					if (this.CompareIgnoreCase(nodeName, "Metadata") == 0)
					{
						values.ReadIndexedText(reader, "/EnumerationResults/Blobs/[%i]/Metadata", index); //placeholder, do not use return value
						int metadataCount = reader.GetChildCount();
						for (int i = 0; i < metadataCount; i++)
						{
							XmlElementEntry item = reader.GetChild(i);
							string mdKey = item.GetName();
							string mdVal = item.GetText();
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

			this.ValidStatusCodes.Set("201");

			StreamAdapter input;
			bool ownsInput = false;

			base.ResetState(); //reset sockets and other properties

			PerformAction(4);
			base.ValidateCredentials();
			this.ValidateContainerName();

			//pick the upload source: stream, blob data or local file
			if (sourceStream != null)
			{
				input = sourceStream;
			}
			else if (localFile.PathLength() == 0)
			{
				input = new ByteStream(blobData.GetData());
				ownsInput = true;
			}
			else
			{
				FileHandle file = new FileHandle(localFile.GetPath());
				if (!file.Exists())
					throw new StorageException(604, "Cannot open file \"" + GetLocalFilePath() + "\" for reading.");
				try
				{
					input = new FileInputStream(GetLocalFilePath());
					ownsInput = true;
				}
				catch (Exception)
				{
					throw new StorageException(604, "Cannot open file \"" + localFile.GetPath() + "\" for reading.");
				}
			}

			//encrypt the data on the fly if a key is set
			if (encryptionPassword.Length() > 0 || encryptionKeyData.Length() > 0 || encryptionIVData.Length() > 0)
			{
				KeyDerivation derivation = new KeyDerivation();

				byte[] key = null;
				byte[] iv = null;

				int keySize = 32;
				int ivSize = 16;

				try
				{
					if (encryptionKeyData.Length() > 0 && encryptionIVData.Length() > 0)
					{
						//key and iv were given as encoded strings, convert them back into raw bytes
						TextBuilder decoded = new TextBuilder();
						DecodeKeyBytes(encryptionKeyData.ToBytes(), decoded);
						key = decoded.ToBytes();
						decoded.Clear();
						DecodeKeyBytes(encryptionIVData.ToBytes(), decoded);
						iv = decoded.ToBytes();
					}
					else
					{
						//derive key and iv from the password
						key = new byte[keySize];
						iv = new byte[ivSize];
						derivation.SetPassword(encryptionPassword.Text());
						derivation.DeriveKeyAndIV(0, key, iv, false);
					}
					SymmetricCipher cipher = new SymmetricCipher(key, iv, System.Security.Cryptography.CipherMode.ECB, System.Security.Cryptography.PaddingMode.PKCS7);
					input = new EncryptingStream(input, cipher);
				}
				catch (Exception)
				{
					throw new StorageException(2801, "Error decrypting object.");
				}
			}

			ByteBuffer buffer = new ByteBuffer();
			byte[] chunk = new byte[65536];
			int read = 0;
			bool useBlocks = false;
			try
			{
				while ((read = input.ReadFully(chunk)) > 0)
				{
					if (buffer.Length() > MaxSingleUploadSize - read)
					{
						useBlocks = true;
						break;
					}
					buffer.Append(chunk, 0, read);
				}

				if (!useBlocks)
				{
					//the whole blob fits into a single put
					base.SetVerb("PUT");
					base.ResourcePath.Set("/"); //set object name to container name
					base.ResourcePath.Append(containerName.Text());
					base.ResourcePath.Append("/");
					base.ResourcePath.Append(name);
					base.SetDateHeader();
					base.SetVersionHeader();
					if (ifMatch.Length() > 0)
						SetHeader("If-Match", ifMatch.Text());
					SetRequestBody(buffer.ToArray());
					SetHeader("x-ms-blob-type", "BlockBlob");
					SetHeader("Content-Length", "" + buffer.Length());
					if (includeContentMd5)
						AddContentMd5Header(ContentMd5Header);
					if (blobContentType.Length() > 0)
						SetHeader("Content-Type", blobContentType.Text());
					if (blobContentEncoding.Length() > 0)
						SetHeader("Content-Encoding", blobContentEncoding.Text());
					base.AddMetadataHeaders();
					if (this.leaseId.Length() > 0) //lease id provided
						SetHeader("x-ms-lease-id", this.leaseId.Text());

					BuildRequestUrl(base.TargetUrl);
					try
					{
						//parse response
						SendPut(base.TargetUrl.Text());
					}
					catch (StorageException ex)
					{
						TextBuilder errorText = new TextBuilder();
						ParseErrorResponse(errorText);
						if (errorText.EqualsIgnoreCase(""))
							throw ex;
						else
							throw new StorageException(601, errorText.Text());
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
						int removed = skip > buffer.Length() ? buffer.Length() : (int)skip;
						buffer.RemoveRange(0, removed);
						skip -= removed;
					}
					if (skip > 0)
						input.Skip(skip);

					System.Security.Cryptography.HashAlgorithm md5 = null;
					TextBuilder md5Text = new TextBuilder();
					if (includeContentMd5)
					{
						md5 = CryptoFactory.CreateHash("md5");
						md5.Initialize();
					}
					do
					{
						buffer.Append(chunk, 0, read);
						UploadBlockChunk(buffer, name, md5, md5Text);
					} while ((read = input.ReadFully(chunk)) > 0);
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
					input.CloseStream();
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

			this.ValidStatusCodes.Set("201");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();

			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

			//set up query parameters
			AddQueryParameter("comp", "blocklist");

			base.SetDateHeader();
			base.SetVersionHeader();

			TextBuilder body = new TextBuilder();
			body.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");

			body.Append("<BlockList>");

			for (int index = 0; index < blocks.Size(); index++)
			{
				BlockInfo block = (BlockInfo)blocks.ItemAt(index);
				string tag = "Latest";

				switch (block.GetBlockType())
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
				body.Append("<");
				body.Append(tag);
				body.Append(">");
				if (encodeBlockId)
					body.Append(block.GetEncodedName());
				else
					body.Append(block.GetName());
				body.Append("</");
				body.Append(tag);
				body.Append(">");
			}

			body.Append("</BlockList>");
			base.AddMetadataHeaders();
			SetRequestBody(body.ToBytes());

			TextBuilder lengthText = new TextBuilder();
			lengthText.Append(body.Length());
			SetHeader("Content-Length", lengthText.Text());

			if (this.leaseId.Length() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.Text());
			if (ifMatch.Length() > 0)
				SetHeader("If-Match", ifMatch.Text());
			if (blobContentType.Length() > 0)
				SetHeader("x-ms-blob-content-type", blobContentType.Text());
			if (blobContentEncoding.Length() > 0)
				SetHeader("x-ms-blob-content-encoding", blobContentEncoding.Text());
			if (includeContentMd5 && includeMd5 != false && md5Text.Length() > 0)//include blob content md5 header if set and requested
				SetHeader(BlobContentMd5Header, md5Text.Text());

			base.AddTimeoutQuery();

			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendPut(base.TargetUrl.Text());
			}catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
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

			this.ValidStatusCodes.Set("200");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

			//set up query parameters
			AddQueryParameter("comp", "blocklist");
			if (snapshot.Length() > 0) //if a snapshot name is provided
			{
				AddQueryParameter("snapshot", snapshot.Text());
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

			if (ifMatch.Length() > 0)
				SetHeader("If-Match", ifMatch.Text());

			base.SetDateHeader();
			base.SetVersionHeader();

			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				Get(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
			}

			//now process the http response into the block list
			base.ValidateResponseStatus();

			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			XmlDocumentReader reader = new XmlDocumentReader(null, this);
			reader.eK(true);
			reader.Parse(Base64Helper.GetString(((BaseTransport)this).GetResponseBody()));
			XmlValueReader values = new XmlValueReader();

			reader.SelectPath("/BlockList");

			for (int listIndex = 0; listIndex < reader.GetChildCount(); listIndex++)
			{
				XmlElementEntry listNode = (XmlElementEntry)reader.GetChildren().GetItem(listIndex);
				string listName = listNode.GetName();
				bool committed = (this.CompareNoCase(listName, "CommittedBlocks") == 0);
				string listTag = committed ? "CommittedBlocks" : "UncommittedBlocks";

				TextBuilder listPath = new TextBuilder();
				listPath.Set("/BlockList/");
				listPath.Append(listTag);
				reader.SelectPath(listPath.Text());
				int blockCount = reader.GetChildCount();
				for (int blockIndex = 0; blockIndex < blockCount; blockIndex++)
				{
					TextBuilder path = new TextBuilder();
					path.Set(listPath.Text());
					path.Append("/[%i]/Name");
					string blockName = values.ReadIndexedText(reader, path.Text(), blockIndex);

					path.Set(listPath.Text());
					path.Append("/[%i]/Size");
					int blockSize = (int)(Base64Helper.ParseLong(values.ReadIndexedText(reader, path.Text(), blockIndex)));

					BlockInfo block = new BlockInfo();
					TextBuilder blockId = new TextBuilder();
					blockId.Append(blockName);
					if (encodeBlockId == true)
						blockId.DecodeBase64(); //convert decoded base64enc blockid back to text

					block.SetName(blockId.Text());
					block.SetBlockType(committed ? 0 : 1);
					block.SetSize(blockSize);

					blocks.Add(block);

					FireBlockList(block.GetName(), block.GetBlockType(), block.GetSize());
				}
				reader.SelectPath("/BlockList");//reset base back
			}
			return retVal;
		}

		/**
			puts the blob data as a block with the given block id
		*/
		public int CreateBlock(string name, string blockId)
		{
			TextBuilder blockIdText = new TextBuilder();
			blockIdText.Set(blockId);
			if (encodeBlockId == true)
			{
				int length = 0;
				length = blockIdText.Length();
				blockIdText.Clear();
				blockIdText.AppendBase64(blockId, length);
			}
			return this.PutBlock(name, blockIdText.Text(), blobData);

		}

		public int LeaseBlob(string name, int action)
		{
			int retVal = 0;

			this.ValidStatusCodes.Set("200, 201, 202");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

			//set up query parameters
			AddQueryParameter("comp", "lease");

			base.SetDateHeader();
			base.SetVersionHeader();

			if (this.leaseId.Length() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.Text());
			if (ifMatch.Length() > 0)
				SetHeader("If-Match", ifMatch.Text());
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

			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendPut(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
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

			this.ValidStatusCodes.Set("201");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("PUT");
			base.ResourcePath.Set("/"); //set object name to the target container and blob
			base.ResourcePath.Append(targetContainer);
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(targetName);

			base.ValidateCredentials();
			ValidateContainerName();

			TextBuilder source = new TextBuilder();
			source.Append("/");
			source.Append(base.GetAccountName());
			source.Append("/");
			source.Append(containerName.Text());
			source.Append("/");
			source.Append(sourceName);
			//add query parameters to first part of path
			if (snapshot.Length() > 0)
			{
				source.Append("?snapshot=");
				source.Append(snapshot.Text());
			}
			//encode the actual source url path
			TextBuilder encSRC = new TextBuilder();
			UrlEncode(encSRC, source.Text());

			SetHeader("x-ms-copy-source", encSRC.Text());

			base.AddMetadataHeaders();

			if (this.leaseId.Length() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.Text());
			if (sourceLeaseId.Length() > 0) //source lease id provided
				SetHeader("x-ms-source-lease-id", sourceLeaseId.Text());
			if (ifMatch.Length() > 0)
				SetHeader("If-Match", ifMatch.Text());
			if (sourceIfMatch.Length() > 0)
				SetHeader("x-ms-source-if-match", sourceIfMatch.Text());
			base.SetDateHeader();
			base.SetVersionHeader();
			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendPut(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
			}

			base.ValidateResponseStatus();

			//get Etag and last-modified list from the response headers
			ReadResponseHeader("ETag", "");
			ReadResponseHeader("Last-Modified", "");

			return retVal;
		}

		public int DeleteBlob(string name, int deleteSnapshots)
		{
			int retVal = 0;

			this.ValidStatusCodes.Set("202");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("DELETE");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

			//set up query parameters
			if (snapshot.Length() > 0) //if a snapshot name is provided
			{
				AddQueryParameter("snapshot", snapshot.Text());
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

			if (this.leaseId.Length() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.Text());
			if (ifMatch.Length() > 0)
				SetHeader("If-Match", ifMatch.Text());

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendDelete(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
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

			this.ValidStatusCodes.Set("200, 206");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("GET");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

			//set up query parameters
			if (snapshot.Length() > 0) //if a snapshot name is provided
			{
				AddQueryParameter("snapshot", snapshot.Text());
			}

			if (this.leaseId.Length() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.Text());
			if (ifMatch.Length() > 0)
				SetHeader("If-Match", ifMatch.Text());

			//partition file (byte offsets)
			if (range.Length() > 0)
			{
				TextBuilder rangeText = new TextBuilder();
				rangeText.Set("bytes=");
				rangeText.Append(range.Text());
				SetHeader("x-ms-range", rangeText.Text());
			}

			//end set up the http request
			base.SetDateHeader();
			base.SetVersionHeader();
			BuildRequestUrl(base.TargetUrl);

			StreamAdapter target = null; //output target: given stream, local file or memory

			if (downloadStream != null)
			{
				target = downloadStream;
			}
			//prepare the local file as output target
			else if (localFile.PathLength() > 0)
			{
				FileHandle file = new FileHandle(GetLocalFilePath());
				if (file.Exists())
				{
					if (!overwrite)
						throw new StorageException(605, "LocalFile exists and Overwrite is set to False.");
				}
				else
				{
					if (!file.Exists())
					{
						try
						{
							file.Create();
						}
						catch (Exception)
						{
							throw new StorageException(601, "The local file cannot be created.");
						}
					}
				}

				try
				{
					target = new FileWriter(GetLocalFilePath(), false);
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
			if (encryptionPassword.Length() > 0 || encryptionKeyData.Length() > 0 || encryptionIVData.Length() > 0)
			{

				KeyDerivation derivation = new KeyDerivation();

				byte[] key = null;
				byte[] iv = null;

				int keySize = 32;
				int ivSize = 16;

				try
				{
					if (encryptionKeyData.Length() > 0 && encryptionIVData.Length() > 0)
					{
						//key and iv were given as encoded strings, convert them back into raw bytes
						TextBuilder decoded = new TextBuilder();

						DecodeKeyBytes(encryptionKeyData.ToBytes(), decoded);
						key = decoded.ToBytes();
						decoded.Clear();

						DecodeKeyBytes(encryptionIVData.ToBytes(), decoded);
						iv = decoded.ToBytes();
					}
					else
					{
						//derive key and iv from the password
						key = new byte[keySize];
						iv = new byte[ivSize];
						derivation.SetPassword(encryptionPassword.Text());
						derivation.DeriveKeyAndIV(0, key, iv, false);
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
				SetResponseStream(new EncryptedWriter(target, decryptor));
			else
				SetResponseStream(target);


			try
			{
				//parse ordinary response
				Get(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
			}

			//finalize the http response
			base.ValidateResponseStatus();

			//set blob content
			if (target is MemoryWriter)
				blobData.SetData(((MemoryWriter)target).ToArray()); //store for outside access

			if (!oc)
			{
				try
				{
					target.FlushStream();
				}
				catch (Exception)
				{
				}
			}
			if (!oc && ownsTarget) //the local target is closed, a given one stays open
			{
				try
				{
					target.CloseStream();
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

			this.ValidStatusCodes.Set("201");

			base.ResetState(); //reset sockets and other properties

			//set up the http request
			PerformAction(4);
			base.SetVerb("PUT");
			base.ValidateCredentials();
			ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

			//set up query parameters
			AddQueryParameter("comp", "snapshot");
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddMetadataHeaders();
			if (leaseId.Length() > 0) //lease id provided
				SetHeader("x-ms-lease-id", leaseId.Text());
			SetHeader("Content-Length", "0");

			base.AddTimeoutQuery();
			BuildRequestUrl(base.TargetUrl);
			if (ifMatch.Length() > 0)
				SetHeader("If-Match", ifMatch.Text());
			try
			{
				//parse response
				SendPut(base.TargetUrl.Text());
			}
			catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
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
			BlockInfo block = new BlockInfo();
			block.SetBlockType(type);
			block.SetName(name);
			blocks.Add(block);

			return 0;
		}

		//generate an SAS for blobs
		public string GetSharedAccessSignature(string name, System.Int64 expiry)
		{
			bool containerSource = (((ConfigurationProvider)this).LengthOf(name) == 0);

			TextBuilder resource = new TextBuilder();
			resource.Set("/");
			resource.Append(base.GetAccountName());
			resource.Append("/");
			resource.Append(containerName.Text());
			resource.Append("/");
			resource.Append(name);


			TextBuilder startTime = new TextBuilder();
			TextBuilder endTime = new TextBuilder();
			SetTimestampWithOffset(startTime, 0L);
			SetTimestampWithOffset(endTime, expiry);
			string permissions = "r";

			string signedIdentifier = "";

			string version = "2012-02-12";


			TextBuilder stringToSign = new TextBuilder();
			TextBuilder signature = new TextBuilder();
			stringToSign.Append(permissions);
			stringToSign.Append("\n");
			stringToSign.Append(startTime.Text());
			stringToSign.Append("\n");
			stringToSign.Append(endTime.Text());
			stringToSign.Append("\n");
			stringToSign.Append(resource.Text());
			stringToSign.Append("\n");
			stringToSign.Append(signedIdentifier);
			stringToSign.Append("\n");
			stringToSign.Append(version);
			ComputeSignature(stringToSign, signature);

			base.ResetState();
			base.ValidateCredentials();
			ValidateContainerName();

			AddQueryParameter("sv", version);
			AddQueryParameter("st", startTime.Text()); //"s"tart "t"ime
			AddQueryParameter("se", endTime.Text()); //"e"nd "t"ime
			AddQueryParameter("sr", containerSource ? "c" : "b"); //"s" signed "r"esource
			AddQueryParameter("sp", permissions); //"s" signed "p"ermissions
			if (((ConfigurationProvider)this).LengthOf(signedIdentifier) > 0)
				AddQueryParameter("si", signedIdentifier); //"s" signed "i"dentifier
			AddQueryParameter("sig", signature.Text()); //"sig" signature
			base.ResourcePath.Set("/");
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

			BuildRequestUrl(base.TargetUrl);
			return base.TargetUrl.Text();
		}

		public void ApplySourceStream(StreamAdapter source)
		{
			SetSourceStream(source);
		}

		#region Properties

		//methods: get/set 
		public string GetSnapshot()
		{
			return snapshot.Text();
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

		public string GetEncryptionPassword()
		{
			return encryptionPassword.Text();
		}

		public string GetLeaseId()
		{
			return leaseId.Text();
		}

		public string GetMarker()
		{
			return marker.Text();
		}

		public bool IsOverwriteEnabled()
		{
			return overwrite;
		}

		public void SetSnapshot(string value)
		{
			snapshot.Set(value);
		}

		public void SetEncryptionPassword(string value)
		{
			encryptionPassword.Set(value);
		}

		public void SetLeaseId(string value)
		{
			leaseId.Set(value);
		}

		public void SetOverwriteEnabled(bool value)
		{
			overwrite = value;
		}

		public void SetMarker(string value)
		{
			marker.Set(value);
		}

		#endregion

		#region Helpers

		//return the first instance of name's value, if there are duplicate entries in 
		//the response, the first one will be returned
		private void ReadResponseHeader(string name, string ownerName)
		{
			int itemCount = base.GetResponseHeaderCount();
			TextBuilder keyhelp = new TextBuilder();
			int i = 0;
			for (i = 0; i < itemCount; i++) //go through list of collected items from current response
			{
				string k = GetResponseHeaderName(i);
				string v = GetResponseHeaderValue(i);
				keyhelp.Set(k);
				if (keyhelp.StartsWith(name))
				{
					if (this.CompareNoCase("ETag", name) == 0)
					{
						base.ETag.Set(v);
						break;
					}
					else if (this.CompareNoCase("Last-Modified", name) == 0)
					{
						TextBuilder modifiedText = new TextBuilder();
						FormatHttpDate(modifiedText, v);
						LastModified.Set(modifiedText.Text());
						break;
					}
					else if (this.CompareNoCase("x-ms-snapshot", name) == 0)
					{
						snapshot.Set(v);
						break;
					}
					else if (this.CompareNoCase("x-ms-lease-id", name) == 0)
					{
						this.leaseId.Set(v);
						break;
					}
					else if (this.CompareNoCase("x-ms-blob-public-access", name) == 0)
					{
						//container or blob, public access level string
						if (this.CompareNoCase("container", v) == 0)
						{
							publicAccessLevel = 0;
							break;
						}
						if (this.CompareNoCase("blob", v) == 0)
						{
							publicAccessLevel = 1;
							break;
						}
						//there is no private public access level string
					}
					else if (keyhelp.StartsWith("x-ms-meta-")) //metadata item
					{
						KeyValueItem item = new KeyValueItem();

						keyhelp.RemoveFirst(10);//get characters after x-ms-meta-

						item.SetName(keyhelp.Text());
						item.SetValue(v);
						MetadataItems.Add(item);
						FireMetadata(ownerName, keyhelp.Text(), v);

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
					md5Text.SetBase64(hash, hash.Length);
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
				hash = CryptoFactory.ComputeHash("md5", data);
			}
			catch (Exception)
			{
				throw new StorageException(2801, "Error when using MD5 hashing post data.");
			}

			md5Text.SetBase64(hash, hash.Length);

		}

		private void AddContentMd5Header(string headerName)
		{
			TextBuilder md5Text = new TextBuilder();
			ComputeMd5Base64(((BaseTransport)this).GetRequestBody(), md5Text);

			SetHeader(headerName, md5Text.Text());
		}

		//upload a non complete blob by the unit of Block
		private int UploadBlockChunk(ByteBuffer buffer, string name, System.Security.Cryptography.HashAlgorithm md5, TextBuilder md5Text)
		{
			return UploadBlocks(buffer, name, false, md5, md5Text);
		}

		//end block upload by switching to last block
		private int UploadFinalBlock(ByteBuffer buffer, string name, System.Security.Cryptography.HashAlgorithm md5, TextBuilder md5Text)
		{
			return UploadBlocks(buffer, name, true, md5, md5Text);
		}

		//internal helper for block blob uploads
		private int UploadBlocks(ByteBuffer buffer, string name, bool isLast, System.Security.Cryptography.HashAlgorithm md5, TextBuilder md5Text)
		{
			int retVal = 0;

			//keep full blocks buffered until the last call, then send the rest
			int threshold = isLast ? 0 : 4194303;
			while (buffer.Length() > threshold)
			{
				base.ValidateResponseStatus();

				byte[] data = buffer.GetRange(0, buffer.Length() > 4194304 ? 4194304 : buffer.Length()); //no more than 4mb in one put

				DataBlock block = new DataBlock();
				block.Load(data);

				if (includeContentMd5)
					UpdateHash(md5, block.GetData(), false, md5Text);

				//build input block id
				TextBuilder blockId = new TextBuilder();
				CreateBlockId(blockId);

				BlockInfo entry = new BlockInfo();
				entry.SetName(blockId.Text());
				entry.SetBlockType(1);
				entry.SetSize(block.Length());

				//send block to service
				retVal = PutBlock(name, encodeBlockId ? entry.GetEncodedName() : entry.GetName(), block);
				startByte += block.Length();

				blocks.Add(entry);

				FireBlockList(entry.GetName(), entry.GetBlockType(), entry.GetSize());

				//remove the data that was sent
				buffer.RemoveRange(0, block.Length());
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
			blockId.Clear(); //clear block id to build a new one

			string id = "";
			id = System.Guid.NewGuid().ToString("N");

			//build input block id
			blockId.Set(id);
		}

		//send an individual block to the server
		private int PutBlock(string name, string blockId, DataBlock block)
		{
			int retVal = 0;

			base.ResetState(); //reset sockets and other properties

			this.ValidStatusCodes.Set("201");

			//set up the http request
			PerformAction(4);
			base.SetVerb("PUT");
			base.ValidateCredentials();
			this.ValidateContainerName();
			base.ResourcePath.Set("/"); //set object name to container name
			base.ResourcePath.Append(containerName.Text());
			base.ResourcePath.Append("/");
			base.ResourcePath.Append(name);

			//set up query parameters
			AddQueryParameter("comp", "block"); //this param must be set before calling base.SetDateHeader();
			AddQueryParameter("blockid", blockId);

			base.SetDateHeader();
			base.SetVersionHeader();

			SetRequestBody(block.GetData());
			if (includeContentMd5)
				AddContentMd5Header(BlobContentMd5Header);

			TextBuilder lengthText = new TextBuilder();
			lengthText.Append(block.Length());
			SetHeader("Content-Length", lengthText.Text());

			if (this.leaseId.Length() > 0) //lease id provided
				SetHeader("x-ms-lease-id", this.leaseId.Text());

			BuildRequestUrl(base.TargetUrl);
			try
			{
				//parse response
				SendPut(base.TargetUrl.Text());
			}catch (StorageException ex)
			{
				TextBuilder errorText = new TextBuilder();
				ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase(""))
					throw ex;
				else
					throw new StorageException(601, errorText.Text());
			}

			base.ValidateResponseStatus();


			return retVal;
		}

		//decode an encoded key or iv string into raw bytes
		private int DecodeKeyBytes(byte[] encoded, TextBuilder decoded)
		{
			int retVal = 0;
			Base64Coder processor = new Base64Coder(null, new object());
			processor.SetEncode(false);
			processor.SetInput(encoded);

			processor.SetLineLength(8);
			try
			{
				processor.Process();
			}
			catch (StorageException)
			{
				decoded.SetBytes(ConfigurationProvider.EmptyBytes); //error
			}

			decoded.SetBytes(processor.GetOutput()); //store result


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
			if (containerName.Length() == 0)
				throw new StorageException(603, "Container name is not set.");

			if (containerName.Length() < 3 || containerName.Length() > 63)
				throw new StorageException(603, "Container names must be from 3 through 63 characters long");

			if (containerName.EqualsIgnoreCase("$root")) //it's the root container name
				return 0;

			//get the first and last chars in the container name string
			char currChar;

			char lastChar;

			currChar = containerName.CharAt(0);
			lastChar = containerName.CharAt(containerName.Length() - 1);
			if (currChar == '-' || lastChar == '-')
			{
				throw new StorageException(603, "Every dash (-) character must be immediately preceded and followed by a letter or number.");
			}

			//now loop through each char and make sure it is either alphanumeric, a dash, or lowercase
			for (int i = 0; i < containerName.Length(); i++)
			{
				if (!IsLowercaseAlphanumericOrDash(containerName.CharAt(i))) //this method ensures both dash, alphanumeric, or lower case
					throw new StorageException(603, "Container names must start with a letter or number, and can contain only letters, numbers, and the dash (-) character, and all letters in a container name must be lowercase.");

				if (containerName.CharAt(i) == '-' && containerName.CharAt(i - 1) == '-') //the second check is never reached for the first char since it can never be a dash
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

			if (property.IsNamed("BlobContentEncoding"))
			{
				if (property.IsQuery())
					return blobContentEncoding.Text(); //get current value
				blobContentEncoding.Set(property.GetValue()); //set new value
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("BlobContentType"))
			{
				if (property.IsQuery())
					return blobContentType.Text();
				blobContentType.Set(property.GetValue());
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("SourceLeaseID"))
			{
				if (property.IsQuery())
					return sourceLeaseId.Text();
				sourceLeaseId.Set(property.GetValue());
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("EncryptionIV"))
			{
				if (property.IsQuery())
					return encryptionIVData.Text();
				encryptionIVData.Set(property.GetValue());
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("EncryptionKey"))
			{
				if (property.IsQuery())
					return encryptionKeyData.Text();
				encryptionKeyData.Set(property.GetValue());
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("IncludeMetadata"))
			{
				if (property.IsQuery())
					return "" + includeMetadata;
				includeMetadata = property.GetBoolValue();
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("IncludeSnapshots"))
			{
				if (property.IsQuery())
					return "" + includeSnapshots;
				includeSnapshots = property.GetBoolValue();
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("IncludeUncommittedBlobs"))
			{
				if (property.IsQuery())
					return "" + includeUncommitted;
				includeUncommitted = property.GetBoolValue();
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("MaxResults"))
			{
				if (property.IsQuery())
					return "" + maxResults;
				maxResults = property.GetIntValue();
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("StartByte"))
			{
				if (property.IsQuery())
					return "" + startByte;
				startByte = property.GetLongValue();
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("SetBlobProperties"))
			{
				if (property.IsQuery())
					return "" + setBlobProperties;
				setBlobProperties = property.GetBoolValue();
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("SourceIfMatch"))
			{
				if (property.IsQuery())
					return "" + sourceIfMatch.Text();
				sourceIfMatch.Set(property.GetValue());
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("EncodeBlockID"))
			{
				if (property.IsQuery())
					return "" + encodeBlockId;
				encodeBlockId = property.GetBoolValue();
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("IncludeProperties"))
			{
				if (property.IsQuery())
					return "" + includeProperties;
				includeProperties = property.GetBoolValue();
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("IncludeContentMD5"))
			{
				if (property.IsQuery())
					return "" + includeContentMd5;
				includeContentMd5 = property.GetBoolValue();
				return ConfigurationProvider.EmptyResult;
			}
			if (property.IsNamed("BlobContentMD5"))
			{
				index = property.GetIndex();
				if (property.IsQuery())
					return ((StorageObjectInfo)blobs.ItemAt(index)).GetBlobContentMd5();
				return ConfigurationProvider.EmptyResult;
			}
			return base.GetProperty(property); //check base class for property implementation
		}
	}
}
