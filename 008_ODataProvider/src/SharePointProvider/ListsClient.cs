/*
 * Talks to a SharePoint lists web service and turns its SOAP responses into sink events and cached
 * tables. Each public operation runs in the same order: ResetSession, then BuildSoapRequest, which
 * names the operation and supplies responsePath as the base of every later path. Next come the
 * request fields and Login against the Lists or Webs service path, then SelectPath steps through
 * the response using 1-based child indexes, and EndResponse closes reading. Every record read goes
 * to the owner through IListEventSink when the owner implements it. List fields, and the list
 * collection when StoreListsList is set, stay in instance state that GetProperty serves by name
 * and index.
 */
using System;
using System.Text;
using System.Data;

namespace SharePointProvider
{
	internal sealed class ListsClient : SharePointClient
	{
		private bool includeHidden = false;
		private int listItemCount = 0;
		/// <summary>
		/// The five regional values start at 0 and stay 0 when SetSiteUrl finds no matching node
		/// under RegionalSettings.
		/// </summary>
		private int regionalLanguage = 0;
		private int regionalLocale = 0;
		private int regionalCalendarType = 0;
		private int regionalTimeZone = 0;
		private int regionalSortOrder = 0;
		/// <summary>
		/// When set, GetSiteUrl caches its results into the parallel list columns; when clear,
		/// those columns keep whatever an earlier call stored.
		/// </summary>
		private bool storeListsList = false;
		private bool storeLibraryList = false;
		/// <summary>
		/// Holds the raw XML of the entry GetSiteUrl is reporting and is cleared after that
		/// callback; it can also be read and written as the RawEntry property.
		/// </summary>
		private PathBuilder rawEntry = new PathBuilder();
		private PathBuilder libraryName = new PathBuilder();
		/// <summary>
		/// Filled by SetSiteUrl with one DirectoryObjectData per field node in response order, so
		/// GetProperty indexes follow that order; each item also keeps its field's raw XML.
		/// </summary>
		private ListFieldCollection listFields = new ListFieldCollection();
		/// <summary>
		/// The list columns are parallel: GetSiteUrl appends to all nine in one step, so one index
		/// names the same list in each, and ListsCount uses listIds for the length.
		/// </summary>
		private StringList listIds = new StringList();
		private StringList listTypes = new StringList();
		private StringList listBaseTypes = new StringList();
		private StringList listTitles = new StringList();
		private StringList listDescriptions = new StringList();
		private StringList listCreated = new StringList();
		private StringList listModified = new StringList();
		private StringList listItemCounts = new StringList();
		private StringList listViewUrls = new StringList();
		private StringList libraryTitles = new StringList();
		private StringList libraryDescriptions = new StringList();
		private StringList libraryCreated = new StringList();
		private StringList libraryModified = new StringList();
		private StringList libraryItemCounts = new StringList();
		/// <summary>
		/// Set only when the owner implements IListEventSink; while it is null every Report method
		/// does nothing.
		/// </summary>
		private IListEventSink eventSink = null;
		/// <summary>
		/// The owner doubles as the event sink if it implements the interface, and a
		/// ClientException raised while resetting state is swallowed so construction still
		/// completes.
		/// </summary>
		public ListsClient(object owner, object context) : base(owner, context) {
			bool isSink = owner is IListEventSink;
			if (isSink)
			{
				eventSink = (IListEventSink)owner;
			}
			try
			{
				ClearState();
			}
			catch (ClientException)
			{
			}
		}
		/// <summary>
		/// Runs InitializeDefaults first, then zeroes counters and regional values, empties every
		/// cache and turns includeHidden and both store flags off; it always returns 0.
		/// </summary>
		private int ClearState()
		{
			this.InitializeDefaults();
			includeHidden = false;
			this.listItemCount = 0;
			regionalLanguage = 0;
			this.regionalLocale = 0;
			regionalCalendarType = 0;
			regionalTimeZone = 0;
			regionalSortOrder = 0;
			rawEntry.SetValue("");
			listFields.Clear();
			storeListsList = false;
			listIds.Clear();
			this.listTypes.Clear();
			this.listBaseTypes.Clear();
			listTitles.Clear();
			listDescriptions.Clear();
			listCreated.Clear();
			listModified.Clear();
			listItemCounts.Clear();
			listViewUrls.Clear();
			storeLibraryList = false;
			this.libraryTitles.Clear();
			libraryDescriptions.Clear();
			this.libraryCreated.Clear();
			libraryModified.Clear();
			libraryItemCounts.Clear();
			int result = 0;
			return result;
		}
		/// <summary>
		/// Sends AddList with the template id turned into text through AppendInt, so 100 is sent as
		/// "100"; no response node is read afterwards.
		/// </summary>
		public void AddList(string listName, string description, int templateId)
		{
			PathBuilder responsePath = new PathBuilder();
			PathBuilder templateText = new PathBuilder();
			ResetSession();
			templateText.AppendInt(templateId);
			BuildSoapRequest("AddList", responsePath);
			this.AddEscapedField("listName", listName);
			this.AddEscapedField("description", description);
			this.AddEscapedField("templateID", templateText.GetValue());
			Login(ListsServicePath.GetValue());
		}
		/// <summary>
		/// Follows the AddList pattern with listName as the only field, and reads nothing from the
		/// response.
		/// </summary>
		public void DeleteList(string listName)
		{
			PathBuilder responsePath = new PathBuilder();
			ResetSession();
			BuildSoapRequest("DeleteList", responsePath);
			this.AddEscapedField("listName", listName);
			Login(ListsServicePath.GetValue());
		}
		/// <summary>
		/// Despite its name, sends GetList for listName and loads the list's ItemCount, its field
		/// definitions and its regional settings from the response.
		/// </summary>
		public new void SetSiteUrl(string listName)
		{
			PathBuilder responsePath = new PathBuilder();
			PathBuilder path = new PathBuilder();
			// These are reset before the request so a node missing from this response reports 0
			// instead of the previous list's value.
			this.listItemCount = 0;
			regionalLanguage = 0;
			this.regionalLocale = 0;
			regionalCalendarType = 0;
			regionalTimeZone = 0;
			regionalSortOrder = 0;
			ResetSession();
			BuildSoapRequest("GetList", responsePath);
			this.AddEscapedField("listName", listName);
			Login(ListsServicePath.GetValue());
			// Append changes path in place, so it is rebuilt from responsePath here; "/List" and
			// then "/List/Fields" extend the same builder.
			path.SetValue(responsePath.GetValue());
			path.Append("/List");
			SelectPath(path.GetValue());
			// ParseInt reads from the List node selected just above, so this call must stay after
			// that SelectPath.
			this.listItemCount = this.ParseInt("ItemCount");
			path.Append("/Fields");
			SelectPath(path.GetValue());
			// The previous list's fields are dropped, so GetListFields and the indexed properties
			// only ever see the current list.
			listFields.Clear();
			int count = ((ClientBase)this).GetChildCount();
			for (int index = 0; index < count; index++)
			{
				DirectoryObjectData field = new DirectoryObjectData();
				// Each field is selected by absolute 1-based position, e.g. index 0 gives
				// responsePath + "/List/Fields/[1]".
				path.SetValue(responsePath.GetValue());
				path.Append("/List/Fields/[");
				path.AppendInt(index + 1);
				path.Append("]");
				SelectPath(path.GetValue());
				// GetProperty and ReportListField read these values back through the matching
				// getters, so a change here must be mirrored there; e.g. "Name" is stored with
				// SetOwnerIdentifier and reported as the name argument via GetOwnerIdentifier.
				field.SetName(DecodeValue("ColName"));
				field.SetDescription(DecodeValue("Type"));
				field.SetOwnerIdentifier(DecodeValue("Name"));
				field.SetLoginName(DecodeValue("DisplayName"));
				field.SetEnabled(this.ParseBool("Required"));
				field.SetDomainGroup(this.ParseBool("FromBaseType"));
				field.SetHidden(this.ParseBool("ReadOnly"));
				// IsReadOnly on the stored field therefore holds the Hidden attribute, which is
				// what the ColumnHidden property returns.
				field.SetReadOnly(this.ParseBool("Hidden"));
				field.SetSiteAdmin(this.ParseBool("PrimaryKey"));
				field.SetIndex(this.ParseInt("MaxLength"));
				field.SetVersion(2);
				// The raw field XML is kept so GetCustomizationProperty can later parse its
				// Customization block without another request.
				field.SetGroupDisplayName(((ClientBase)this).GetRawXml());
				listFields.Add(field);
				// The field is added before it is reported, so the sink receives fields in the
				// same order as listFields.
				ReportListField(field.GetDescription(), field.GetOwnerIdentifier(), field.GetLoginName(), field.IsEnabled(), field.GetName());
			}
			// responsePath itself is extended here and is not used as the response root after this
			// point.
			responsePath.Append("/List/RegionalSettings");
			// Each regional value is read only when its own node exists; otherwise the 0 set at
			// the start remains.
			if (PathExists(responsePath.GetValue()))
			{
				path.SetValue(responsePath.GetValue());
				path.Append("/Language");
				if (PathExists(path.GetValue()))
				{
					SelectPath(path.GetValue());
					regionalLanguage = ((IResponseReader)this).ToInt32(((ClientBase)this).GetNodeValue());
				}
				path.SetValue(responsePath.GetValue());
				path.Append("/Locale");
				if (PathExists(path.GetValue()))
				{
					SelectPath(path.GetValue());
					this.regionalLocale = ((IResponseReader)this).ToInt32(((ClientBase)this).GetNodeValue());
				}
				path.SetValue(responsePath.GetValue());
				path.Append("/CalendarType");
				if (PathExists(path.GetValue()))
				{
					SelectPath(path.GetValue());
					regionalCalendarType = ((IResponseReader)this).ToInt32(((ClientBase)this).GetNodeValue());
				}
				path.SetValue(responsePath.GetValue());
				path.Append("/TimeZone");
				if (PathExists(path.GetValue()))
				{
					SelectPath(path.GetValue());
					regionalTimeZone = ((IResponseReader)this).ToInt32(((ClientBase)this).GetNodeValue());
				}
				path.SetValue(responsePath.GetValue());
				path.Append("/SortOrder");
				if (PathExists(path.GetValue()))
				{
					SelectPath(path.GetValue());
					regionalSortOrder = ((IResponseReader)this).ToInt32(((ClientBase)this).GetNodeValue());
				}
			}
			((IResponseReader)this).EndResponse();
		}
		/// <summary>
		/// Despite its name, sends GetListCollection and reports every list entry that passes the
		/// hidden filter, caching it too when StoreListsList is set.
		/// </summary>
		public new void GetSiteUrl()
		{
			PathBuilder responsePath = new PathBuilder();
			PathBuilder path = new PathBuilder();
			PathBuilder hiddenText = new PathBuilder();
			ResetSession();
			BuildSoapRequest("GetListCollection", responsePath);
			Login(ListsServicePath.GetValue());
			path.SetValue(responsePath.GetValue());
			path.Append("/Lists");
			SelectPath(path.GetValue());
			int count = ((ClientBase)this).GetChildCount();
			// Caches are cleared only while storing is on, so each stored call replaces the
			// earlier results instead of appending to them.
			if (storeListsList)
			{
				listIds.Clear();
				this.listTypes.Clear();
				this.listBaseTypes.Clear();
				listTitles.Clear();
				listDescriptions.Clear();
				listCreated.Clear();
				listModified.Clear();
				listItemCounts.Clear();
				listViewUrls.Clear();
			}
			for (int index = 0; index < count; index++)
			{
				path.SetValue(responsePath.GetValue());
				path.Append("/Lists/[");
				path.AppendInt(index + 1);
				path.Append("]");
				SelectPath(path.GetValue());
				hiddenText.SetValue(DecodeValue("Hidden"));
				// An entry passes when includeHidden is set or its Hidden text matches "false"
				// through EqualsText; every other entry is skipped without being reported.
				if (includeHidden || hiddenText.EqualsText("false"))
				{
					string id = DecodeValue("ID");
					int serverTemplate = this.ParseInt("ServerTemplate");
					int baseType = this.ParseInt("BaseType");
					string title = DecodeValue("Title");
					string description = DecodeValue("Description");
					string created = DecodeValue("Created");
					string modified = DecodeValue("Modified");
					int itemCount = this.ParseInt("ItemCount");
					string viewUrl = DecodeValue("DefaultViewUrl");
					// rawEntry holds this entry's XML only while ReportList runs and is cleared
					// right after it.
					rawEntry.SetValue(((ClientBase)this).GetRawXml());
					this.ReportList(id, serverTemplate, baseType, title, description, created, modified, itemCount, viewUrl);
					rawEntry.Clear();
					// All nine columns are appended together, which keeps their indexes aligned
					// for the Lists properties.
					if (storeListsList)
					{
						listIds.AddString(id);
						this.listTypes.AddInt(serverTemplate);
						this.listBaseTypes.AddInt(baseType);
						listTitles.AddString(title);
						listDescriptions.AddString(description);
						listCreated.AddString(created);
						listModified.AddString(modified);
						listItemCounts.AddInt(itemCount);
						listViewUrls.AddString(viewUrl);
					}
				}
			}
			((IResponseReader)this).EndResponse();
		}
		/// <summary>
		/// Despite its name, sends GetWebCollection to the Webs service and reports the Title and
		/// Url of each child web; nothing is cached.
		/// </summary>
		public new void IsLogging()
		{
			PathBuilder responsePath = new PathBuilder();
			PathBuilder path = new PathBuilder();
			ResetSession();
			BuildSoapRequest("GetWebCollection", responsePath);
			Login(WebsServicePath.GetValue());
			path.SetValue(responsePath.GetValue());
			path.Append("/Webs");
			SelectPath(path.GetValue());
			int count = ((ClientBase)this).GetChildCount();
			for (int index = 0; index < count; index++)
			{
				path.SetValue(responsePath.GetValue());
				path.Append("/Webs/[");
				path.AppendInt(index + 1);
				path.Append("]");
				SelectPath(path.GetValue());
				ReportWeb(DecodeValue("Title"), DecodeValue("Url"));
			}
			((IResponseReader)this).EndResponse();
		}
		/// <summary>
		/// Sends GetListTemplates to the Webs service path and reports each template's Name,
		/// DisplayName, Type and Description as text; nothing is cached.
		/// </summary>
		public void GetListTemplates()
		{
			PathBuilder responsePath = new PathBuilder();
			PathBuilder path = new PathBuilder();
			ResetSession();
			BuildSoapRequest("GetListTemplates", responsePath);
			Login(WebsServicePath.GetValue());
			path.SetValue(responsePath.GetValue());
			path.Append("/ListTemplates");
			SelectPath(path.GetValue());
			int count = ((ClientBase)this).GetChildCount();
			for (int index = 0; index < count; index++)
			{
				path.SetValue(responsePath.GetValue());
				path.Append("/ListTemplates/[");
				path.AppendInt(index + 1);
				path.Append("]");
				SelectPath(path.GetValue());
				ReportListTemplate(DecodeValue("Name"), DecodeValue("DisplayName"), DecodeValue("Type"), DecodeValue("Description"));
			}
			((IResponseReader)this).EndResponse();
		}
		/// <summary>
		/// Changes one list property by sending a single-attribute List element, with newFields,
		/// updateFields, deleteFields and listVersion sent empty.
		/// </summary>
		public void UpdateList(string listName, string propertyName, string propertyValue)
		{
			PathBuilder responsePath = new PathBuilder();
			PathBuilder properties = new PathBuilder();
			ResetSession();
			BuildSoapRequest("UpdateList", responsePath);
			this.AddEscapedField("listName", listName);
			properties.Append("<List ");
			properties.Append(propertyName);
			properties.Append("=\"");
			properties.AppendEscaped(propertyValue);
			properties.Append("\" />");
			// listProperties is added unescaped because it is an XML element; only the value
			// inside the attribute is escaped, and propertyName is inserted as given. For name
			// "Title" and value a&b the element is <List Title="a&amp;b" />.
			AddField("listProperties", properties.GetValue());
			this.AddEscapedField("newFields", "");
			this.AddEscapedField("updateFields", "");
			this.AddEscapedField("deleteFields", "");
			this.AddEscapedField("listVersion", "");
			Login(ListsServicePath.GetValue());
		}
		/// <summary>
		/// Parses a field's stored raw XML and writes to result the Value of the first
		/// Customization Property whose Name matches propertyName through CompareText. result is
		/// cleared when ArrayOfProperty is absent, but left as passed when no Name matches, so
		/// callers pass a new PathBuilder.
		/// </summary>
		private void GetCustomizationProperty(DirectoryObjectData field, string propertyName, PathBuilder result)
		{
			XPathHelper reader = new XPathHelper(null, this);
			PathBuilder path = new PathBuilder();
			path.SetValue("/Field/Customization/ArrayOfProperty");
			// Lenient mode is set before LoadXml so that it applies to this parse.
			reader.SetLenient(true);
			reader.LoadXml(field.GetGroupDisplayName());
			if (!reader.HasPath(path.GetValue()))
			{
				result.Clear();
			}
			else
			{
				reader.SelectNode(path.GetValue());
				int count = reader.GetChildCount();
				path.Append("/Property");
				// baseLength marks the end of ".../Property" so Truncate can rebuild each indexed
				// path, e.g. index 2 gives
				// "/Field/Customization/ArrayOfProperty/Property[2]/Name".
				int baseLength = path.GetLength();
				int index;
				for (index = 1; index <= count; index++)
				{
					path.Truncate(baseLength);
					path.Append("[");
					path.AppendInt(index);
					path.Append("]");
					path.Append("/Name");
					reader.SelectNode(path.GetValue());
					if (CompareText(reader.GetText(), propertyName) == 0)
					{
						break;
					}
				}
				// With no match the loop leaves index at count + 1, e.g. 4 for 3 properties, so
				// this test fails and result stays as passed in.
				if (index <= count)
				{
					path.Truncate(baseLength);
					path.Append("[");
					path.AppendInt(index);
					path.Append("]");
					path.Append("/Value");
					reader.SelectNode(path.GetValue());
					result.SetValue(reader.GetText());
				}
			}
		}
		/// <summary>
		/// Returns the live collection, not a copy; a later SetSiteUrl clears and refills it under
		/// the caller.
		/// </summary>
		public ListFieldCollection GetListFields()
		{
			ListFieldCollection result = listFields;
			return result;
		}
		/// <summary>
		/// Each Report method forwards its arguments to the matching sink method, and only when an
		/// event sink exists.
		/// </summary>
		public void ReportListField(string type, string name, string displayName, bool required, string columnName)
		{
			if (eventSink != null)
			{
				eventSink.OnListField(type, name, displayName, required, columnName);
			}
		}
		public void ReportList(string id, int listType, int baseType, string title, string description, string created, string modified, int itemCount, string viewUrl)
		{
			if (eventSink != null)
			{
				eventSink.OnList(id, listType, baseType, title, description, created, modified, itemCount, viewUrl);
			}
		}
		public void ReportListTemplate(string name, string displayName, string type, string description)
		{
			if (eventSink != null)
			{
				eventSink.OnListTemplate(name, displayName, type, description);
			}
		}
		public void ReportWeb(string title, string url)
		{
			if (eventSink != null)
			{
				eventSink.OnWeb(title, url);
			}
		}
		public override void SetValue(int code, string message)
		{
			// The base class handles the value first, then the sink is notified with the same code
			// and message.
			base.SetValue(code, message);
			if (eventSink != null)
			{
				eventSink.OnValueSet(code, message);
			}
		}
		/// <summary>
		/// Serves named properties as text: a getter returns the value, while a setter updates
		/// state and falls through to return an empty string. Properties with only a getter branch
		/// ignore sets, indexed getters return an empty string for an out-of-range index instead of
		/// throwing, and unknown names go to the base class.
		/// </summary>
		protected internal override string GetProperty(CookieHeader property)
		{
			int index;
			DirectoryObjectData field;
			PathBuilder value;
			if (property.IsNamed("LibraryName"))
			{
				if (property.IsGetter())
				{
					return libraryName.GetValue();
				}
				libraryName.SetValue(property.GetText());
			}
			else if (property.IsNamed("RawEntry"))
			{
				if (property.IsGetter())
				{
					return rawEntry.GetValue();
				}
				rawEntry.SetValue(property.GetText());
			}
			else if (property.IsNamed("IncludeHidden"))
			{
				if (property.IsGetter())
				{
					return includeHidden.ToString();
				}
				includeHidden = property.GetBoolean();
			}
			else if (property.IsNamed("ColumnHidden"))
			{
				// ColumnHidden is the one indexed property whose setter checks bounds and throws,
				// with code 912 for an index outside listFields; a getter with such an index
				// returns an empty string.
				index = property.GetIndex();
				if (!(index >= 0 && index < listFields.GetCount()))
				{
					if (property.IsGetter())
					{
						return "";
					}
					throw new ClientException(912, "Index out of bounds.");
				}
				field = (DirectoryObjectData)listFields.GetItem(index);
				if (property.IsGetter())
				{
					return field.IsReadOnly().ToString();
				}
				// The setter stores the flag through SetForced and then returns an empty string.
				field.SetForced(property.GetBoolean());
				return "";
			}
			else if (property.IsNamed("ListFields.SspId"))
			{
				// SspId and TermSetId are read from the field's Customization properties, and the
				// raw XML is parsed again on every call.
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < listFields.GetCount()))
					{
						return "";
					}
					field = (DirectoryObjectData)listFields.GetItem(index);
					value = new PathBuilder();
					GetCustomizationProperty(field, "SspId", value);
					return value.GetValue();
				}
			}
			else if (property.IsNamed("ListFields.TermSetId"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < listFields.GetCount()))
					{
						return "";
					}
					field = (DirectoryObjectData)listFields.GetItem(index);
					value = new PathBuilder();
					GetCustomizationProperty(field, "TermSetId", value);
					return value.GetValue();
				}
			}
			else if (property.IsNamed("ListFields.AnchorId"))
			{
				// AnchorId is looked up the same way on every access, get or set alike.
				index = property.GetIndex();
				if (!(index >= 0 && index < listFields.GetCount()))
				{
					return "";
				}
				field = (DirectoryObjectData)listFields.GetItem(index);
				value = new PathBuilder();
				GetCustomizationProperty(field, "AnchorId", value);
				return value.GetValue();
			}
			else if (property.IsNamed("ListItemCount"))
			{
				// ListItemCount and the ListRegional values are read-only views of what the last
				// SetSiteUrl stored.
				if (property.IsGetter())
				{
					return this.listItemCount.ToString();
				}
			}
			else if (property.IsNamed("ListRegionalLanguage"))
			{
				if (property.IsGetter())
				{
					return regionalLanguage.ToString();
				}
			}
			else if (property.IsNamed("ListRegionalLocale"))
			{
				if (property.IsGetter())
				{
					return this.regionalLocale.ToString();
				}
			}
			else if (property.IsNamed("ListRegionalCalendarType"))
			{
				if (property.IsGetter())
				{
					return regionalCalendarType.ToString();
				}
			}
			else if (property.IsNamed("ListRegionalTimeZone"))
			{
				if (property.IsGetter())
				{
					return regionalTimeZone.ToString();
				}
			}
			else if (property.IsNamed("ListRegionalSortOrder"))
			{
				if (property.IsGetter())
				{
					return regionalSortOrder.ToString();
				}
			}
			else if (property.IsNamed("StoreListsList"))
			{
				if (property.IsGetter())
				{
					return storeListsList.ToString();
				}
				storeListsList = property.GetBoolean();
			}
			else if (property.IsNamed("ListsCount"))
			{
				// The length of listIds, which matches every other list column because GetSiteUrl
				// appends to all of them together.
				if (property.IsGetter())
				{
					return listIds.GetCount().ToString();
				}
			}
			else if (property.IsNamed("ListsId"))
			{
				// ListsId through ListsViewURL each return one entry of the cached collection at
				// the given index, with integers formatted by ToString, so an item count of 42 is
				// returned as "42".
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < listIds.GetCount()))
					{
						return "";
					}
					return listIds.GetString(index);
				}
			}
			else if (property.IsNamed("ListsListType"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < this.listTypes.GetCount()))
					{
						return "";
					}
					return this.listTypes.GetInt(index).ToString();
				}
			}
			else if (property.IsNamed("ListsListBaseType"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < this.listBaseTypes.GetCount()))
					{
						return "";
					}
					return this.listBaseTypes.GetInt(index).ToString();
				}
			}
			else if (property.IsNamed("ListsTitle"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < listTitles.GetCount()))
					{
						return "";
					}
					return listTitles.GetString(index);
				}
			}
			else if (property.IsNamed("ListsDescription"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < listDescriptions.GetCount()))
					{
						return "";
					}
					return listDescriptions.GetString(index);
				}
			}
			else if (property.IsNamed("ListsCreated"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < listCreated.GetCount()))
					{
						return "";
					}
					return listCreated.GetString(index);
				}
			}
			else if (property.IsNamed("ListsModified"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < listModified.GetCount()))
					{
						return "";
					}
					return listModified.GetString(index);
				}
			}
			else if (property.IsNamed("ListsItemCount"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < listItemCounts.GetCount()))
					{
						return "";
					}
					return listItemCounts.GetInt(index).ToString();
				}
			}
			else if (property.IsNamed("ListsViewURL"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < listViewUrls.GetCount()))
					{
						return "";
					}
					return listViewUrls.GetString(index);
				}
			}
			else if (property.IsNamed("StoreLibraryList"))
			{
				// StoreLibraryList and the Library properties read their own cache columns, which
				// ClearState empties; LibraryCount is the length of libraryTitles.
				if (property.IsGetter())
				{
					return storeLibraryList.ToString();
				}
				storeLibraryList = property.GetBoolean();
			}
			else if (property.IsNamed("LibraryCount"))
			{
				if (property.IsGetter())
				{
					return this.libraryTitles.GetCount().ToString();
				}
			}
			else if (property.IsNamed("LibraryTitle"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < this.libraryTitles.GetCount()))
					{
						return "";
					}
					return this.libraryTitles.GetString(index);
				}
			}
			else if (property.IsNamed("LibraryDescription"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < libraryDescriptions.GetCount()))
					{
						return "";
					}
					return libraryDescriptions.GetString(index);
				}
			}
			else if (property.IsNamed("LibraryCreated"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < this.libraryCreated.GetCount()))
					{
						return "";
					}
					return this.libraryCreated.GetString(index);
				}
			}
			else if (property.IsNamed("LibraryModified"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < libraryModified.GetCount()))
					{
						return "";
					}
					return libraryModified.GetString(index);
				}
			}
			else if (property.IsNamed("LibraryItemCount"))
			{
				if (property.IsGetter())
				{
					index = property.GetIndex();
					if (!(index >= 0 && index < libraryItemCounts.GetCount()))
					{
						return "";
					}
					return libraryItemCounts.GetInt(index).ToString();
				}
			}
			else
			{
				return base.GetProperty(property);
			}
			// Reached after any setter branch, and when a getter-only property receives a set.
			return "";
		}
	}
	/// <summary>
	/// Holds one field definition's names, type, default value and description as PathBuilder text,
	/// plus required and hidden flags that start false.
	/// </summary>
	internal sealed class FieldSettings
	{
		private bool required;
		private bool hidden;
		private PathBuilder columnName = new PathBuilder();
		private PathBuilder internalName = new PathBuilder();
		private PathBuilder typeName = new PathBuilder();
		private PathBuilder displayName = new PathBuilder();
		private PathBuilder defaultValue = new PathBuilder();
		private PathBuilder description = new PathBuilder();
		public FieldSettings()
		{
			required = false;
			this.hidden = false;
		}
		public string GetColumnName()
		{
			string result = columnName.GetValue();
			return result;
		}
		public string GetInternalName()
		{
			string result = this.internalName.GetValue();
			return result;
		}
		public string GetTypeName()
		{
			string result = typeName.GetValue();
			return result;
		}
		public string GetDisplayName()
		{
			string result = displayName.GetValue();
			return result;
		}
		public string GetDefaultValue()
		{
			string result = defaultValue.GetValue();
			return result;
		}
		public string GetDescription()
		{
			string result = description.GetValue();
			return result;
		}
		public bool IsRequired()
		{
			bool result = required;
			return result;
		}
		public bool IsHidden()
		{
			bool result = this.hidden;
			return result;
		}
		public void SetColumnName(string value)
		{
			columnName.SetValue(value);
		}
		public void SetInternalName(string value)
		{
			this.internalName.SetValue(value);
		}
		public void SetTypeName(string value)
		{
			typeName.SetValue(value);
		}
		public void SetDisplayName(string value)
		{
			displayName.SetValue(value);
		}
		public void SetDefaultValue(string value)
		{
			defaultValue.SetValue(value);
		}
		public void SetDescription(string value)
		{
			description.SetValue(value);
		}
		public void SetRequired(bool value)
		{
			required = value;
		}
		public void SetHidden(bool value)
		{
			this.hidden = value;
		}
	}
	/// <summary>
	/// Holds one list's id, title, description, view URL and list URL as PathBuilder text, plus an
	/// item index that starts at 0.
	/// </summary>
	internal sealed class ListSummary
	{
		private int itemIndex = 0;
		private PathBuilder listId = new PathBuilder();
		private PathBuilder listTitle = new PathBuilder();
		private PathBuilder listDescription = new PathBuilder();
		private PathBuilder listViewUrl = new PathBuilder();
		private PathBuilder listUrl = new PathBuilder();
		public ListSummary()
		{
			itemIndex = 0;
		}
		public string GetListId()
		{
			string result = listId.GetValue();
			return result;
		}
		public string GetListTitle()
		{
			string result = this.listTitle.GetValue();
			return result;
		}
		public string GetListDescription()
		{
			string result = this.listDescription.GetValue();
			return result;
		}
		public string GetListViewUrl()
		{
			string result = listViewUrl.GetValue();
			return result;
		}
		public string GetListUrl()
		{
			string result = listUrl.GetValue();
			return result;
		}
		public int GetItemIndex()
		{
			int result = itemIndex;
			return result;
		}
		public void SetListId(string value)
		{
			listId.SetValue(value);
		}
		public void SetListTitle(string value)
		{
			this.listTitle.SetValue(value);
		}
		public void SetListDescription(string value)
		{
			this.listDescription.SetValue(value);
		}
		public void SetListViewUrl(string value)
		{
			listViewUrl.SetValue(value);
		}
		public void SetListUrl(string value)
		{
			listUrl.SetValue(value);
		}
		public void SetItemIndex(int value)
		{
			itemIndex = value;
		}
	}
}
