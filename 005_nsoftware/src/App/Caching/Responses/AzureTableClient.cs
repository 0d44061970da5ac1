/*
 * Builds and sends Azure Table service REST requests on top of SharedKeyRequest, then parses the
 * Atom XML replies into tables, entity records and per-entity property sets. The calls that create
 * or delete tables, fetch entities or write them all follow the same sequence: set the expected
 * status, reset the base state, set the verb, validate credentials and the table name, build
 * ResourcePath, headers and an optional Atom body, build TargetUrl, send, map errors, then check
 * the status. Fetches fill entities and entityProperties, and SelectEntity copies one of them into
 * the selected-entity fields and into properties. The properties list is also what Insert, Replace
 * and Merge send. Continuation tokens read from the reply headers are sent back as query
 * parameters on the next list call. A table name must be set before any table or entity call, and
 * Merge or Replace needs a prior GetEntity or ListEntities.
 */
using System;
namespace App.Caching.Responses {
internal sealed class AzureTableClient : SharedKeyRequest {
	/// <summary>
	/// Position of the entity last loaded by SelectEntity; it is left unchanged when the list is
	/// empty and index 0 is requested.
	/// </summary>
	private int entityIndex;
	
	private TextBuilder tableName = new TextBuilder();
	/// <summary>
	/// Continuation tokens. When non-empty, the next list call sends them as query parameters, and
	/// ReadContinuationHeaders refills them from the reply headers.
	/// </summary>
	private TextBuilder nextPartitionKey = new TextBuilder();
	private TextBuilder nextRowKey = new TextBuilder();
	private TextBuilder nextTableName = new TextBuilder();
	/// <summary>
	/// Caller-supplied ETag. When set, DeleteEntity, ReplaceEntity and MergeEntity send it in
	/// If-Match; when empty they send "*".
	/// </summary>
	private TextBuilder etag = new TextBuilder();

	/// <summary>
	/// Fields of the currently selected entity, copied from its EntityRecord by SelectEntity.
	/// </summary>
	private TextBuilder entityUrl = new TextBuilder();
	private TextBuilder entityEtag = new TextBuilder();
	private TextBuilder partitionKey = new TextBuilder();
	private TextBuilder rowKey = new TextBuilder();
	private TextBuilder entityTimestamp = new TextBuilder();
	/// <summary>
	/// Extra query text set through the QueryString configuration name. List calls append it after
	/// the built URL and clear it once the GET succeeds.
	/// </summary>
	private TextBuilder queryString = new TextBuilder();
	
	/// <summary>
	/// TableEntry items filled by ListTables through ParseFeed with kind 0.
	/// </summary>
	private ItemList tables = new ItemList();
	/// <summary>
	/// EntityRecord items from the last fetch, in reply order; index N here pairs with the set in
	/// entityProperties keyed by its partition and row.
	/// </summary>
	private ItemList entities = new ItemList();
	/// <summary>
	/// Properties of the selected entity, which are also the outgoing properties for writes;
	/// AddProperty appends here, and every fetch or SelectEntity clears it.
	/// </summary>
	private ItemList properties = new ItemList();
	/// <summary>
	/// One EntityPropertySet per fetched entity, keyed "partition_row", from which SelectEntity
	/// copies into properties.
	/// </summary>
	private ItemList entityProperties = new ItemList();
	
	/// <summary>
	/// Non-null only when the owner implements ITableEvents; each Raise helper and On override
	/// checks it before forwarding.
	/// </summary>
	internal ITableEvents events = null;
	public AzureTableClient(object owner, object context) : base(owner, context) { 
		if (owner is ITableEvents) {
			events = (ITableEvents)owner;
		}
		
		this.pf = true;
		this.StorageHost.Set("table.core.windows.net");
		SetAuthScheme(1);
		
		// A StorageException thrown by Reset is swallowed here, so construction still succeeds.
		try {
			Reset();
		}
		catch(StorageException) {}
	}
	
	public string GetTableName() {
		return tableName.Text();
	}
	
	public string GetNextPartitionKey() {
		return nextPartitionKey.Text();
	}
	
	public string GetNextRowKey() {
		return nextRowKey.Text();
	}
	
	public string GetNextTableName() {
		return nextTableName.Text();
	}
	
	public string GetEtag() {
		return etag.Text();
	}
	
	public int GetEntityCount() {
		return entities.Size();
	}
	
	public int GetEntityIndex() {
		return entityIndex;
	}
	
	public string GetEntityUrl() {
		return entityUrl.Text();
	}
	
	public string GetEntityEtag() {
		return entityEtag.Text();
	}
	
	public string GetEntityPartitionKey() {
		return partitionKey.Text();
	}
	
	public string GetEntityRowKey() {
		return rowKey.Text();
	}
	
	public string GetEntityLastModified() {
		return entityTimestamp.Text();
	}
	
	public void SetNextPartitionKey(string value) {
		nextPartitionKey.Set(value);
	}
	
	public void SetNextRowKey(string value) {
		nextRowKey.Set(value);
	}
	
	public void SetNextTableName(string value) {
		nextTableName.Set(value);
	}
	
	public void SetTableName(string value) {
		tableName.Set(value);
	}
	
	public void SetEtag(string value) {
		etag.Set(value);
	}
	
	/// <summary>
	/// Clears properties first, then loads the record at index into the selected-entity fields and
	/// copies its cached properties. With an empty list and index 0 it returns early, leaving
	/// properties empty and the other fields as they were. Any other index outside 0..count-1
	/// throws 601.
	/// </summary>
	public void SelectEntity(int index) {
		properties.Clear();
		
		if(entities.Size() == 0 && index == 0)
            return;

        if(index < 0 || index >= entities.Size())
            throw new StorageException(601, "The index is out of range.");

		entityIndex = index;
        EntityRecord record = (EntityRecord)entities.ItemAt(index);
		entityUrl.Set(record.GetUrl());
		entityEtag.Set(record.GetEtag());
		entityTimestamp.Set(record.GetLastModified());
		partitionKey.Set(record.GetPartitionKey());
		rowKey.Set(record.GetRowKey());

		// Builds the same "partition_row" key ParseFeed stores on each set; for example, partition
		// "p1" and row "r7" give "p1_r7".
		TextBuilder key = new TextBuilder();
		key.Set(partitionKey.Text());
		key.Append("_");
		key.Append(rowKey.Text());

		// The first set whose key matches ignoring case is used; -1 leaves properties empty.
		int found = this.FindPropertySet(key.Text());
		
		if(found >= 0) {
			EntityPropertySet container = (EntityPropertySet)entityProperties.ItemAt(found);
			for(int i = 0; i < container.GetItems().Size(); i++) {
				EntityProperty source = (EntityProperty)(container.GetItems().ItemAt(i));
				EntityProperty copy = new EntityProperty(source);
				properties.Add(copy);
			}
		}
	}
	
	/// <summary>
	/// Clears the table name, continuation tokens, query string and all four lists, then the base
	/// state. The etag, entityIndex and the selected-entity fields are not touched by this
	/// override.
	/// </summary>
	public override void Reset() {
		tableName.Set("");
		nextPartitionKey.Set("");
		nextRowKey.Set("");
		nextTableName.Set("");
		
		queryString.Set("");
		
		tables.Clear();
		entities.Clear();
		properties.Clear();
		entityProperties.Clear();

        base.Reset();
	}
	
	/// <summary>
	/// POSTs an Atom entry naming tableName to /Tables and expects 201. The reply is parsed, but
	/// nothing from it is stored. The return value is always 0; failures surface only as
	/// exceptions.
	/// </summary>
	public int CreateTable() {
		int result = 0;
		
		// ValidateResponseStatus later checks the reply status against this value.
		ValidStatusCodes.Set("201");
		
		base.ResetState();
		PerformAction(4);
		
		SetVerb("POST");
		
		base.ValidateCredentials();
		
		// Runs before the body is built, and it also limits the name to ASCII letters and digits.
		// That is why the name can be placed into the XML below unescaped.
		ValidateTableName();
		
		ResourcePath.Set("/");
		ResourcePath.Append("Tables");
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		// Atom entry whose only property is TableName; the updated element carries the current ISO
		// timestamp from SetIsoTimestamp.
		TextBuilder body = new TextBuilder();
		body.Append("<?xml version=\"1.0\"?>");
		body.Append("<entry xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns=\"http://www.w3.org/2005/Atom\">");
		body.Append("<title /> ");
		body.Append("<updated>");
		
		TextBuilder timestamp = new TextBuilder();
		SetIsoTimestamp(timestamp);
		
		body.Append(timestamp.Text());
		
		body.Append("</updated>");
		body.Append("<author><name /></author>");
		body.Append("<id/>");
		body.Append("<content type=\"application/xml\">");
		body.Append("<properties xmlns=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\">");
		body.Append("<d:TableName xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">");
		body.Append(tableName.Text());
		body.Append("</d:TableName>");
		body.Append("</properties>");
		body.Append("</content>");
		body.Append("</entry>");
		
		SetRequestBody(body.ToBytes());
		
		TextBuilder length = new TextBuilder();
		length.Append(body.Length());
		base.SetHeader("Content-Length", length.Text());		
		base.SetHeader("Content-Type", "application/atom+xml");
		base.AddTimeoutQuery();
		BuildRequestUrl(TargetUrl);
		
		// If the send fails, the server's error body is parsed. An empty message rethrows the
		// original exception; otherwise a new StorageException with code 601 carries the server
		// text.
		try {
			SendPost(TargetUrl.Text());	
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.EqualsIgnoreCase("")) {
                throw ex;
            }

            throw new StorageException(601, error.Text());
        }	
		
		// Reached only when the send did not throw.
		base.ValidateResponseStatus();

		XmlDocumentReader reader = new XmlDocumentReader(null, this);
		reader.eK(true);
		
		TextBuilder response = new TextBuilder();
		response.SetUtf8(((BaseTransport)this).GetResponseBody());
		reader.Parse(response.Text());
		
		return result;
	}
	
	
	/// <summary>
	/// DELETEs /table(PartitionKey='p',RowKey='r') and expects 204. For example, table "orders"
	/// with partition "a" and row "1" gives the path /orders(PartitionKey='a',RowKey='1'). Always
	/// returns 0.
	/// </summary>
	public int DeleteEntity(string partition, string row) {
		int result = 0;
		
		ValidStatusCodes.Set("204");
		
		base.ResetState();
		PerformAction(4);
		
		SetVerb("DELETE");
		
		base.ValidateCredentials();
		
		ValidateTableName();
		
		ResourcePath.Set("/");
		ResourcePath.Append(tableName.Text());
		ResourcePath.Append("(PartitionKey='");
		ResourcePath.Append(partition);
		ResourcePath.Append("',");
		ResourcePath.Append("RowKey='");
		ResourcePath.Append(row);
		ResourcePath.Append("')");
				
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		base.SetHeader("Content-Type", "application/atom+xml");
		// A stored etag makes the delete apply only to that version; "*" matches any version.
		if(etag.Length() > 0) {
			base.SetHeader("If-Match", etag.Text());
		}
		else {
			base.SetHeader("If-Match", "*");
		}
		
		base.AddTimeoutQuery();
		BuildRequestUrl(TargetUrl);
		
		try {
			SendDelete(TargetUrl.Text());	
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.EqualsIgnoreCase("")) {
                throw ex;
            }

            throw new StorageException(601, error.Text());
        }	
		
		base.ValidateResponseStatus();
		
		return result;
	}
	
	/// <summary>
	/// DELETEs /Tables('name') and expects 204; for example, "orders" gives /Tables('orders').
	/// Always returns 0.
	/// </summary>
	public int DeleteTable() {
		int result = 0;
		
		ValidStatusCodes.Set("204");
		
		base.ResetState();
		PerformAction(4);
		
		SetVerb("DELETE");
		
		base.ValidateCredentials();
		
		ValidateTableName();
		
		ResourcePath.Set("/Tables('");
			
		ResourcePath.Append(tableName.Text());
		ResourcePath.Append("')");
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		base.SetHeader("Content-Type", "application/atom+xml");
		
		base.AddTimeoutQuery();
		BuildRequestUrl(TargetUrl);
		
		try {
			SendDelete(TargetUrl.Text());	
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            // Same fallback as the other calls: an empty parsed error rethrows the original
            // exception.
            if(error.Length() == 0) {
                throw ex;
            }

            throw new StorageException(601, error.Text());
        }	
		
		base.ValidateResponseStatus();

		return result;
	}
	
	/// <summary>
	/// Fetches one entity through FetchEntities, which also selects it. Any stored NextPartitionKey
	/// and NextRowKey are still sent as query parameters.
	/// </summary>
	public int GetEntity(string partition, string row) {
		int result = 0;
		
		FetchEntities(partition, row);
		
		return result;
	}
	
	/// <summary>
	/// Lists the table's entities, then clears both tokens and reloads them from the reply headers.
	/// After the last page they stay empty; before it, they hold the position for the next call.
	/// </summary>
	public int ListEntities() {
		int result = 0;
		
		FetchEntities("", "");
		
		nextPartitionKey.Clear();
		nextRowKey.Clear();
		
		ReadContinuationHeaders();
		
		return result;
	}
	
	/// <summary>
	/// Shared GET path for GetEntity and ListEntities. It clears entities, entityProperties and
	/// properties before sending, so a failed request leaves them empty. When either key is
	/// non-empty, the path addresses one entity and ParseFeed reads a single /entry; otherwise it
	/// walks /feed/entry items. The call ends by selecting entity 0.
	/// </summary>
	private int FetchEntities(string partition, string row) {
		int result = 0;
		
		TextBuilder partitionText = new TextBuilder();
		TextBuilder rowText = new TextBuilder();
		
		ValidStatusCodes.Set("200");
		
		partitionText.Set(partition);
		rowText.Set(row);
		
		entities.Clear();
		entityProperties.Clear();
		properties.Clear();
		
		base.ResetState();
		PerformAction(4);
					
		SetVerb("GET");
		
		base.ValidateCredentials();
		
		ValidateTableName();
		
		ResourcePath.Set("/");
		ResourcePath.Append(tableName.Text());
	
		partitionText.Set(partition);
		rowText.Set(row);
			
		// Either key being non-empty picks the single-entity form; for example, partition "a" with
		// row "" still yields (PartitionKey='a',RowKey='').
		if(partitionText.Length() > 0 || rowText.Length() > 0)
		{
			ResourcePath.Append("(PartitionKey='");
			ResourcePath.Append(partition);
			ResourcePath.Append("',");
			ResourcePath.Append("RowKey='");
			ResourcePath.Append(row);
			ResourcePath.Append("')");
		}
		
		if(nextPartitionKey.Length() > 0) {
			base.AddQueryParameter("NextPartitionKey", nextPartitionKey.Text());
		}
		
		if(nextRowKey.Length() > 0) {
			base.AddQueryParameter("NextRowKey", nextRowKey.Text());
		}
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		base.AddTimeoutQuery();
		BuildRequestUrl(TargetUrl);
		
		// The QueryString text is added after the URL from BuildRequestUrl, preceded by '?'.
		if(queryString.Length() > 0) {
			TargetUrl.Append('?');
			TargetUrl.Append(queryString.Text());
		}
		
		try {
			Get(TargetUrl.Text());	
			
			// Cleared only after a successful Get, so the text applies to one request. If Get
			// throws, the text stays for the next call.
			if(queryString.Length() > 0) queryString.Set("");
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.EqualsIgnoreCase("")) {
                throw ex;
            }

            throw new StorageException(601, error.Text());
        }	
		
		base.ValidateResponseStatus();
		
		XmlDocumentReader reader = new XmlDocumentReader(null, this);
		reader.eK(true);
		
		TextBuilder response = new TextBuilder();
		response.SetUtf8(((BaseTransport)this).GetResponseBody());
		reader.Parse(response.Text());
		
		// single repeats the key test above, and kind 1 makes ParseFeed store EntityRecords and
		// property sets.
		ParseFeed(reader, partitionText.Length() > 0 || rowText.Length() > 0, 1);
		
		// With an empty result this returns early instead of throwing.
		SelectEntity(0);
		
		return result;
	}
	
	/// <summary>
	/// GETs /Tables, sending nextTableName as a query parameter when it is set, and parses the
	/// entries as TableEntry items. It then clears nextTableName and reloads it from the reply
	/// headers. No table name is needed or checked here. Always returns 0.
	/// </summary>
	public int ListTables() {
		int result = 0;
		
		ValidStatusCodes.Set("200");
		tables.Clear();
		
		base.ResetState();
		PerformAction(4);
		
		SetVerb("GET");
		
		base.ValidateCredentials();
		
		ResourcePath.Set("/");
		ResourcePath.Append("Tables");
		
		if(nextTableName.Length() > 0) {
			base.AddQueryParameter("NextTableName", nextTableName.Text());
		}
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		base.AddTimeoutQuery();
		BuildRequestUrl(TargetUrl);
		
		if(queryString.Length() > 0) {
			TargetUrl.Append('?');
			TargetUrl.Append(queryString.Text());
		}
		
		try {
			Get(TargetUrl.Text());
			
			if(queryString.Length() > 0) queryString.Set("");
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.EqualsIgnoreCase("")) {
                throw ex;
            }

            throw new StorageException(601, error.Text());
        }
		
		base.ValidateResponseStatus();
		
		XmlDocumentReader reader = new XmlDocumentReader(null, this);
		reader.eK(true);
		
		TextBuilder response = new TextBuilder();
		response.SetUtf8(((BaseTransport)this).GetResponseBody());
		reader.Parse(response.Text());
		
		ParseFeed(reader, false, 0);
		
		nextTableName.Clear();
		ReadContinuationHeaders();
		
		return result;
	}
	
	/// <summary>
	/// Sends the current properties with MERGE against the selected entity's keys. It requires a
	/// prior fetch, because entities is empty otherwise.
	/// </summary>
	public int MergeEntity() {
		if(entities.Size() == 0)
		throw new StorageException(601, "There is no entity to operate. Please call GetEntity or ListEntities firstly.");
		
		return WriteEntity(partitionKey.Text(), rowKey.Text(), 2);
	}
	
	/// <summary>
	/// Same as MergeEntity, but with PUT, so the entity is replaced with exactly the properties
	/// list.
	/// </summary>
	public int ReplaceEntity() {
		if(entities.Size() == 0)
		throw new StorageException(601, "There is no entity to operate. Please call GetEntity or ListEntities firstly.");
		
		return WriteEntity(partitionKey.Text(), rowKey.Text(), 1);
	}
	
	/// <summary>
	/// POSTs a new entity with the given keys and the current properties list.
	/// </summary>
	public int InsertEntity(string partition, string row) {
		return WriteEntity(partition, row, 0);
	}
	
	/// <summary>
	/// Appends to properties, the list WriteEntity serialises. type uses WriteEntity's codes, 0 for
	/// Edm.Binary through 7 for Edm.String. A later SelectEntity or fetch clears the list, so add
	/// properties after those calls. Always returns 0.
	/// </summary>
	public int AddProperty(string name, int type, string value) {
		EntityProperty property = new EntityProperty();
		property.SetName(name);
		property.SetValueType(type);
		
		TextBuilder text = new TextBuilder();
		text.Set(value);
		property.AppendString(text.Text(), text.Length());
		
		properties.Add(property);
		
		return 0;
	}
	
	/// <summary>
	/// mode 0 inserts (POST, expects 201, path /table); mode 1 replaces (PUT, expects 204) and mode
	/// 2 merges (MERGE, expects 204), both with the keys in the path. It throws 601 only when both
	/// keys are empty, so a single empty key is accepted. Always returns 0.
	/// </summary>
	private int WriteEntity(string partition, string row, int mode) {
		int result = 0;
		
		base.ResetState();
		PerformAction(4);
		
		if(mode == 0) {
			ValidStatusCodes.Set("201");
			SetVerb("POST");
		}
		else if(mode == 1) {
			ValidStatusCodes.Set("204");
			SetVerb("PUT");
		}
		else if(mode == 2) {
			ValidStatusCodes.Set("204");
			SetVerb("MERGE");
		}
		
		TextBuilder partitionText = new TextBuilder();
		TextBuilder rowText = new TextBuilder();
		
		base.ValidateCredentials();
		
		ValidateTableName();
		
		partitionText.Set(partition);
		rowText.Set(row);
		
		// For example, partition "" with row "r1" passes this check; only "" and "" are rejected.
		if(partitionText.Length() == 0 && rowText.Length() == 0)
		{
			throw new StorageException(601, "The PartitionKey and RowKey you provided are invalid.");
		}
		
		ResourcePath.Set("/");
		ResourcePath.Append(tableName.Text());
		
		if(mode == 1 || mode == 2) {
			ResourcePath.Append("(PartitionKey='");
			ResourcePath.Append(partition);
			ResourcePath.Append("',");
			ResourcePath.Append("RowKey='");
			ResourcePath.Append(row);
			ResourcePath.Append("')");
		}

		// Atom entry holding RowKey, PartitionKey and one d:name element per item in properties;
		// key values are XML-escaped with SecurityElement.Escape.
		TextBuilder body = new TextBuilder();
		body.Append("<?xml version=\"1.0\"?>");
		body.Append("<entry xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns=\"http://www.w3.org/2005/Atom\">");
		body.Append("<title />");
		body.Append("<updated>");		
		
		TextBuilder timestamp = new TextBuilder();
		SetIsoTimestamp(timestamp);
		
		body.Append(timestamp.Text());
		body.Append("</updated>");
		body.Append("<author><name/></author>");
		
		// Insert sends an empty id element; replace and merge put the current TargetUrl text in
		// id.
		if(mode == 0) {
			body.Append("<id />");
		}
		else {
			body.Append("<id>");
			body.Append(TargetUrl.Text());
			body.Append("</id>");
		}
		
		body.Append("<content type=\"application/xml\">");
		body.Append("<properties xmlns=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\">");
		body.Append("<d:RowKey xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">");
		body.Append(System.Security.SecurityElement.Escape(row));
		body.Append("</d:RowKey>");
		body.Append("<d:PartitionKey xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">");
		body.Append(System.Security.SecurityElement.Escape(partition));
		body.Append("</d:PartitionKey>");
		
		// Codes 0 to 7 map to the Edm names, the inverse of ParseFeed's mapping. For example, a
		// property added with type 5 is written with m:type="Edm.Int32".
		TextBuilder typeName = new TextBuilder();
		
		for(int index = 0; index < properties.Size(); index++) {
			EntityProperty property = (EntityProperty)properties.ItemAt(index);
			body.Append("<d:");
			body.Append(property.GetName());
			
			switch(property.GetValueType()) {
				case 0:
					typeName.Set("Edm.Binary");
					break;
				case 1:
					typeName.Set("Edm.Boolean");
					break;
				case 2:
					typeName.Set("Edm.DateTime");
					break;
				case 3:
					typeName.Set("Edm.Double");
					break;
				case 4:
					typeName.Set("Edm.Guid");
					break;
				case 5:
					typeName.Set("Edm.Int32");
					break;
				case 6:
					typeName.Set("Edm.Int64");
					break;
				case 7:
					typeName.Set("Edm.String");
					break;
			}
			
			if(typeName.Length() > 0) {
				body.Append(" m:type=\"");
				body.Append(typeName.Text());
				body.Append("\" xmlns:m=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\"");
			}
			
			body.Append(" xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">");
			// The property's stored data is turned into text by Base64Helper.GetString, then
			// XML-escaped before it is placed in the element.
			body.Append(System.Security.SecurityElement.Escape(Base64Helper.GetString(property.GetData())));
			
			body.Append("</d:");
			body.Append(property.GetName());
			
			body.Append(">");
		}
		
		body.Append("</properties>");
		body.Append("</content>");
		body.Append("</entry>");
		
		SetRequestBody(body.ToBytes());
		
		base.SetDateHeader();
		base.SetVersionHeader();
		base.SetDataServiceHeaders();
		
		TextBuilder length = new TextBuilder();
		length.Append(body.Length());
		base.SetHeader("Content-Length", length.Text());
		base.SetHeader("Content-Type", "application/atom+xml");
		
		// If-Match goes only on replace and merge: the stored etag when there is one, otherwise
		// "*". Insert sends no If-Match.
		if(mode != 0 && etag.Length() > 0) {
			base.SetHeader("If-Match", etag.Text());
		}
		else if(mode != 0) {
			base.SetHeader("If-Match", "*");
		}
		
		base.AddTimeoutQuery();
		BuildRequestUrl(TargetUrl);
		
		try {
			// The verb was chosen above through SetVerb; all three modes use this same send call.
			SendPost(TargetUrl.Text());	
	    }
	    catch (StorageException ex) {
            TextBuilder error = new TextBuilder();
            ParseErrorResponse(error);

            if(error.EqualsIgnoreCase("")) {
                throw ex;
            }

            throw new StorageException(601, error.Text());
        }	
		
		base.ValidateResponseStatus();
		
		return result;
	}

	/// <summary>
	/// Returns the list object itself, so entries added or changed through it are what the next
	/// write sends.
	/// </summary>
	public ItemList GetProperties() {
		return properties;
	}
	
	public ItemList GetTables() {
		return tables;
	}

	/// <summary>
	/// Handles the QueryString configuration name. A query returns the stored text, while a set
	/// stores it and returns ConfigurationProvider.EmptyResult. Every other name goes to the base
	/// class.
	/// </summary>
	protected internal override string GetProperty(ParameterArgs args) {
		if(args.IsNamed("QueryString")) {
			if(args.IsQuery()) {
				return queryString.Text();
			}
			else {
				queryString.Set(args.GetStringValue());
				return ConfigurationProvider.EmptyResult;
			}
		}
		else return base.GetProperty(args);
	}
	
	/// <summary>
	/// Selects basePath followed by path and copies that node's text into target. A missing node's
	/// StorageException is swallowed, leaving target empty. Always returns 0.
	/// </summary>
	private int ReadNodeValue(TextBuilder target, XmlDocumentReader reader, string basePath, string path) {
		TextBuilder fullPath = new TextBuilder();
		int result = 0;
		
		target.Clear();
		
		fullPath.Set(basePath);
		fullPath.Append(path);
		
		try {
			reader.SelectPath(fullPath.Text());
			target.Set(reader.GetText());
	    }
	    catch (StorageException) {}	
		
		return result;
	}
	
	/// <summary>
	/// Walks Atom entries. With single it reads /entry once; otherwise it reads /feed/entry[1],
	/// [2], and so on until SelectPath fails. For each entry it reads id, updated and the etag
	/// attribute, then the children of content/m:properties. d:PartitionKey, d:RowKey and
	/// d:TableName are kept apart, and the rest become EntityProperty items. kind 0 adds a
	/// TableEntry and raises the table-list event; kind 1 adds an EntityRecord and its property set
	/// and raises the entity-list event. Returns 0.
	/// </summary>
	private int ParseFeed(XmlDocumentReader reader, bool single, int kind) {
		int result = 0;
		bool found = true;
		TextBuilder path = new TextBuilder();
		int index = 1;
		
		do
		{
			if(single) path.Set("/entry");
			else {
				path.Set("/feed/entry[");
				path.Append(index);
				path.Append("]");
			}
			
			try
			{
				reader.SelectPath(path.Text());	
			}
			catch (StorageException)
			{
				// A missing entry ends the loop; this is the normal stop for a feed, and with
				// single it means no entity was found.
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
				
				ReadNodeValue(id, reader, path.Text(), "/id");
				
				ReadNodeValue(updated, reader, path.Text(), "/updated");
			
				// An empty nodeName makes ReadAttribute read the etag attribute of the entry
				// element itself.
				ReadAttribute(entryEtag, reader, path.Text(), "", "etag");

				// The path is extended only after the three reads above, which need the bare entry
				// path.
				path.Append("/content/m:properties");
				
				// An entry without content/m:properties throws 601 for the whole parse, and
				// entries added before it stay in the lists.
				try {
					reader.SelectPath(path.Text());
			    }
			    catch(StorageException) {
			        throw new StorageException(601, "Interrupted response xml.");
			    }
				
				EntityPropertySet container = new EntityPropertySet();
				TextBuilder propertyName = new TextBuilder();
				TextBuilder propertyType = new TextBuilder();
				
				int count = reader.GetChildCount();
				string entryTableName = "";
				
				for(int i = 0; i < count; i++) {
					XmlElementEntry node = (XmlElementEntry)reader.GetChildren().ItemAt(i);
					
				    if (node.GetName().Equals("d:PartitionKey")) {
				        entryPartitionKey = node.GetText();
						continue;
				    }

				    if (node.GetName().Equals("d:RowKey")) {
                        entryRowKey = node.GetText();
						continue;
				    }

				    if (node.GetName().Equals("d:TableName")) {
                        entryTableName = node.GetText();
						continue;
				    }
					
					EntityProperty property = new EntityProperty();

					propertyName.Set(node.GetName());
					// Drops the two-character prefix; for example, "d:Price" becomes "Price".
					propertyName.RemoveFirst(2);
					
					// A property whose name matches "timestamp" is skipped and never returned as a
					// user property.
					if(propertyName.Matches("timestamp")) {
						continue;
					}
					
					property.SetName(propertyName.Text());
					
					// Looks for an attribute named "type" on this child; ReadAttribute then
					// reselects the m:properties path so GetChildren keeps working for the next
					// index.
					ReadAttribute(propertyType, reader, path.Text(), node.GetName(), "type");
					
					TextBuilder text = new TextBuilder();
					text.Set(propertyType.Text());
					
					if(text.EqualsIgnoreCase("Edm.Binary")) {
						property.SetValueType(0);	
					}
					else if(text.EqualsIgnoreCase("Edm.Boolean")) {
						property.SetValueType(1);	
					}
					else if(text.EqualsIgnoreCase("Edm.DateTime")) {
						property.SetValueType(2);	
					}
					else if(text.EqualsIgnoreCase("Edm.Double")) {
						property.SetValueType(3);	
					}
					else if(text.EqualsIgnoreCase("Edm.Guid")) {
						property.SetValueType(4);	
					}
					else if(text.EqualsIgnoreCase("Edm.Int32")) {
						property.SetValueType(5);	
					}
					else if(text.EqualsIgnoreCase("Edm.Int64")) {
						property.SetValueType(6);	
					}
					else {
						property.SetValueType(7);	
					}

					text.Set(node.GetText());

					property.AppendString(text.Text(), text.Length());
					
					container.GetItems().Add(property);
				}

				if(kind == 0) {
					TableEntry table = new TableEntry();
					
					TextBuilder formatted = new TextBuilder();
					
					table.SetName(entryTableName);
					table.SetUrl(id.Text());
					
					FormatDate(formatted, updated.Text(), false);
					
					table.SetLastModified(formatted.Text());
					
					tables.Add(table);
					
					RaiseTableList(table.GetName(), table.GetUrl(), table.GetLastModified());
				}
				else if(kind == 1) {
					EntityRecord record = new EntityRecord();
					
					TextBuilder formatted = new TextBuilder();
					
					record.SetUrl(id.Text());
					
					FormatDate(formatted, updated.Text(), false);
					
					record.SetLastModified(formatted.Text());
					record.SetEtag(entryEtag.Text());
					record.SetPartitionKey(entryPartitionKey);
					record.SetRowKey(entryRowKey);
					
					entities.Add(record);
					
					RaiseEntityList(record.GetPartitionKey(), record.GetRowKey(), record.GetUrl(), record.GetLastModified());
					
					// Same "partition_row" key that SelectEntity builds to find this set again.
					TextBuilder key = new TextBuilder();
					key.Set(entryPartitionKey);
					key.Append("_");
					key.Append(entryRowKey);
					
					container.SetKey(key.Text());
					
					entityProperties.Add(container);
				}
				
				// Counted only for found entries, so the next pass reads entry[index] with the
				// 1-based numbering used in the path.
				index++;
			}
		} while(found && !single);
		
		return result;
	}
	
	/// <summary>
	/// Selects basePath or basePath/nodeName and copies the first attribute whose name equals
	/// attribute exactly into target. If the node is missing it returns 601 with target left empty;
	/// otherwise it returns 0. It reselects basePath at the end so the caller's reader position is
	/// restored.
	/// </summary>
	private int ReadAttribute(TextBuilder target, XmlDocumentReader reader, string basePath, string nodeName, string attribute) {
		target.Clear();
		
		int result = 0;
		
		TextBuilder path = new TextBuilder();
		path.Set(nodeName);
		
		if(path.Length() > 0) {
			path.Set(basePath);
			path.Append("/");
			path.Append(nodeName);
		}
		else {
			path.Set(basePath);
		}
		
		try {
			reader.SelectPath(path.Text());
	    }
	    catch (StorageException) {
			return 601;
		}
		
		for(int i = 0; i < reader.attributes.Size(); i++) {
			if(reader.GetAttributeName(i).Equals(attribute)) {
				target.Set(reader.GetAttributeValue(i));
				break;
			}
		}
		
		reader.SelectPath(basePath);
		
		return result;
	}
	
	/// <summary>
	/// Throws 604 for the first rule the name breaks: unset, outside 3 to 63 characters, a leading
	/// digit, or any character that is not an ASCII letter or digit. For example, "ab" fails on
	/// length, "1abc" on the leading digit and "my-table" on the hyphen.
	/// </summary>
	private void ValidateTableName() {
		if(tableName.Length() == 0) {
			throw new StorageException(604, "Table name is not set.");
		}
		
		if(tableName.Length() < 3 || tableName.Length() > 63) {
			throw new StorageException(604, "Table names must be from 3 through 63 characters long.");
		}
		
		if(tableName.CharAt(0) >= '0' && tableName.CharAt(0) <= '9') {
			throw new StorageException(604, "A table name may not begin with a numeric character.");
		}
		
		for(int i = 0; i < tableName.Length(); i++) {
			if(!IsAlphanumeric(tableName.CharAt(i))) {
				throw new StorageException(604, "Table names may contain only alphanumeric characters.");
			}
		}
	}
	
	/// <summary>
	/// ASCII ranges only, so accented or other non-ASCII letters are rejected.
	/// </summary>
	private bool IsAlphanumeric(char c) {
		return ((c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c >= '0' && c <= '9'));
	}
	
	/// <summary>
	/// Splits the raw reply headers on CRLF, takes the text before the first colon as the name and
	/// the trimmed rest as the value, and compares names ignoring case against the three
	/// x-ms-continuation headers. A token is overwritten only when its header appears, which is why
	/// ListEntities and ListTables clear the tokens first.
	/// </summary>
	private void ReadContinuationHeaders() {
		StringSplitter lines = new StringSplitter(((BaseTransport)this).GetResponseHeaders(), "\r\n");
		TextBuilder value = new TextBuilder();
		TextBuilder name = new TextBuilder();
		int colon = -1;
		
		while(lines.HasNext()) {
			value.Set(lines.Next());
			value.ToLower();
			
			name.Set(value.Text());
			name.ToLower();
			
			colon = name.IndexOf(':');
			name.KeepRange(0, colon);
			value.KeepFrom(colon + 1);
			value.TrimSpaces();
		
			if(name.EqualsIgnoreCase("x-ms-continuation-NextTableName")) {
				nextTableName.Set(value.Text());
				continue;
			}
	
			if(name.EqualsIgnoreCase("x-ms-continuation-NextPartitionKey")) {
				nextPartitionKey.Set(value.Text());
				continue;
			}
	
			if(name.EqualsIgnoreCase("x-ms-continuation-NextRowKey")) {
				nextRowKey.Set(value.Text());
				continue;
			}
		}
	}
			
	/// <summary>
	/// Linear search comparing keys ignoring case; returns the index of the first match, or -1 if
	/// none matches.
	/// </summary>
	private int FindPropertySet(string key) {
		int found = -1;
		
		for(int i = 0; i < entityProperties.Size(); i++) {
			EntityPropertySet container = (EntityPropertySet)entityProperties.ItemAt(i);
			
			if(CompareIgnoreCase(key, container.GetKey()) == 0) {
				found = i;
				break;
			}
		}
		
		return found;
	}
	
	/// <summary>
	/// Raise helpers forward to the owner only when it implements ITableEvents; otherwise they do
	/// nothing.
	/// </summary>
	private void RaiseTableList(string name, string url, string updated) {
		if(events != null) events.FireTableList(name, url, updated);
	}
	
	private void RaiseEntityList(string partition, string row, string url, string updated) {
		if(events != null) events.FireEntityList(partition, row, url, updated);
	}
	
	/// <summary>
	/// Transport callbacks are forwarded to the owner's events. OnStartTransfer, OnTransfer,
	/// OnStatus and both SSL callbacks run the base handler first, while OnConnected,
	/// OnDisconnected, OnEndTransfer, OnError and OnHeader forward only.
	/// </summary>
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
	
	/// <summary>
	/// accept is an array, so both handlers can write a decision into it; the event handler runs
	/// after the base, so its write is the last one.
	/// </summary>
	public override void OnSslServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
		base.OnSslServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
		if(events != null) {
			events.FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
		}
	}
}
}
