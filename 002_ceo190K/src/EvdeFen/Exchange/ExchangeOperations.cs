using System;
using System.Collections.Generic;
using System.Text;
using EvdeFen.Sql;

namespace ceo190K
{
	// Represents the base operation in order to implement MIROREL features in a generic manner.
	internal class ExchangeBaseOperation : ExchangeProcedureBase, IOperation, IItemSink
	{
		private OperationContext _oRequest;

		// Factory-method for creating a Exchange operation class.
		// 'sOperation' must be one of the supported Exchange operation names.
		public static IOperation GetOperation(string sOperation)
		{
			IOperation oRet = null;

			if (sOperation.Equals("ewsSendItem"))
			{
				oRet = new ExchangeSendItem();
			}
			else if (sOperation.Equals("ewsMoveItem"))
			{
				oRet = new MoveItemOperation();
			}
			else if (sOperation.Equals("ewsCreateFolder"))
			{
				oRet = new CreateFolderOperation();
			}
			else if (sOperation.Equals("ewsUpdateFolder"))
			{
				oRet = new ExchangeUpdateFolder();
			}
			else if (sOperation.Equals("ewsDeleteFolder"))
			{
				oRet = new DeleteFolderOperation();
			}
			else if (sOperation.Equals("ewsGetFolder"))
			{
				oRet = new GetFolderOperation();
			}
			else if (sOperation.Equals("ewsGetUserOofSettings"))
			{
				oRet = new GetUserOofSettingsOperation();
			}
			else if (sOperation.Equals("ewsGetAttachment"))
			{
				oRet = new GetAttachmentOperation();
			}
			else
			{
				// Any name outside the mapped set fails here instead of returning null, so every
				// operation name must be added to this chain.
				throw new OperationException("operation", "The operation [" + sOperation + "] has not been mapped.");
			}

			return oRet;
		}

		// Gathers all inputs for the Exchange operation...
		public void Run(OperationContext req)
		{
			_oRequest = req;
			// Inputs are validated before reading the operation name, because everything below
			// depends on the request attributes.
			Initialize(_oRequest, true);

			string sOperation = _oRequest.GetInput("operationname");

			ConfigureOperation(sOperation);

			Input.SetAttribute("url", _oRequest.GetInput("server"));

			// Rows from an earlier call are cleared so one handler instance does not return stale
			// results.
			Responses.Clear();

			req.Run(GetOperation(sOperation), Input, this);
		}

		// Configures all inputs for the Exchange request.
		private void ConfigureOperation(string sOperation)
		{
            
			// Only the folder and attendee-related operations need extra inputs here; send and
			// move items go out with the common inputs alone.
			if (sOperation.Equals("ewsCreateFolder"))
			{
				OperationItem oHelper = _oRequest.NewItem();
				oHelper.SetAttribute("query:table", base.Table);
				oHelper.SetAttribute("connectionobject", Connection.GetConnectionProperty("connectionobject"));
				ColumnInfo[] colInfo = Columns.A();

				Input.SetAttribute("url", _oRequest.GetInput("server"));
				Input.SetAttribute("foldername", base.Table);

				string sUpdates = Restriction.GetColumnValues();
				if (AL.IsNullOrEmpty(sUpdates))
				{
					throw new OperationException("ExchangeError", "You must specify column(s) to update");
				}

				// The column list comes back as "names|values", each half comma-separated, so name
				// i pairs with value i; e.g. "a,b|1,2" sets a=1 and b=2.
				string[] sNamesArray = AL.Split(AL.Split(sUpdates, false, "|")[0], false, ",");
				string[] sValuesArray = AL.Split(AL.Split(sUpdates, false, "|")[1], false, ",");

				// Add any field names and values being changed to the InfoSet
				foreach (ColumnInfo c in colInfo)
				{
					// Only columns both defined on the table and named in the statement are passed
					// on; unknown names in the statement are ignored.
					int fieldindex = IndexOfName(sNamesArray, c.GetColumnName());
					if (fieldindex > -1)
					{
						string fieldotherxpath = c.GetExtraInfo("other:XPath");
						// If there's no specific xpath, use the default one built from the table and the field name
						fieldotherxpath = AL.IsNullOrEmpty(fieldotherxpath) ? ExchangeProcedureBase.ItemsPath(base.Table) + @"/" + sNamesArray[fieldindex] : fieldotherxpath;
						// The trailing '#' keys are appended once per matching column, building
						// parallel lists that the request walks in step.
						Input.SetAttribute("fieldotherxpath#", fieldotherxpath);
						Input.SetAttribute("fieldotherindex#", AL.DefaultIfEmpty(c.GetExtraInfo("other:FieldIndex"), ""));
						Input.SetAttribute("fieldname#", sNamesArray[fieldindex]);
						Input.SetAttribute("fieldvalue#", sValuesArray[fieldindex]);
					}
				}
			}
			else if (sOperation.Equals("ewsUpdateFolder"))
			{
				OperationItem oHelper = _oRequest.NewItem();
				oHelper.SetAttribute("query:table", base.Table);
				oHelper.SetAttribute("connectionobject", Connection.GetConnectionProperty("connectionobject"));
				ColumnInfo[] colInfo = Columns.A();

				// The required values for updating an Exchange folder
				Input.SetAttribute("url", _oRequest.GetInput("server"));
				Input.SetAttribute("foldername", base.Table.ToLower());
				string folderId = _oRequest.GetInput("FolderId");
				Input.SetAttribute("folderid", folderId);
				// A change key given in the statement wins; otherwise the current one is looked up
				// so the update can still be sent.
				string folderchangekey = Restriction.GetFolderChangeKey();
				if (AL.IsNullOrEmpty(folderchangekey))
				{
					folderchangekey = GetFolderChangeKey(base.Table, folderId);
				}
				Input.SetAttribute("folderchangekey", folderchangekey);

				string sUpdates = Restriction.GetUpdateValues();
				if (AL.IsNullOrEmpty(sUpdates))
				{
					throw new OperationException("ExchangeError", "You must specify column(s) to update");
				}
				
				string[] sNamesArray = AL.Split(AL.Split(sUpdates, false, "|")[0], false, ",");
				string[] sValuesArray = AL.Split(AL.Split(sUpdates, false, "|")[1], false, ",");

				// Add any field names and values being changed to the InfoSet
				foreach (ColumnInfo c in colInfo)
				{
					int fieldindex = IndexOfName(sNamesArray, c.GetColumnName());
					if (fieldindex > -1)
					{
						string fieldotherxpath = c.GetExtraInfo("other:XPath");
						// If there's no specific xpath, use the default one built from the table and the field name
						fieldotherxpath = AL.IsNullOrEmpty(fieldotherxpath) ? ExchangeProcedureBase.ItemsPath(base.Table) + @"/" + sNamesArray[fieldindex] : fieldotherxpath;
						Input.SetAttribute("fieldotherxpath#", fieldotherxpath);
						Input.SetAttribute("fieldotherindex#", AL.DefaultIfEmpty(c.GetExtraInfo("other:FieldIndex"), ""));
						Input.SetAttribute("fieldotheruri#", c.GetExtraInfo("other:FieldURI"));
						Input.SetAttribute("fieldname#", sNamesArray[fieldindex]);
						Input.SetAttribute("fieldvalue#", sValuesArray[fieldindex]);
					}
				}
			}
			else if (sOperation.Equals("ewsDeleteFolder"))
			{
				// The required values for deleting a folder
				Input.SetAttribute("url", _oRequest.GetInput("server"));
				Input.SetAttribute("foldername", base.Table.ToLower());
				Input.SetAttribute("parentfoldername", Restriction.GetParentFolderIds());
				Input.SetAttribute("folderid", _oRequest.GetInput("FolderId"));
				string folderchangekey = Restriction.GetFolderChangeKey();
				if (AL.IsNullOrEmpty(folderchangekey))
				{
					folderchangekey = GetFolderChangeKey(base.Table, _oRequest.GetInput("FolderId"));
				}
				Input.SetAttribute("folderchangekey", folderchangekey);
			}
			else if (sOperation.Equals("ewsGetUserOofSettings"))
			{
				Input.SetAttribute("OofUser", _oRequest.GetInput("User"));
				Input.SetAttribute("ImpersonationUser", _oRequest.GetInput("ImpersonationUser"));
			}
			else if (sOperation.Equals("ewsGetAttachment"))
			{
				Input.SetAttribute("AttachmentIds", _oRequest.GetInput("AttachmentIds"));
				Input.SetAttribute("IncludeMimeContent", _oRequest.GetInput("IncludeMimeContent"));
				Input.SetAttribute("BodyType", _oRequest.GetInput("BodyType"));
			}
            
		}

		// Returns a description of this procedure...
		public string Describe()
		{
			StringBuilder sb = new StringBuilder();

			sb.Append("<mirorel:info                     desc='Executes on of many operations against an Exchange Server.'>");
			sb.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
			sb.Append("<output name='*'              desc='Outputs may vary for various operations.' />");
			sb.Append("</mirorel:info>");

			return sb.ToString();
		}

		// Exchange operation callback...
		public void Receive(OperationItem oOutput)
		{
			string key;

			// Only outputs prefixed "ews:" are copied back, with the four-character prefix cut
			// off; empty values are skipped so they do not overwrite request values.
			string[] vals = oOutput.NamesMatching("ews:*");

			for (int i = 0; i < vals.Length; i++)
			{
				key = vals[i];
				if (AL.IsNullOrEmpty(oOutput.GetAttribute(key)) == false)
				{
					_oRequest.SetOutput(StringHelpers.Substring(key, 4), oOutput.GetAttribute(key));
				}
			}
			
			// The request is completed only after every output has been copied to it.
			_oRequest.Publish();
		}
           

	} // end class

	// Adds attendees to a calendar item or updates existing ones.
	internal class OperationEWSAddAttendee : ExchangeProcedureBase, IOperation, IItemSink
	{
		private OperationContext _oRequest;

        public string Describe()
        {
			string sRet = null;

			return sRet;
		}
        // Gathers all inputs for the operation...
        public void Run(OperationContext req)
		{
			_oRequest = req;
			Initialize(_oRequest, true);

			if (AL.IsNullOrEmpty(Input.GetAttribute("emailaddress")))
			{
				throw new OperationException("401", "The email address must be specified.");
			}

			if (AL.IsNullOrEmpty(Input.GetAttribute("itemid")))
			{
				throw new OperationException("401", "ItemId must be specified.");
			}

			if (AL.IsNullOrEmpty(Input.GetAttribute("sendmeetinginvitations")) == false)
			{
				string param = Input.GetAttribute("sendmeetinginvitations").ToLower();
				if (!(param.Equals("sendtonone") || param.Equals("sendonlytoall") || param.Equals("sendtoallandsavecopy") || param.Equals("sendonlytochanged")))
				{
					throw new OperationException("ExchangeError", "SendMeetingInvitations must be one of 'SendToNone', 'SendOnlyToAll', 'SendToAllAndSaveCopy', 'SendOnlyToChanged'.");
				}
			}
			
			OperationItem oHelper = _oRequest.NewItem();
            oHelper.SetAttribute("query:table", base.Table);
            oHelper.SetAttribute("connectionobject", Connection.GetConnectionProperty("connectionobject"));
			Input.SetAttribute("url", _oRequest.GetInput("server"));
			// The attendee tables hold calendar items; GetItem and UpdateItem tell required from
			// optional attendees by the table name.
			Input.SetAttribute("foldername", "calendar");
			Input.SetAttribute("tablename", base.Table);
			Input.SetAttribute("itemid", _oRequest.GetInput("ItemId"));
			Input.SetAttribute("isAttendeesTable", "true");

			// The current attendee list is read first so that the write sends the full list,
			// keeping attendees the statement does not touch.
			_aAttendees = GetAttendees();

			// Handle inserts differently
			if (Query.GetStatementType() == StatementType.INSERT)
			{
				// An insert appends without checking for an existing entry with the same address,
				// so a repeated insert adds a duplicate.
				_aAttendees.Add(new ctAttendee(Input.GetAttribute("name"), Input.GetAttribute("emailaddress")));
			}
			else
			{
				bool found = false;
                string newEmailAddress = "";

                // If the statement sets the emailaddress column, use that value as the attendee's new email address
                foreach (SqlColumn column in Query.GetStatement().GetColumns())
                {
                    if (StringHelpers.EqualsIgnoreCase(column.GetColumnName(), "emailaddress"))
                    {
                        newEmailAddress = column.GetValueExpr().Evaluate().GetOriginalValue().ToString();
                    }
                }
				foreach (ctAttendee a in _aAttendees)
				{
					// If this attendee is already in the list 
					if (StringHelpers.EqualsIgnoreCase(Input.GetAttribute("emailaddress"), a.GetOriginalEmailAddress()))
					{
						found = true;
						// Update the name
						a.SetName(Input.GetAttribute("name"));
						// Update the email address, if specified
                        if (!StringHelpers.EqualsIgnoreCase(newEmailAddress, ""))
                        {
                            a.SetEmailAddress(newEmailAddress);
                        }
					}
				}

				// It wasn't a new attendee and they don't exist already...
				if (found == false)
				{
					throw new OperationException("404", "The attendee with the specified email, does not exist.");
				}
			}

			// The count and indexed name and address values let the request template repeat one
			// attendee block per entry.
			Input.SetAttribute("totalattendees", Convert.ToString(_aAttendees.Size()));

			// Set the args for each of the attendees which is then looped through in the request template
			for (int i = 0; i < _aAttendees.Size(); i++)
			{
				Input.ReplaceAttribute("name#" + (i + 1), _aAttendees.Get(i).GetName());
				Input.ReplaceAttribute("emailaddress#" + (i + 1), _aAttendees.Get(i).GetEmailAddress());
			}

            _oRequest.Run(new UpdateItemOperation(), Input, this);
		}

        public void Receive(OperationItem result)
		{
			_oRequest.SetOutput("@affectedrows", "1");

			_oRequest.Publish();
		}

		//Gets a list of current attendees using the API's Get method
		private SimpleList<ctAttendee> GetAttendees()
		{
			// Pick the attendee list that belongs to the table
			string attendeeType = StringHelpers.EqualsIgnoreCase(base.Table, "Calendar_RequiredAttendees") ? "RequiredAttendees" : "OptionalAttendees";
			SimpleList<ctAttendee> l = new SimpleList<ctAttendee>();
            // Grab all current attendees... a little convoluted, but if we're updating something else and not the attendees, we need to know which were there before
            OperationItem oHelper = _oRequest.NewItem();
            GetItemOperation op = new GetItemOperation();
			AL.CopyAttributes(oHelper, Input, false);
			OperationItem[] resInfoSet = _oRequest.RunAndCollect(op, Input);
			string response = resInfoSet[0].GetAttribute("response");
			XmlItemReader p = new XmlItemReader(_oRequest);
			// The same XPath marks both the rows and the source, so each Mailbox element becomes
			// one row with its name and email address.
			p.SetMappings(null, "/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage/Items/CalendarItem/" + attendeeType + "/Attendee/Mailbox", true);
			p.Parse(response);
			SimpleList<OperationItem> rows = p.Items();

			// Loop through them and stuff them into our new List
			foreach (OperationItem t in rows)
            {
				l.Add(new ctAttendee(t.GetAttribute("name"), t.GetAttribute("emailaddress")));
			}
			
			return l;
		} 

		private SimpleList<ctAttendee> _aAttendees = new SimpleList<ctAttendee>();

		//This will just be a class for holding attendee data while we're in the middle of the operation. Strictly internal use.
		private sealed class ctAttendee
		{
			string _name;
			string _emailAddress;
			string _originalEmailAddress;

			public ctAttendee(string name, string emailAddress)
			{
				_name = name;
				_emailAddress = emailAddress;
				_originalEmailAddress = emailAddress;
			}

			public void SetName(string name)
			{
				_name = name;
			}

			public void SetEmailAddress(string emailAddress)
			{
				_emailAddress = emailAddress;
			}

			public string GetName()
			{
				return _name;
			}

			public string GetEmailAddress()
			{
				return _emailAddress;
			}

			public string GetOriginalEmailAddress()
			{
				return _originalEmailAddress;
			}
		}
	} // end class

} // end namespace
