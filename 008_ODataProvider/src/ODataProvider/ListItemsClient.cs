/*
 * Wraps the SharePoint Lists SOAP service. It reads list items, version history and attachment
 * URLs, sends batched New, Update and Delete requests, and moves files between the site and a
 * local path. Settings live in buffers and flags: ResolveAttribute reads and writes them by name,
 * and Reset2 puts them back to their defaults. The items list is shared state: records queued in
 * it feed SubmitBatch, and each read refills it with one FieldRecord per returned row. When the
 * owner implements IJsonStringWriter, rows and URLs are also handed to it one at a time.
 */
using System;
using System.Security.Cryptography;

using ODataProvider;

namespace ODataProvider
{
	internal sealed class ListItemsClient : SharePointSoapClient
	{
		/// <summary>
		/// When true, SubmitBatch replaces items with the rows the server returns.
		/// </summary>
		private bool returnItems;
		/// <summary>
		/// When true, every Method in a batch gets Cmd Moderate, whatever command the caller
		/// passed.
		/// </summary>
		private bool moderate;
		private bool expandRecurrence;
		/// <summary>
		/// Passed to IsFieldInView for each field while GetListItems reads rows.
		/// </summary>
		private bool includeUnspecifiedFields;
		/// <summary>
		/// When true, GetListItems sends its built viewFields even with a view id. When false, a
		/// view id causes an empty viewFields to be sent.
		/// </summary>
		private bool includeFieldsWithViewId;
		/// <summary>
		/// Chooses whether the Batch element gets OnError Continue (true) or OnError Return
		/// (false).
		/// </summary>
		private bool continueOnError;
		/// <summary>
		/// When true, batch field values go through KT. When false, they are written as they are.
		/// </summary>
		private bool escapeXml;
		/// <summary>
		/// When false, GetListItems passes each returned tag name through DecodeFieldName before
		/// filtering and storing it.
		/// </summary>
		private bool useRawTagNames;
		/// <summary>
		/// Lets AddAttachment take its content from the local file instead of reading
		/// attachmentName as a path.
		/// </summary>
		private bool allowLocalFile;
		private bool dateInUtc;
		/// <summary>
		/// One FieldRecord per row. The same list is the input of SubmitBatch and the output of the
		/// read methods.
		/// </summary>
		private ObjectList2 items = new ObjectList2();
		/// <summary>
		/// Stays null when the owner does not implement IJsonStringWriter. The Forward methods and
		/// OnStringValue then do nothing.
		/// </summary>
		private IJsonStringWriter callbackTarget = null;
		private ByteBuffer listName = new ByteBuffer();
		private ByteBuffer query = new ByteBuffer();
		/// <summary>
		/// Set from ListItemCollectionPositionNext after each GetListItems call. While its b() is
		/// nonzero, the next call requests the following page and keeps the rows already in items.
		/// </summary>
		private ByteBuffer nextPageToken = new ByteBuffer();
		private ByteBuffer scope = new ByteBuffer();
		/// <summary>
		/// Holds the XML path of the row being forwarded, so the callback can read it as RawEntry
		/// through ResolveAttribute.
		/// </summary>
		private ByteBuffer rawEntry = new ByteBuffer();
		private ByteBuffer rowLimit = new ByteBuffer();
		private ByteBuffer subfolder = new ByteBuffer();
		private ByteBuffer queryOptions = new ByteBuffer();
		private LocalFileInfo localFile = new LocalFileInfo();
		private ByteBuffer viewId = new ByteBuffer();
		/// <summary>
		/// When not null, it is used ahead of any file as the AddAttachment content.
		/// </summary>
		private ByteStream inputStream = null;
		/// <summary>
		/// Reset2 runs here so every setting starts at its default. Any DirectoryException it
		/// throws is swallowed, so construction still succeeds.
		/// </summary>
		public ListItemsClient(object owner, object context) : base(owner, context)
		{
			if (owner is IJsonStringWriter)
			{
				callbackTarget = (IJsonStringWriter) owner;
			}
			try
			{
				this.Reset2();
			}
			catch (DirectoryException)
			{
			}
		}
		/// <summary>
		/// Returns the local file name. UploadFile hands this name on when eao is null.
		/// </summary>
		public string GetRequestText()
		{
			return localFile.l();
		}
		public void SetLocalFileName(string aa)
		{
			localFile.W(aa);
		}
		/// <summary>Downloads the file (its URL, or its path on the site's server) into the local file.</summary>
		public override void DownloadFile(string remoteName)
		{
			// A local target is required before any request is made: error 908 is thrown when
			// localFile.Y() is 0.
			if (localFile.Y() == 0)
			{
				throw new DirectoryException(908, "The local filename you provided is invalid.");
			}
			string url = remoteName;
			// Names starting with http (in any case) are used unchanged. Other names are joined to
			// the scheme, host and port of SiteUrl only, so docs/a.txt becomes that authority plus
			// /docs/a.txt and any site path in SiteUrl is dropped.
			if (!remoteName.StartsWith("http", StringComparison.OrdinalIgnoreCase))
			{
				Uri site = new Uri(SiteUrl.l());
				url = site.GetLeftPart(UriPartial.Authority) + (remoteName.StartsWith("/") ? "" : "/") + remoteName;
			}
			// Both cookie steps run before Get. The bytes from Im() are then written to the local
			// path, replacing any file already there.
			this.EnsureFormCookies();
			this.EnsureSpOnlineCookies();
			this.Get(url);
			System.IO.File.WriteAllBytes(localFile.l(), this.Im());
		}
		/// <summary>
		/// Passes an empty string to every buffer and the local file and empties items. It then
		/// sets ReturnItems, IncludeUnspecifiedFields, ContinueOnError and UseRawTagNames to true,
		/// the other flags to false and inputStream to null. base.Reset runs last.
		/// </summary>
		public void Reset2()
		{
			localFile.W("");
			listName.O("");
			query.O("");
			this.nextPageToken.O("");
			scope.O("");
			rawEntry.O("");
			rowLimit.O("");
			subfolder.O("");
			queryOptions.O("");
			items.Clear();
			viewId.O("");
			this.returnItems = true;
			moderate = false;
			this.expandRecurrence = false;
			includeUnspecifiedFields = true;
			includeFieldsWithViewId = false;
			continueOnError = true;
			this.escapeXml = false;
			this.useRawTagNames = true;
			this.allowLocalFile = false;
			dateInUtc = false;
			inputStream = null;
			base.Reset();
		}
		public void AddAttachment(string listItemId, string attachmentName)
		{
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer fileName = new ByteBuffer();
			MemoryBuffer content = new MemoryBuffer();
			RestoreSession();
			this.EnsureListName();
			// Content comes from the first source available: inputStream, then the local file when
			// AllowLocalFile is on and localFile.Y() is above 0, and otherwise attachmentName read
			// as a file path.
			if (inputStream != null)
			{
				CopyStreamToOutput(inputStream, content);
			}
			else if (this.allowLocalFile && localFile.Y() > 0)
			{
				CopyFileToOutput(localFile.l(), content);
			}
			else
			{
				CopyFileToOutput(attachmentName, content);
			}
			fileName.O(attachmentName);
			// Only the text after the slash found by KK is sent as fileName, so dir/report.pdf is
			// sent as report.pdf.
			if (fileName.KK('/') >= 0)
			{
				fileName.q(fileName.KK('/') + 1);
			}
			BuildSoapResultPath("AddAttachment", resultPath);
			this.AddEscapedParameter("listName", listName.l());
			this.AddEscapedParameter("listItemID", listItemId);
			this.AddEscapedParameter("fileName", fileName.l());
			AddBinaryParameter2("attachment", content.yB(), content.yz());
			ExecuteMethodCore(ListsService.l(), true);
		}
		/// <summary>
		/// Sends every record queued in items as a New Method in one batch. EnsureListName throws
		/// 903 first if no list name is set.
		/// </summary>
		public void SendMessage()
		{
			RestoreSession();
			this.EnsureListName();
			SubmitBatch("New");
		}
		/// <summary>
		/// Sends item aa and attachment URL ab to the DeleteAttachment call for the current list.
		/// </summary>
		public void DeleteAttachment(string aa, string ab)
		{
			ByteBuffer ac = new ByteBuffer();
			RestoreSession();
			this.EnsureListName();
			BuildSoapResultPath("DeleteAttachment", ac);
			this.AddEscapedParameter("listName", listName.l());
			this.AddEscapedParameter("listItemID", aa);
			this.AddEscapedParameter("url", ab);
			ExecuteMethod(ListsService.l());
		}
		/// <summary>
		/// Sends every record queued in items as a Delete Method in one batch.
		/// </summary>
		public void GetResponse()
		{
			RestoreSession();
			this.EnsureListName();
			SubmitBatch("Delete");
		}
		public void GetAttachmentCollection(string listItemId)
		{
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer attachmentsPath = new ByteBuffer();
			RestoreSession();
			this.EnsureListName();
			BuildSoapResultPath("GetAttachmentCollection", resultPath);
			this.AddEscapedParameter("listName", listName.l());
			this.AddEscapedParameter("listItemID", listItemId);
			ExecuteMethod(ListsService.l());
			attachmentsPath.O(resultPath.l());
			attachmentsPath.K("/Attachments");
			((SoapClientMessage) this).SelectNode(attachmentsPath.l());
			int count = ((SoapClientMessage) this).GetItemCount();
			// Attachment selectors are 1-based, so the first entry is [1]. Each value goes through
			// EncodeUrlPath and then to the owner through ForwardFileUpload.
			for (int i = 0; i < count; i++)
			{
				ByteBuffer itemPath = new ByteBuffer();
				ByteBuffer url = new ByteBuffer();
				itemPath.O(attachmentsPath.l());
				itemPath.K("/[");
				itemPath.P(i + 1);
				itemPath.K("]");
				((SoapClientMessage) this).SelectNode(itemPath.l());
				EncodeUrlPath(GetResultValue(), url);
				ForwardFileUpload(url.l());
			}
			qq();
		}
		/// <summary>
		/// Identifies the list by listId, so no list name is required. Every child of each Version
		/// element is stored with no view filter, and the callback gets null for id, title and
		/// created.
		/// </summary>
		public void GetVersionCollection(string listId, string listItemId, string fieldName)
		{
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer versionPath = new ByteBuffer();
			RestoreSession();
			BuildSoapResultPath("GetVersionCollection", resultPath);
			this.AddEscapedParameter("strlistID", listId);
			this.AddEscapedParameter("strlistItemID", listItemId);
			this.AddEscapedParameter("strFieldName", fieldName);
			ExecuteMethod(ListsService.l());
			if (parseResponse)
			{
				versionPath.O(resultPath.l());
				versionPath.K("/Versions/");
				((SoapClientMessage) this).SelectNode(versionPath.l());
				int count = ((SoapClientMessage) this).GetItemCount();
				for (int row = 0; row < count; row++)
				{
					versionPath.O(resultPath.l());
					versionPath.K("/Versions/Version[");
					versionPath.P(row + 1);
					versionPath.K("]");
					((SoapClientMessage) this).SelectNode(versionPath.l());
					items.Add(new FieldRecord());
					FieldRecord record = (FieldRecord) items.Y();
					for (int field = 0; field < GetNodeCount(); field++)
					{
						string name = ((SoapClientMessage) this).GetChildName(field);
						record.AppendSlot();
						record.SetName(name);
						record.SetValue(((SoapClientMessage) this).GetChildValue(field));
					}
					// rawEntry holds the version's path while the callback runs.
					rawEntry.O(this.GetCurrentPath());
					ForwardRowResult(row, null, null, null);
					rawEntry.X();
				}
			}
			qq();
		}
		public void GetListItems()
		{
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer rowPath = new ByteBuffer();
			ByteBuffer viewFields = new ByteBuffer();
			RestoreSession();
			this.EnsureListName();
			BuildSoapResultPath("GetListItems", resultPath);
			this.AddEscapedParameter("listName", listName.l());
			this.AddEscapedParameter("viewName", viewId.l());
			this.AddParameter2("query", query.l());
			// A first-page call (nextPageToken.b() of 0) empties items. A paged call keeps the
			// earlier rows, so successive pages add up.
			if (this.nextPageToken.b() == 0)
			{
				items.Clear();
			}
			this.AppendViewFields(viewFields, this.useRawTagNames);
			// Example: with includeFieldsWithViewId false and viewId.b() above 0, viewFields is
			// sent as an empty string. In every other case the built viewFields is sent.
			this.AddParameter2("viewFields", includeFieldsWithViewId ? viewFields.l() : viewId.b() > 0 ? "" : viewFields.l());
			this.AddEscapedParameter("rowLimit", rowLimit.l());
			ByteBuffer options = new ByteBuffer();
			if (queryOptions.b() > 0)
			{
				// The full QueryOptions element given (the queryoptions input, the QueryOptions pseudo column) goes as it is.
				options.O(queryOptions.l());
			}
			else
			{
				// These options are built only when no QueryOptions value is set. The elements go
				// in the order Folder, ExpandRecurrence, Paging, ViewAttributes and DateInUtc;
				// DateInUtc is always present, as TRUE or FALSE.
				options.O("<QueryOptions>");
				if (subfolder.b() > 0)
				{
					options.K("<Folder>");
					options.K(subfolder.l());
					options.K("</Folder>");
				}
				if (this.expandRecurrence)
				{
					options.K("<ExpandRecurrence>TRUE</ExpandRecurrence>");
				}
				// Paging appears only in built options. When a full QueryOptions value is set, the
				// stored token is not sent.
				if (this.nextPageToken.b() > 0)
				{
					options.K("<Paging ListItemCollectionPositionNext=\"");
					options.KT(this.nextPageToken.l());
					options.K("\" />");
					this.nextPageToken.X();
				}
				if (scope.b() > 0)
				{
					options.K("<ViewAttributes Scope=\"");
					options.K(scope.l());
					options.K("\" />");
				}
				options.K("<DateInUtc>");
				options.K(dateInUtc ? "TRUE" : "FALSE");
				options.K("</DateInUtc>");
				options.K("</QueryOptions>");
			}
			this.AddParameter2("queryOptions", options.l());
			this.AddEscapedParameter("webID", "");
			ExecuteMethod(ListsService.l());
			if (parseResponse)
			{
				rowPath.O(resultPath.l());
				rowPath.K("/listitems/rs:data/");
				((SoapClientMessage) this).SelectNode(rowPath.l());
				// The token for the following page is stored before the rows are read, so
				// GetNextPageToken returns it once this call ends.
				this.nextPageToken.O(GetResultString("ListItemCollectionPositionNext"));
				int rowCount = ((SoapClientMessage) this).GetItemCount();
				for (int row = 0; row < rowCount; row++)
				{
					rowPath.O(resultPath.l());
					rowPath.K("/listitems/rs:data/[");
					rowPath.P(row + 1);
					rowPath.K("]");
					((SoapClientMessage) this).SelectNode(rowPath.l());
					items.Add(new FieldRecord());
					FieldRecord record = (FieldRecord) items.Y();
					// When useRawTagNames is false, names are decoded first and the filter sees
					// the decoded name. Fields that IsFieldInView rejects are left out of the
					// record.
					for (int field = 0; field < GetNodeCount(); field++)
					{
						string name = ((SoapClientMessage) this).GetChildName(field);
						ByteBuffer decodedName = new ByteBuffer();
						if (!this.useRawTagNames)
						{
							ByteBuffer encodedName = new ByteBuffer();
							encodedName.O(name);
							DecodeFieldName(encodedName, decodedName);
							name = decodedName.l();
						}
						if (IsFieldInView(name, includeUnspecifiedFields))
						{
							record.AppendSlot();
							record.SetName(name);
							record.SetValue(((SoapClientMessage) this).GetChildValue(field));
						}
					}
					// rawEntry holds the row's path so the callback can fetch it as RawEntry while
					// it runs.
					rawEntry.O(this.GetCurrentPath());
					// The callback gets the 0-based row index and the row's ows_ID, ows_Title and
					// ows_Created values.
					ForwardRowResult(row, GetResultString("ows_ID"), GetResultString("ows_Title"), GetResultString("ows_Created"));
					rawEntry.X();
				}
			}
			qq();
		}
		/// <summary>
		/// Walks the names in the record at row and returns the value of the first one for which
		/// MimeContext.a gives 0. An empty string comes back when no name matches.
		/// </summary>
		public string FindMatchingValue(int row, string fieldName)
		{
			FieldRecord record = (FieldRecord) items.O(row);
			for (int i = 0; i < record.CountFields(); i++)
			{
				record.SetCursor(i);
				if (((MimeContext) this).a(record.GetName(), fieldName) == 0)
				{
					return record.GetValue();
				}
			}
			return "";
		}
		/// <summary>
		/// Sends every record queued in items as an Update Method in one batch.
		/// </summary>
		public void GetCurrentNodeName()
		{
			RestoreSession();
			this.EnsureListName();
			SubmitBatch("Update");
		}
		public void UploadFile(string remoteFileName)
		{
			// A local file is needed unless eao is set, and the remote name must not be empty.
			// Both checks throw 908 before any request work starts.
			if (localFile.Y() == 0 && eao == null)
			{
				throw new DirectoryException(908, "The local filename you provided is invalid.");
			}
			if (remoteFileName.Length == 0)
			{
				throw new DirectoryException(908, "The remote filename you provided is invalid.");
			}
			base.kB();
			bV(1);
			ApplyNamespacePrefix(this.GetItemCount());
			HasNode(base.GetCurrentNodeName());
			this.EnsureFormCookies();
			this.EnsureSpOnlineCookies();
			// Without eao, the local file name from GetRequestText is passed to s of
			// FileTransferBase.
			if (eao == null)
			{
				((FileTransferBase) this).s(GetRequestText());
			}
			this.SelectNode(remoteFileName);
			GK(1);
		}
		private void EncodeUrlPath(string path, ByteBuffer result)
		{
			ByteBuffer head = new ByteBuffer();
			ByteBuffer tail = new ByteBuffer();
			head.O(path);
			int slash = head.Kv("/");
			int doubleSlash = head.Kv("//");
			// Recurses while both separators are found and the double slash does not start one
			// place before the single slash. The head up to slash is processed again, then a "/"
			// and the tail after slash are passed to Km. Otherwise path is copied unchanged, which
			// ends the recursion.
			if (slash >= 0 && doubleSlash >= 0 && doubleSlash + 1 != slash)
			{
				tail.O(head.Kc(slash + 1));
				head.q(0, slash);
				EncodeUrlPath(head.l(), result);
				result.K("/");
				result.Km(tail.l());
			}
			else
			{
				result.O(path);
			}
		}
		/// <summary>
		/// Throws error 903 when listName.b() is 0. Each operation that names a list calls this
		/// before building its request.
		/// </summary>
		private void EnsureListName()
		{
			if (listName.b() == 0)
			{
				throw new DirectoryException(903, "No ListName has been specified.");
			}
		}
		private void SubmitBatch(string command)
		{
			ByteBuffer batch = new ByteBuffer();
			ByteBuffer fieldName = new ByteBuffer();
			ByteBuffer encodedName = new ByteBuffer();
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer rowPath = new ByteBuffer();
			// ContinueOnError picks the OnError value. RootFolder and DateInUtc are added to the
			// Batch element only when set.
			if (continueOnError)
			{
				batch.O("<Batch OnError=\"Continue\"");
			}
			else
			{
				batch.O("<Batch OnError=\"Return\"");
			}
			if (subfolder.b() > 0)
			{
				batch.K(" RootFolder=\"");
				batch.K(subfolder.l());
				batch.K("\"");
			}
			if (dateInUtc)
			{
				batch.K(" DateInUtc=\"True\"");
			}
			batch.K(">");
			// One Method per record, with a 0-based ID. Two queued records and command Update give
			// Method ID 0 and ID 1, both Cmd Update, or both Cmd Moderate when moderate is true.
			for (int method = 0; method < items.a(); method++)
			{
				batch.K("<Method ID=\"");
				batch.P(method);
				batch.K("\" Cmd=\"");
				if (moderate)
				{
					batch.K("Moderate");
				}
				else
				{
					batch.K(command);
				}
				batch.K("\">");
				FieldRecord record = (FieldRecord) items.O(method);
				for (int field = 0; field < record.CountFields(); field++)
				{
					record.SetCursor(field);
					// When r of the alias returns 0, the field is written as a Field element with
					// the encoded name. Otherwise the alias text itself goes into the batch as it
					// is.
					if (((MimeContext) this).r(record.GetAlias()) == 0)
					{
						fieldName.O(record.GetName());
						this.EncodeFieldName(fieldName, encodedName);
						batch.K("<Field Name=\"");
						batch.K(encodedName.l());
						batch.K("\">");
						if (this.escapeXml)
						{
							batch.KT(record.GetValue());
						}
						else
						{
							batch.K(record.GetValue());
						}
						batch.K("</Field>");
					}
					else
					{
						batch.K(record.GetAlias());
					}
				}
				batch.K("</Method>");
			}
			batch.K("</Batch>");
			BuildSoapResultPath("UpdateListItems", resultPath);
			this.AddEscapedParameter("listName", listName.l());
			this.AddParameter2("updates", batch.l());
			ExecuteMethod(ListsService.l());
			this.AddParameter("UpdateListItems", "");
			// With ReturnItems on, items is replaced by the server's rows, so records must be
			// queued again before another batch. A result without a z:row is skipped but still
			// uses up a row index.
			if (this.returnItems)
			{
				rowPath.O(resultPath.l());
				rowPath.K("/Results/");
				((SoapClientMessage) this).SelectNode(rowPath.l());
				items.Clear();
				int resultCount = ((SoapClientMessage) this).GetItemCount();
				for (int row = 0; row < resultCount; row++)
				{
					rowPath.O(resultPath.l());
					rowPath.K("/Results/[");
					rowPath.P(row + 1);
					rowPath.K("]/z:row");
					if (((SoapClientMessage) this).HasNode(rowPath.l()))
					{
						((SoapClientMessage) this).SelectNode(rowPath.l());
						items.Add(new FieldRecord());
						FieldRecord record = (FieldRecord) items.Y();
						for (int field = 0; field < GetNodeCount(); field++)
						{
							record.AppendSlot();
							record.SetName(((SoapClientMessage) this).GetChildName(field));
							record.SetValue(((SoapClientMessage) this).GetChildValue(field));
						}
						rawEntry.O(this.GetCurrentPath());
						ForwardRowResult(row, GetResultString("ows_ID"), GetResultString("ows_Title"), GetResultString("ows_Created"));
						rawEntry.X();
					}
				}
			}
			qq();
		}
		/// <summary>
		/// Returns items, the list that the read methods fill and SubmitBatch sends.
		/// </summary>
		public ObjectList2 GetResponseLength()
		{
			return items;
		}
		public void SetListName(string aa)
		{
			listName.O(aa);
		}
		/// <summary>
		/// A nonempty token makes the next GetListItems request that page and keep the existing
		/// rows.
		/// </summary>
		public void SetNextPageToken(string aa)
		{
			this.nextPageToken.O(aa);
		}
		public string GetNextPageToken()
		{
			return this.nextPageToken.l();
		}
		public void SetQuery(string aa)
		{
			query.O(aa);
		}
		/// <summary>
		/// Passes an attachment URL to the owner's WriteString. Does nothing when there is no
		/// callback.
		/// </summary>
		public void ForwardFileUpload(string aa)
		{
			if (callbackTarget != null)
			{
				callbackTarget.WriteString(aa);
			}
		}
		public void ForwardRowResult(int aa, string ab, string ac, string ad)
		{
			if (callbackTarget != null)
			{
				callbackTarget.WriteTriple(aa, ab, ac, ad);
			}
		}
		public override void OnStringValue(int aa, string ab)
		{
			if (callbackTarget != null)
			{
				callbackTarget.WriteNumbered(aa, ab);
			}
		}
		/// <summary>
		/// Each known name works both ways. When m() is true, the current value is returned, with
		/// booleans as True or False. Otherwise the value from j() or s() is stored and an empty
		/// string is returned. Any other name goes to the base class.
		/// </summary>
		protected internal override string ResolveAttribute(ODataProvider.IParameterSource parameter)
		{
			if (parameter.r("RowLimit"))
			{
				if (parameter.m())
				{
					return rowLimit.l();
				}
				rowLimit.O(parameter.j());
			}
			else if (parameter.r("RawEntry"))
			{
				if (parameter.m())
				{
					return rawEntry.l();
				}
				rawEntry.O(parameter.j());
			}
			else if (parameter.r("Subfolder"))
			{
				if (parameter.m())
				{
					return subfolder.l();
				}
				subfolder.O(parameter.j());
			}
			else if (parameter.r("ExpandRecurrence"))
			{
				if (parameter.m())
				{
					return expandRecurrence + "";
				}
				expandRecurrence = parameter.s();
			}
			else if (parameter.r("IncludeUnspecifiedFields"))
			{
				if (parameter.m())
				{
					return includeUnspecifiedFields + "";
				}
				includeUnspecifiedFields = parameter.s();
			}
			else if (parameter.r("Scope"))
			{
				if (parameter.m())
				{
					return scope.l();
				}
				scope.O(parameter.j());
			}
			else if (parameter.r("QueryOptions"))
			{
				if (parameter.m())
				{
					return queryOptions.l();
				}
				queryOptions.O(parameter.j());
			}
			else if (parameter.r("ViewId"))
			{
				if (parameter.m())
				{
					return viewId.l();
				}
				viewId.O(parameter.j());
			}
			else if (parameter.r("ReturnItems"))
			{
				if (parameter.m())
				{
					return returnItems + "";
				}
				returnItems = parameter.s();
			}
			else if (parameter.r("Moderate"))
			{
				if (parameter.m())
				{
					return moderate + "";
				}
				moderate = parameter.s();
			}
			else if (parameter.r("IncludeFieldsWithViewId"))
			{
				if (parameter.m())
				{
					return includeFieldsWithViewId + "";
				}
				includeFieldsWithViewId = parameter.s();
			}
			else if (parameter.r("ContinueOnError"))
			{
				if (parameter.m())
				{
					return continueOnError + "";
				}
				continueOnError = parameter.s();
			}
			else if (parameter.r("EscapeXML"))
			{
				if (parameter.m())
				{
					return escapeXml + "";
				}
				escapeXml = parameter.s();
			}
			else if (parameter.r("UseRawTagNames"))
			{
				if (parameter.m())
				{
					return useRawTagNames + "";
				}
				useRawTagNames = parameter.s();
			}
			else if (parameter.r("AllowLocalFile"))
			{
				if (parameter.m())
				{
					return allowLocalFile + "";
				}
				allowLocalFile = parameter.s();
			}
			else if (parameter.r("DateInUtc"))
			{
				if (parameter.m())
				{
					return dateInUtc + "";
				}
				dateInUtc = parameter.s();
			}
			else
			{
				return base.ResolveAttribute(parameter);
			}
			return "";
		}
	}
}
