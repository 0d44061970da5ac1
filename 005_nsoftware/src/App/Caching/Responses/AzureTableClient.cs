using System;
namespace App.Caching.Responses {
/// <summary>
/// Table-storage client over the shared-key request base; each call rebuilds path, headers and body
/// from fields, so state from the previous call shapes the next.
/// </summary>
internal sealed class AzureTableClient : SharedKeyRequest {
	private int entityIndex;
	
	private TextBuilder tableName = new TextBuilder();
	private TextBuilder nextPartitionKey = new TextBuilder();
	private TextBuilder nextRowKey = new TextBuilder();
	private TextBuilder nextTableName = new TextBuilder();
	private TextBuilder etag = new TextBuilder();

	private TextBuilder entityId = new TextBuilder();
	private TextBuilder entityEtag = new TextBuilder();
	private TextBuilder partitionKey = new TextBuilder();
	private TextBuilder rowKey = new TextBuilder();
	private TextBuilder entityTimestamp = new TextBuilder();
	private TextBuilder queryString = new TextBuilder();
	
	private ItemList tables = new ItemList();
	private ItemList entities = new ItemList();
	private ItemList properties = new ItemList();
	private ItemList entityProperties = new ItemList();
	
	internal ITableEvents events = null;
	/// <summary>
	/// If the owner implements ITableEvents it receives every event; otherwise events are dropped
	/// silently.
	/// </summary>
	public AzureTableClient(object owner, object context) : base(owner, context) { 
		if (owner is ITableEvents) {
			events = (ITableEvents)owner;
		}
		
		this.pf = true;
		this.StorageHost.eX("table.core.windows.net");
		SetAuthScheme(1);
		
		// Reset can throw StorageException during construction; it is swallowed so the object is
		// still created.
		try {
			Reset();
		}
		catch(StorageException) {}
	}
	
	public string GetAccountName() {
		return tableName.LT();
	}
	
	public string GetAccessKey() {
		return nextPartitionKey.LT();
	}
	
	public string IsAnonymous() {
		return nextRowKey.LT();
	}
	
	public string GetApiVersion() {
		return nextTableName.LT();
	}
	
	public string GetAuthScheme() {
		return etag.LT();
	}
	
	public int GetRawHeaders() {
		return entities.N();
	}
	
	public int AddMetadataHeaders() {
		return entityIndex;
	}
	
	public string ResetState() {
		return entityId.LT();
	}
	
	public string SetDateHeader() {
		return entityEtag.LT();
	}
	
	public string SetVersionHeader() {
		return partitionKey.LT();
	}
	
	public string SetDataServiceHeaders() {
		return rowKey.LT();
	}
	
	public string GetResultCount() {
		return entityTimestamp.LT();
	}
	
	public void SetAccessKey(string value) {
		nextPartitionKey.eX(value);
	}
	
	public void SetNextRowKey(string value) {
		nextRowKey.eX(value);
	}
	
	public void SetAccountName(string value) {
		nextTableName.eX(value);
	}
	
	public void SetApiVersion(string value) {
		tableName.eX(value);
	}
	
	public void SetEtag(string value) {
		etag.eX(value);
	}
	
	/// <summary>
	/// Clears the working property list first, so on a failing index the list stays empty.
	/// </summary>
	public void SelectEntity(int index) {
		properties.Clear();
		
		// Index 0 on an empty result is accepted as a no-op, letting fetches call SelectEntity(0)
		// even when nothing came back.
		if(entities.N() == 0 && index == 0)
            return;

        if(index < 0 || index >= entities.N())
            throw new StorageException(601, "The index is out of range.");

		entityIndex = index;
        AccessRecord record = (AccessRecord)entities.H(index);
		entityId.eX(record.GetValue());
		entityEtag.eX(record.GetExtra());
		entityTimestamp.eX(record.GetName());
		partitionKey.eX(record.GetKind());
		rowKey.eX(record.GetScope());

		// Property sets are keyed as partition + "_" + row, matching the key ParseFeed stores;
		// e.g. "p1" and "r7" give "p1_r7".
		TextBuilder key = new TextBuilder();
		key.eX(partitionKey.LT());
		key.eR("_");
		key.eR(rowKey.LT());

		int found = this.FindPropertySet(key.LT());
		
		if(found >= 0) {
			// Each property is copied so edits to the working list leave the parsed set untouched
			// until the next fetch.
			ItemContainer container = (ItemContainer)entityProperties.H(found);
			for(int i = 0; i < container.GetItems().N(); i++) {
				BinaryProperty source = (BinaryProperty)(container.GetItems().H(i));
				BinaryProperty copy = new BinaryProperty(source);
				properties.Add(copy);
			}
		}
	}
	
	/// <summary>
	/// The etag field is not cleared here and survives Reset.
	/// </summary>
	public override void Reset() {
		tableName.eX("");
		nextPartitionKey.eX("");
		nextRowKey.eX("");
		nextTableName.eX("");
		
		queryString.eX("");
		
		tables.Clear();
		entities.Clear();
		properties.Clear();
		entityProperties.Clear();

        base.Reset();
	}
	
	/// <summary>
	/// Creates the table: POST to /Tables with an Atom entry carrying TableName; only 201 counts as
	/// success.
	/// </summary>
	public int ValidateResponseStatus() {
		int result = 0;
		
		ValidStatusCodes.eX("201");
		
		base.ResetState();
		eI(4);
		
		XK("POST");
		
		base.ValidateCredentials();
		
		ValidateTableName();
		
		ResourcePath.eX("/");
		ResourcePath.eR("Tables");
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		TextBuilder body = new TextBuilder();
		body.eR("<?xml version=\"1.0\"?>");
		body.eR("<entry xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns=\"http://www.w3.org/2005/Atom\">");
		body.eR("<title /> ");
		body.eR("<updated>");
		
		TextBuilder timestamp = new TextBuilder();
		SetIsoTimestamp(timestamp);
		
		body.eR(timestamp.LT());
		
		body.eR("</updated>");
		body.eR("<author><name /></author>");
		body.eR("<id/>");
		body.eR("<content type=\"application/xml\">");
		body.eR("<properties xmlns=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\">");
		body.eR("<d:TableName xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">");
		body.eR(tableName.LT());
		body.eR("</d:TableName>");
		body.eR("</properties>");
		body.eR("</content>");
		body.eR("</entry>");
		
		// The body is set before the headers so Content-Length can be taken from the same length.
		XR(body.Lf());
		
		TextBuilder length = new TextBuilder();
		length.ee(body.Lc());
		base.SetHeader("Content-Length", length.LT());		
		base.SetHeader("Content-Type", "application/atom+xml");
		base.AddTimeoutQuery();
		BuildResourcePath(CanonicalResource);
		
		try {
			LH(CanonicalResource.LT());	
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.ew("")) {
                throw ex;
            }

            throw new StorageException(601, error.LT());
        }	
		
		base.ValidateResponseStatus();

		HttpRequest reader = new HttpRequest(null, this);
		reader.eK(true);
		
		TextBuilder response = new TextBuilder();
		response.eO(((BaseTransport)this).XL());
		reader.eG(response.LT());
		
		return result;
	}
	
	
	/// <summary>
	/// Deletes one entity; the key values go into the path as given, without escaping.
	/// </summary>
	public int DeleteEntity(string partition, string row) {
		int result = 0;
		
		ValidStatusCodes.eX("204");
		
		base.ResetState();
		eI(4);
		
		XK("DELETE");
		
		base.ValidateCredentials();
		
		ValidateTableName();
		
		ResourcePath.eX("/");
		ResourcePath.eR(tableName.LT());
		ResourcePath.eR("(PartitionKey='");
		ResourcePath.eR(partition);
		ResourcePath.eR("',");
		ResourcePath.eR("RowKey='");
		ResourcePath.eR(row);
		ResourcePath.eR("')");
				
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		base.SetHeader("Content-Type", "application/atom+xml");
		// With no etag set, "*" matches any version, so the delete is unconditional.
		if(etag.Lc() > 0) {
			base.SetHeader("If-Match", etag.LT());
		}
		else {
			base.SetHeader("If-Match", "*");
		}
		
		base.AddTimeoutQuery();
		BuildResourcePath(CanonicalResource);
		
		try {
			es(CanonicalResource.LT());	
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.ew("")) {
                throw ex;
            }

            throw new StorageException(601, error.LT());
        }	
		
		base.ValidateResponseStatus();
		
		return result;
	}
	
	/// <summary>
	/// Deletes the table named by the current table name; success is 204.
	/// </summary>
	public int ValidateCredentials() {
		int result = 0;
		
		ValidStatusCodes.eX("204");
		
		base.ResetState();
		eI(4);
		
		XK("DELETE");
		
		base.ValidateCredentials();
		
		ValidateTableName();
		
		ResourcePath.eX("/Tables('");
			
		ResourcePath.eR(tableName.LT());
		ResourcePath.eR("')");
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		base.SetHeader("Content-Type", "application/atom+xml");
		
		base.AddTimeoutQuery();
		BuildResourcePath(CanonicalResource);
		
		try {
			es(CanonicalResource.LT());	
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.Lc() == 0) {
                throw ex;
            }

            throw new StorageException(601, error.LT());
        }	
		
		base.ValidateResponseStatus();

		return result;
	}
	
	public int GetEntity(string partition, string row) {
		int result = 0;
		
		FetchEntities(partition, row);
		
		return result;
	}
	
	/// <summary>
	/// Lists entities of the table, then clears the paging tokens and refills them from
	/// continuation headers; empty tokens afterwards mean no further page.
	/// </summary>
	public int AddTimeoutQuery() {
		int result = 0;
		
		FetchEntities("", "");
		
		nextPartitionKey.LI();
		nextRowKey.LI();
		
		ReadContinuationHeaders();
		
		return result;
	}
	
	/// <summary>
	/// Shared GET for one entity or a whole table: an empty partition and row list the table,
	/// otherwise the single entity is addressed.
	/// </summary>
	private int FetchEntities(string partition, string row) {
		int result = 0;
		
		TextBuilder partitionText = new TextBuilder();
		TextBuilder rowText = new TextBuilder();
		
		ValidStatusCodes.eX("200");
		
		partitionText.eX(partition);
		rowText.eX(row);
		
		// Previous results are cleared before the request, so a failed call leaves no stale
		// entities.
		entities.Clear();
		entityProperties.Clear();
		properties.Clear();
		
		base.ResetState();
		eI(4);
					
		XK("GET");
		
		base.ValidateCredentials();
		
		ValidateTableName();
		
		ResourcePath.eX("/");
		ResourcePath.eR(tableName.LT());
	
		partitionText.eX(partition);
		rowText.eX(row);
			
		if(partitionText.Lc() > 0 || rowText.Lc() > 0)
		{
			ResourcePath.eR("(PartitionKey='");
			ResourcePath.eR(partition);
			ResourcePath.eR("',");
			ResourcePath.eR("RowKey='");
			ResourcePath.eR(row);
			ResourcePath.eR("')");
		}
		
		// Paging tokens from the previous response are sent back so the service resumes where it
		// stopped.
		if(nextPartitionKey.Lc() > 0) {
			base.AddQueryParameter("NextPartitionKey", nextPartitionKey.LT());
		}
		
		if(nextRowKey.Lc() > 0) {
			base.AddQueryParameter("NextRowKey", nextRowKey.LT());
		}
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		base.AddTimeoutQuery();
		BuildResourcePath(CanonicalResource);
		
		// The extra query string is appended after the canonical resource is built and is consumed
		// by one successful request.
		if(queryString.Lc() > 0) {
			CanonicalResource.eD('?');
			CanonicalResource.eR(queryString.LT());
		}
		
		try {
			ConfigureRequest(CanonicalResource.LT());	
			
			if(queryString.Lc() > 0) queryString.eX("");
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.ew("")) {
                throw ex;
            }

            throw new StorageException(601, error.LT());
        }	
		
		base.ValidateResponseStatus();
		
		HttpRequest reader = new HttpRequest(null, this);
		reader.eK(true);
		
		TextBuilder response = new TextBuilder();
		response.eO(((BaseTransport)this).XL());
		reader.eG(response.LT());
		
		// A keyed request returns a bare entry rather than a feed, so the parser is told to read a
		// single "/entry".
		ParseFeed(reader, partitionText.Lc() > 0 || rowText.Lc() > 0, 1);
		
		// Makes the first entity current, so its keys and properties are ready for update or
		// replace.
		SelectEntity(0);
		
		return result;
	}
	
	/// <summary>
	/// Lists tables one page at a time; nextTableName carries the paging token between calls.
	/// </summary>
	public int ListTables() {
		int result = 0;
		
		ValidStatusCodes.eX("200");
		tables.Clear();
		
		base.ResetState();
		eI(4);
		
		XK("GET");
		
		base.ValidateCredentials();
		
		ResourcePath.eX("/");
		ResourcePath.eR("Tables");
		
		if(nextTableName.Lc() > 0) {
			base.AddQueryParameter("NextTableName", nextTableName.LT());
		}
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		base.AddTimeoutQuery();
		BuildResourcePath(CanonicalResource);
		
		if(queryString.Lc() > 0) {
			CanonicalResource.eD('?');
			CanonicalResource.eR(queryString.LT());
		}
		
		try {
			ConfigureRequest(CanonicalResource.LT());
			
			if(queryString.Lc() > 0) queryString.eX("");
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.ew("")) {
                throw ex;
            }

            throw new StorageException(601, error.LT());
        }
		
		base.ValidateResponseStatus();
		
		HttpRequest reader = new HttpRequest(null, this);
		reader.eK(true);
		
		TextBuilder response = new TextBuilder();
		response.eO(((BaseTransport)this).XL());
		reader.eG(response.LT());
		
		ParseFeed(reader, false, 0);
		
		// The old token is cleared before reading headers; empty afterwards means the last page
		// was read.
		nextTableName.LI();
		ReadContinuationHeaders();
		
		return result;
	}
	
	/// <summary>
	/// Merge writes the properties onto the current entity; it needs a prior fetch to supply its
	/// keys.
	/// </summary>
	public int UpdateEntity() {
		if(entities.N() == 0)
		throw new StorageException(601, "There is no entity to operate. Please call GetEntity or ListEntities firstly.");
		
		return WriteEntity(partitionKey.LT(), rowKey.LT(), 2);
	}
	
	public int ReplaceEntity() {
		if(entities.N() == 0)
		throw new StorageException(601, "There is no entity to operate. Please call GetEntity or ListEntities firstly.");
		
		return WriteEntity(partitionKey.LT(), rowKey.LT(), 1);
	}
	
	/// <summary>
	/// Inserts a new entity from the working property list with the given keys; success is 201.
	/// </summary>
	public int SetHeader(string partition, string row) {
		return WriteEntity(partition, row, 0);
	}
	
	/// <summary>
	/// The type is a code 0..7 matching the Edm names written in WriteEntity; e.g. 5 is Edm.Int32.
	/// </summary>
	public int AddProperty(string name, int type, string value) {
		BinaryProperty property = new BinaryProperty();
		property.SetName(name);
		property.SetRevision(type);
		
		TextBuilder text = new TextBuilder();
		text.eX(value);
		property.AppendString(text.LT(), text.Lc());
		
		properties.Add(property);
		
		return 0;
	}
	
	/// <summary>
	/// mode 0 inserts (POST), 1 replaces (PUT), 2 merges (MERGE); any other value sets no method or
	/// status.
	/// </summary>
	private int WriteEntity(string partition, string row, int mode) {
		int result = 0;
		
		base.ResetState();
		eI(4);
		
		if(mode == 0) {
			ValidStatusCodes.eX("201");
			XK("POST");
		}
		else if(mode == 1) {
			ValidStatusCodes.eX("204");
			XK("PUT");
		}
		else if(mode == 2) {
			ValidStatusCodes.eX("204");
			XK("MERGE");
		}
		
		TextBuilder partitionText = new TextBuilder();
		TextBuilder rowText = new TextBuilder();
		
		base.ValidateCredentials();
		
		ValidateTableName();
		
		partitionText.eX(partition);
		rowText.eX(row);
		
		// Only both keys empty is rejected; one empty key is still sent.
		if(partitionText.Lc() == 0 && rowText.Lc() == 0)
		{
			throw new StorageException(601, "The PartitionKey and RowKey you provided are invalid.");
		}
		
		ResourcePath.eX("/");
		ResourcePath.eR(tableName.LT());
		
		if(mode == 1 || mode == 2) {
			ResourcePath.eR("(PartitionKey='");
			ResourcePath.eR(partition);
			ResourcePath.eR("',");
			ResourcePath.eR("RowKey='");
			ResourcePath.eR(row);
			ResourcePath.eR("')");
		}

		TextBuilder body = new TextBuilder();
		body.eR("<?xml version=\"1.0\"?>");
		body.eR("<entry xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns=\"http://www.w3.org/2005/Atom\">");
		body.eR("<title />");
		body.eR("<updated>");		
		
		TextBuilder timestamp = new TextBuilder();
		SetIsoTimestamp(timestamp);
		
		body.eR(timestamp.LT());
		body.eR("</updated>");
		body.eR("<author><name/></author>");
		
		// Updates carry the entity address as the Atom id; inserts leave it empty.
		if(mode == 0) {
			body.eR("<id />");
		}
		else {
			body.eR("<id>");
			body.eR(CanonicalResource.LT());
			body.eR("</id>");
		}
		
		body.eR("<content type=\"application/xml\">");
		body.eR("<properties xmlns=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\">");
		body.eR("<d:RowKey xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">");
		body.eR(System.Security.SecurityElement.Escape(row));
		body.eR("</d:RowKey>");
		body.eR("<d:PartitionKey xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">");
		body.eR(System.Security.SecurityElement.Escape(partition));
		body.eR("</d:PartitionKey>");
		
		// typeName is reused across properties, so an unknown type code keeps the previous
		// property's type.
		TextBuilder typeName = new TextBuilder();
		
		for(int index = 0; index < properties.N(); index++) {
			BinaryProperty property = (BinaryProperty)properties.H(index);
			body.eR("<d:");
			body.eR(property.GetName());
			
			switch(property.GetRevision()) {
				case 0:
					typeName.eX("Edm.Binary");
					break;
				case 1:
					typeName.eX("Edm.Boolean");
					break;
				case 2:
					typeName.eX("Edm.DateTime");
					break;
				case 3:
					typeName.eX("Edm.Double");
					break;
				case 4:
					typeName.eX("Edm.Guid");
					break;
				case 5:
					typeName.eX("Edm.Int32");
					break;
				case 6:
					typeName.eX("Edm.Int64");
					break;
				case 7:
					typeName.eX("Edm.String");
					break;
			}
			
			if(typeName.Lc() > 0) {
				body.eR(" m:type=\"");
				body.eR(typeName.LT());
				body.eR("\" xmlns:m=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\"");
			}
			
			body.eR(" xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">");
			TextBuilder valueText = new TextBuilder();
			valueText.ey(property.GetData());
			body.eR(System.Security.SecurityElement.Escape(valueText.LT()));
			
			body.eR("</d:");
			body.eR(property.GetName());
			
			body.eR(">");
		}
		
		body.eR("</properties>");
		body.eR("</content>");
		body.eR("</entry>");
		
		XR(body.Lf());
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		TextBuilder length = new TextBuilder();
		length.ee(body.Lc());
		base.SetHeader("Content-Length", length.LT());
		base.SetHeader("Content-Type", "application/atom+xml");
		
		// Inserts send no If-Match; updates without an etag use "*" and overwrite whatever version
		// exists.
		if(mode != 0 && etag.Lc() > 0) {
			base.SetHeader("If-Match", etag.LT());
		}
		else if(mode != 0) {
			base.SetHeader("If-Match", "*");
		}
		
		base.AddTimeoutQuery();
		BuildResourcePath(CanonicalResource);
		
		try {
			LH(CanonicalResource.LT());	
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.ew("")) {
                throw ex;
            }

            throw new StorageException(601, error.LT());
        }	
		
		base.ValidateResponseStatus();
		
		return result;
	}

	public ItemList GetProperties() {
		return properties;
	}
	
	public ItemList GetTables() {
		return tables;
	}

	/// <summary>
	/// Only "QueryString" is handled here; a set stores it for the next listing request.
	/// </summary>
	protected internal override string GetProperty(ParameterArgs args) {
		if(args.K("QueryString")) {
			if(args.G()) {
				return queryString.LT();
			}
			else {
				queryString.eX(args.U());
				return ConfigurationProvider.kj;
			}
		}
		else return base.GetProperty(args);
	}
	
	/// <summary>
	/// A missing node leaves the target empty instead of failing.
	/// </summary>
	private int ReadNodeValue(TextBuilder target, HttpRequest reader, string basePath, string path) {
		TextBuilder fullPath = new TextBuilder();
		int result = 0;
		
		target.LI();
		
		fullPath.eX(basePath);
		fullPath.eR(path);
		
		try {
			reader.eT(fullPath.LT());
			target.eX(reader.eB());
	    }
	    catch (StorageException) {}	
		
		return result;
	}
	
	/// <summary>
	/// Reads entries at 1-based XPath indexes until one is missing; kind 0 fills tables, kind 1
	/// fills entities and their property sets.
	/// </summary>
	private int ParseFeed(HttpRequest reader, bool single, int kind) {
		int result = 0;
		bool found = true;
		TextBuilder path = new TextBuilder();
		int index = 1;
		
		do
		{
			if(single) path.eX("/entry");
			else {
				path.eX("/feed/entry[");
				path.ee(index);
				path.eR("]");
			}
			
			try
			{
				reader.eT(path.LT());	
			}
			catch (StorageException)
			{
				found = false;
				result = 0;
			}
			
			if(found)
			{
				
				string entryPartitionKey = "";
				string entryRowKey = "";
				
				TextBuilder updated = new TextBuilder();
				TextBuilder id = new TextBuilder();
				TextBuilder entryEtag = new TextBuilder();
				
				ReadNodeValue(id, reader, path.LT(), "/id");
				
				ReadNodeValue(updated, reader, path.LT(), "/updated");
			
				ReadAttribute(entryEtag, reader, path.LT(), "", "etag");

				// An entry found without its properties node means a cut-off response and aborts
				// the parse.
				path.eR("/content/m:properties");
				
				try {
					reader.eT(path.LT());
			    }
			    catch(StorageException) {
			        throw new StorageException(601, "Interrupted response xml.");
			    }
				
				ItemContainer container = new ItemContainer();
				TextBuilder propertyName = new TextBuilder();
				TextBuilder propertyType = new TextBuilder();
				
				int count = reader.eN();
				string entryTableName = "";
				
				for(int i = 0; i < count; i++) {
					PageEntry node = (PageEntry)reader.eL().H(i);
					
				    // Key and table-name nodes are taken out so they are not written back as
				    // ordinary properties.
				    if (node.Lf().Equals("d:PartitionKey")) {
				        entryPartitionKey = node.ee();
						continue;
				    }

				    if (node.Lf().Equals("d:RowKey")) {
                        entryRowKey = node.ee();
						continue;
				    }

				    if (node.Lf().Equals("d:TableName")) {
                        entryTableName = node.ee();
						continue;
				    }
					
					BinaryProperty property = new BinaryProperty();

					propertyName.eX(node.Lf());
					// Drops the two-character "d:" prefix; the service-set timestamp is skipped so
					// it is never sent back.
					propertyName.ev(2);
					
					if(propertyName.ej("timestamp")) {
						continue;
					}
					
					property.SetName(propertyName.LT());
					
					ReadAttribute(propertyType, reader, path.LT(), node.Lf(), "type");
					
					TextBuilder text = new TextBuilder();
					text.eX(propertyType.LT());
					
					if(text.ew("Edm.Binary")) {
						property.SetRevision(0);	
					}
					else if(text.ew("Edm.Boolean")) {
						property.SetRevision(1);	
					}
					else if(text.ew("Edm.DateTime")) {
						property.SetRevision(2);	
					}
					else if(text.ew("Edm.Double")) {
						property.SetRevision(3);	
					}
					else if(text.ew("Edm.Guid")) {
						property.SetRevision(4);	
					}
					else if(text.ew("Edm.Int32")) {
						property.SetRevision(5);	
					}
					else if(text.ew("Edm.Int64")) {
						property.SetRevision(6);	
					}
					else {
						property.SetRevision(7);	
					}

					text.eX(node.ee());

					property.AppendString(text.LT(), text.Lc());
					
					container.GetItems().Add(property);
				}

				if(kind == 0) {
					ConnectionTarget table = new ConnectionTarget();
					
					TextBuilder formatted = new TextBuilder();
					
					table.SetAddress(entryTableName);
					table.SetPort(id.LT());
					
					BuildUriWithOptions(formatted, updated.LT(), false);
					
					table.SetLabel(formatted.LT());
					
					tables.Add(table);
					
					RaiseTableList(table.GetAddress(), table.GetPort(), table.GetLabel());
				}
				else if(kind == 1) {
					AccessRecord record = new AccessRecord();
					
					TextBuilder formatted = new TextBuilder();
					
					record.SetValue(id.LT());
					
					BuildUriWithOptions(formatted, updated.LT(), false);
					
					record.SetName(formatted.LT());
					record.SetExtra(entryEtag.LT());
					record.SetKind(entryPartitionKey);
					record.SetScope(entryRowKey);
					
					entities.Add(record);
					
					RaiseEntityList(record.GetKind(), record.GetScope(), record.GetValue(), record.GetName());
					
					TextBuilder key = new TextBuilder();
					key.eX(entryPartitionKey);
					key.eR("_");
					key.eR(entryRowKey);
					
					container.SetName(key.LT());
					
					entityProperties.Add(container);
				}
				
				index++;
			}
		} while(found && !single);
		
		return result;
	}
	
	/// <summary>
	/// An empty node name reads the attribute from the entry node itself; returns 601 when the node
	/// cannot be found.
	/// </summary>
	private int ReadAttribute(TextBuilder target, HttpRequest reader, string basePath, string nodeName, string attribute) {
		target.LI();
		
		int result = 0;
		
		TextBuilder path = new TextBuilder();
		path.eX(nodeName);
		
		if(path.Lc() > 0) {
			path.eX(basePath);
			path.eR("/");
			path.eR(nodeName);
		}
		else {
			path.eX(basePath);
		}
		
		try {
			reader.eT(path.LT());
	    }
	    catch (StorageException) {
			return 601;
		}
		
		for(int i = 0; i < reader.acn.N(); i++) {
			if(reader.eD(i).Equals(attribute)) {
				target.eX(reader.ev(i));
				break;
			}
		}
		
		// Moves the reader back to the base node so later relative reads start from the entry.
		reader.eT(basePath);
		
		return result;
	}
	
	/// <summary>
	/// Names must be 3 to 63 alphanumeric characters and not start with a digit; e.g. "Orders2024"
	/// passes and "1Orders" fails.
	/// </summary>
	private void ValidateTableName() {
		if(tableName.Lc() == 0) {
			throw new StorageException(604, "Table name is not set.");
		}
		
		if(tableName.Lc() < 3 || tableName.Lc() > 63) {
			throw new StorageException(604, "Table names must be from 3 through 63 characters long.");
		}
		
		if(tableName.eq(0) >= '0' && tableName.eq(0) <= '9') {
			throw new StorageException(604, "A table name may not begin with a numeric character.");
		}
		
		for(int i = 0; i < tableName.Lc(); i++) {
			if(!IsAlphanumeric(tableName.eq(i))) {
				throw new StorageException(604, "Table names may contain only alphanumeric characters.");
			}
		}
	}
	
	private bool IsAlphanumeric(char c) {
		return ((c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c >= '0' && c <= '9'));
	}
	
	/// <summary>
	/// Scans the raw response headers for continuation tokens; a header absent from the response
	/// leaves its token empty.
	/// </summary>
	private void ReadContinuationHeaders() {
		StringSplitter lines = new StringSplitter(((BaseTransport)this).Xe(), "\r\n");
		TextBuilder value = new TextBuilder();
		TextBuilder name = new TextBuilder();
		int colon = -1;
		
		while(lines.Lc()) {
			value.eX(lines.Lf());
			value.eR();
			
			name.eX(value.LT());
			name.eR();
			
			// A line without a colon gives -1, so the name becomes empty and the whole line is
			// kept as value.
			colon = name.eB(':');
			name.B(0, colon);
			value.eH(colon + 1);
			value.Lz();
		
			if(name.ew("x-ms-continuation-NextTableName")) {
				nextTableName.eX(value.LT());
				continue;
			}
	
			if(name.ew("x-ms-continuation-NextPartitionKey")) {
				nextPartitionKey.eX(value.LT());
				continue;
			}
	
			if(name.ew("x-ms-continuation-NextRowKey")) {
				nextRowKey.eX(value.LT());
				continue;
			}
		}
	}
			
	/// <summary>
	/// Returns the position of the property set for "partition_row", or -1 when none matches.
	/// </summary>
	private int FindPropertySet(string key) {
		int found = -1;
		
		for(int i = 0; i < entityProperties.N(); i++) {
			ItemContainer container = (ItemContainer)entityProperties.H(i);
			
			if(M(key, container.GetName()) == 0) {
				found = i;
				break;
			}
		}
		
		return found;
	}
	
	private void RaiseTableList(string name, string url, string updated) {
		if(events != null) events.FireTableList(name, url, updated);
	}
	
	private void RaiseEntityList(string partition, string row, string url, string updated) {
		if(events != null) events.FireEntityList(partition, row, url, updated);
	}
	
	public override void OnConnected(int statusCode, string description) {
		if(events != null) {
			events.FireConnected(statusCode, description);
		}
	}
	
	public override void OnDisconnected(int statusCode, string description) {
		if(events != null) {
			events.FireDisconnected(statusCode, description);
		}
	}
	
	public override void OnEndTransfer(int direction) {
		if(events != null) {
			events.FireEndTransfer(direction);
		}
	}
	
	public override void OnError(int errorCode, string description) {
		if(events != null) {
			events.FireError(errorCode, description);
		}
	}
	
	public override void OnHeader(string field, string value) {
		if(events != null) {
			events.FireHeader(field, value);
		}
	}
	
	public override void OnStartTransfer(int direction) {
		base.OnStartTransfer(direction);
		if(events != null) {
			events.FireStartTransfer(direction);
		}
	}

	public override void OnTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
		base.OnTransfer(direction, bytesTransferred, percentDone, text);
		if(events != null) {
			events.FireTransfer(direction, bytesTransferred, percentDone, text);
		}
	}

	public override void OnStatus(string connectionEvent, int statusCode, string description) {
		base.OnStatus(connectionEvent, statusCode, description);
		if(events != null) {
			events.FireStatus(connectionEvent, statusCode, description);
		}
	}
	
	public override void OnSslStatus(string message) {
		base.OnSslStatus(message);
		if(events != null) {
			events.FireSSLStatus(message);
		}
	}
	
	public override void OnSslServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
		base.OnSslServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
		if(events != null) {
			events.FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
		}
	}
}
}
