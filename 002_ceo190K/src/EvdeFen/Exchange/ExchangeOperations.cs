using System;
using System.Collections.Generic;
using System.Text;
using EvdeFen.Sql;

namespace EvdeFen.Exchange
{
	// Represents the base operation in order to implement MIROREL features in a generic manner.
	internal class ExchangeBaseOperation : BaseOperation, MirorelOperation, IwsaCallback
	{
		private IDataRequest _oRequest;

		// Factory-method for creating a Exchange operation class.
		// 'sOperation' must be one of the supported Exchange operation names.
		public static MirorelOperation GetOperation(string sOperation)
		{
			MirorelOperation oRet = null;

			if (sOperation.Equals("ewsSendItem"))
			{
				oRet = new OperationEWSSendItem();
			}
			else if (sOperation.Equals("ewsMoveItem"))
			{
				oRet = new OperationEWSMoveItem();
			}
			else if (sOperation.Equals("ewsCreateFolder"))
			{
				oRet = new OperationEWSCreateFolder();
			}
			else if (sOperation.Equals("ewsUpdateFolder"))
			{
				oRet = new OperationEWSUpdateFolder();
			}
			else if (sOperation.Equals("ewsDeleteFolder"))
			{
				oRet = new OperationEWSDeleteFolder();
			}
			else if (sOperation.Equals("ewsGetFolder"))
			{
				oRet = new OperationEWSGetFolder();
			}
			else if (sOperation.Equals("ewsGetUserOofSettings"))
			{
				oRet = new OperationEWSGetUserOofSettings();
			}
			else if (sOperation.Equals("ewsGetAttachment"))
			{
				oRet = new OperationEWSGetAttachment();
			}
			else
			{
				// Any name outside the mapped set fails here instead of returning null, so every
				// operation name must be added to this chain.
				throw new MirorelException("operation", "The operation [" + sOperation + "] has not been mapped.");
			}

			return oRet;
		}

		// Gathers all inputs for the Exchange operation...
		public void Handle(IDataRequest req)
		{
			_oRequest = req;
			// Inputs are validated before reading the operation name, because everything below
			// depends on the request attributes.
			ValidateInputs(_oRequest, true);

			string sOperation = _oRequest.GetAttribute("operationname");

			ConfigureOperation(sOperation);

			_oArgs.PutValue("url", _oRequest.GetAttribute("server"));

			// Rows from an earlier call are cleared so one handler instance does not return stale
			// results.
			_aRows.Clear();

			req.ExecuteRequest(GetOperation(sOperation), _oArgs, this);
		}

		// Configures all inputs for the Exchange request.
		private void ConfigureOperation(string sOperation)
		{
            
			// Only the folder and attendee-related operations need extra inputs here; send and
			// move items go out with the common inputs alone.
			if (sOperation.Equals("ewsCreateFolder"))
			{
				InfoSet oHelper = _oRequest.GetFieldHelper();
				oHelper.PutValue("query:table", _sTable);
				oHelper.PutValue("connectionobject", Connection.GetConnectionProperty("connectionobject"));
				ColumnInfo[] colInfo = Normalizer.GetColumnInfo(_oRequest, _sTable);

				_oArgs.PutValue("url", _oRequest.GetAttribute("server"));
				_oArgs.PutValue("foldername", _sTable);

				string sUpdates = Update.Columns();
				if (StringUtility.IsEmpty(sUpdates))
				{
					throw new MirorelException("ExchangeError", "You must specify column(s) to update");
				}

				// The column list comes back as "names|values", each half comma-separated, so name
				// i pairs with value i; e.g. "a,b|1,2" sets a=1 and b=2.
				string[] sNamesArray = StringUtility.Split(StringUtility.Split(sUpdates, false, "|")[0], false, ",");
				string[] sValuesArray = StringUtility.Split(StringUtility.Split(sUpdates, false, "|")[1], false, ",");

				// Add any field names and values being changed to the InfoSet
				foreach (ColumnInfo c in colInfo)
				{
					// Only columns both defined on the table and named in the statement are passed
					// on; unknown names in the statement are ignored.
					int fieldindex = FindString(sNamesArray, c.GetColumnName());
					if (fieldindex > -1)
					{
						string fieldotherxpath = c.GetExtraInfo("other:XPath");
						// If there's no specific xpath, use the default one built from the table and the field name
						fieldotherxpath = StringUtility.IsEmpty(fieldotherxpath) ? GetXpathStart(_sTable) + @"/" + sNamesArray[fieldindex] : fieldotherxpath;
						// The trailing '#' keys are appended once per matching column, building
						// parallel lists that the request walks in step.
						_oArgs.PutValue("fieldotherxpath#", fieldotherxpath);
						_oArgs.PutValue("fieldotherindex#", StringUtility.Coalesce(c.GetExtraInfo("other:FieldIndex"), ""));
						_oArgs.PutValue("fieldname#", sNamesArray[fieldindex]);
						_oArgs.PutValue("fieldvalue#", sValuesArray[fieldindex]);
					}
				}
			}
			else if (sOperation.Equals("ewsUpdateFolder"))
			{
				InfoSet oHelper = _oRequest.GetFieldHelper();
				oHelper.PutValue("query:table", _sTable);
				oHelper.PutValue("connectionobject", Connection.GetConnectionProperty("connectionobject"));
				ColumnInfo[] colInfo = Normalizer.GetColumnInfo(_oRequest, _sTable);

				// The required values for updating an Exchange folder
				_oArgs.PutValue("url", _oRequest.GetAttribute("server"));
				_oArgs.PutValue("foldername", _sTable.ToLower());
				string folderId = _oRequest.GetAttribute("FolderId");
				_oArgs.PutValue("folderid", folderId);
				// A change key given in the statement wins; otherwise the current one is looked up
				// so the update can still be sent.
				string folderchangekey = Update.GetUpdateValue();
				if (StringUtility.IsEmpty(folderchangekey))
				{
					folderchangekey = GetFolderChangeKey(_sTable, folderId);
				}
				_oArgs.PutValue("folderchangekey", folderchangekey);

				string sUpdates = Update.Fields();
				if (StringUtility.IsEmpty(sUpdates))
				{
					throw new MirorelException("ExchangeError", "You must specify column(s) to update");
				}
				
				string[] sNamesArray = StringUtility.Split(StringUtility.Split(sUpdates, false, "|")[0], false, ",");
				string[] sValuesArray = StringUtility.Split(StringUtility.Split(sUpdates, false, "|")[1], false, ",");

				// Add any field names and values being changed to the InfoSet
				foreach (ColumnInfo c in colInfo)
				{
					int fieldindex = FindString(sNamesArray, c.GetColumnName());
					if (fieldindex > -1)
					{
						string fieldotherxpath = c.GetExtraInfo("other:XPath");
						// If there's no specific xpath, use the default one built from the table and the field name
						fieldotherxpath = StringUtility.IsEmpty(fieldotherxpath) ? GetXpathStart(_sTable) + @"/" + sNamesArray[fieldindex] : fieldotherxpath;
						_oArgs.PutValue("fieldotherxpath#", fieldotherxpath);
						_oArgs.PutValue("fieldotherindex#", StringUtility.Coalesce(c.GetExtraInfo("other:FieldIndex"), ""));
						_oArgs.PutValue("fieldotheruri#", c.GetExtraInfo("other:FieldURI"));
						_oArgs.PutValue("fieldname#", sNamesArray[fieldindex]);
						_oArgs.PutValue("fieldvalue#", sValuesArray[fieldindex]);
					}
				}
			}
			else if (sOperation.Equals("ewsDeleteFolder"))
			{
				// The required values for deleting a folder
				_oArgs.PutValue("url", _oRequest.GetAttribute("server"));
				_oArgs.PutValue("foldername", _sTable.ToLower());
				_oArgs.PutValue("parentfoldername", Update.GetKeyValue());
				_oArgs.PutValue("folderid", _oRequest.GetAttribute("FolderId"));
				string folderchangekey = Update.GetUpdateValue();
				if (StringUtility.IsEmpty(folderchangekey))
				{
					folderchangekey = GetFolderChangeKey(_sTable, _oRequest.GetAttribute("FolderId"));
				}
				_oArgs.PutValue("folderchangekey", folderchangekey);
			}
			else if (sOperation.Equals("ewsGetUserOofSettings"))
			{
				_oArgs.PutValue("OofUser", _oRequest.GetAttribute("User"));
				_oArgs.PutValue("ImpersonationUser", _oRequest.GetAttribute("ImpersonationUser"));
			}
			else if (sOperation.Equals("ewsGetAttachment"))
			{
				_oArgs.PutValue("AttachmentIds", _oRequest.GetAttribute("AttachmentIds"));
				_oArgs.PutValue("IncludeMimeContent", _oRequest.GetAttribute("IncludeMimeContent"));
				_oArgs.PutValue("BodyType", _oRequest.GetAttribute("BodyType"));
			}
            
		}

		// Returns a description of this procedure...
		public string GetDescription()
		{
			StringBuilder sb = new StringBuilder();

			sb.Append("<mirorel:info                     desc='Executes on of many operations against an Exchange Server.'>");
			sb.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
			sb.Append("<output name='*'              desc='Outputs may vary for various operations.' />");
			sb.Append("</mirorel:info>");

			return sb.ToString();
		}

		// Exchange operation callback...
		public void OnInvokeReturned(InfoSet oOutput)
		{
			string key;

			// Only outputs prefixed "ews:" are copied back, with the four-character prefix cut
			// off; empty values are skipped so they do not overwrite request values.
			string[] vals = oOutput.GetNames("ews:*");

			for (int i = 0; i < vals.Length; i++)
			{
				key = vals[i];
				if (StringUtility.IsEmpty(oOutput.GetValue(key)) == false)
				{
					_oRequest.SetValue(SLString.Substring(key, 4), oOutput.GetValue(key));
				}
			}
			
			// The request is completed only after every output has been copied to it.
			_oRequest.CompleteRequest();
		}
           

	} // end class

	// Adds attendees to a calendar item or updates existing ones.
	internal class OperationEWSAddAttendee : BaseOperation, MirorelOperation, IwsaCallback
	{
		private IDataRequest _oRequest;

        public string GetDescription()
        {
			string sRet = null;

			return sRet;
		}
        // Gathers all inputs for the operation...
        public void Handle(IDataRequest req)
		{
			_oRequest = req;
			ValidateInputs(_oRequest, true);

			if (StringUtility.IsEmpty(_oArgs.GetValue("emailaddress")))
			{
				throw new MirorelException("401", "The email address must be specified.");
			}

			if (StringUtility.IsEmpty(_oArgs.GetValue("itemid")))
			{
				throw new MirorelException("401", "ItemId must be specified.");
			}

			if (StringUtility.IsEmpty(_oArgs.GetValue("sendmeetinginvitations")) == false)
			{
				string param = _oArgs.GetValue("sendmeetinginvitations").ToLower();
				if (!(param.Equals("sendtonone") || param.Equals("sendonlytoall") || param.Equals("sendtoallandsavecopy") || param.Equals("sendonlytochanged")))
				{
					throw new MirorelException("ExchangeError", "SendMeetingInvitations must be one of 'SendToNone', 'SendOnlyToAll', 'SendToAllAndSaveCopy', 'SendOnlyToChanged'.");
				}
			}
			
			InfoSet oHelper = _oRequest.GetFieldHelper();
            oHelper.PutValue("query:table", _sTable);
            oHelper.PutValue("connectionobject", Connection.GetConnectionProperty("connectionobject"));
			_oArgs.PutValue("url", _oRequest.GetAttribute("server"));
			_oArgs.PutValue("foldername", _sTable.ToLower());
			_oArgs.PutValue("itemid", _oRequest.GetAttribute("ItemId"));
			_oArgs.PutValue("isAttendeesTable", "true");

			// The current attendee list is read first so that the write sends the full list,
			// keeping attendees the statement does not touch.
			_aAttendees = GetAttendees();

			// Handle inserts differently
			if (QueryType == StatementType.INSERT)
			{
				// An insert appends without checking for an existing entry with the same address,
				// so a repeated insert adds a duplicate.
				_aAttendees.Add(new ctAttendee(_oArgs.GetValue("name"), _oArgs.GetValue("emailaddress")));
			}
			else
			{
				bool found = false;
                string newEmailAddress = "";

                // If the statement sets the emailaddress column, use that value as the attendee's new email address
                foreach (SqlColumn column in Query.GetStatement().GetColumns())
                {
                    if (StringUtility.EqualsIgnoreCase(column.GetColumnName(), "emailaddress"))
                    {
                        newEmailAddress = column.GetValueExpr().Evaluate().GetOriginalValue().ToString();
                    }
                }
				foreach (ctAttendee a in _aAttendees)
				{
					// If this attendee is already in the list 
					if (StringUtility.EqualsIgnoreCase(_oArgs.GetValue("emailaddress"), a.GetOriginalEmailAddress()))
					{
						found = true;
						// Update the name
						a.SetName(_oArgs.GetValue("name"));
						// Update the email address, if specified
                        if (!StringUtility.EqualsIgnoreCase(newEmailAddress, ""))
                        {
                            a.SetEmailAddress(newEmailAddress);
                        }
					}
				}

				// It wasn't a new attendee and they don't exist already...
				if (found == false)
				{
					throw new MirorelException("404", "The attendee with the specified email, does not exist.");
				}
			}

			// The count and indexed name and address values let the request template repeat one
			// attendee block per entry.
			_oArgs.PutValue("totalattendees", Convert.ToString(_aAttendees.Count()));

			// Set the args for each of the attendees which is then looped through in the request template
			for (int i = 0; i < _aAttendees.Count(); i++)
			{
				_oArgs.SetValue("name", _aAttendees.Get(i).GetName(), i);
				_oArgs.SetValue("emailaddress", _aAttendees.Get(i).GetEmailAddress(), i);
			}

            _oRequest.ExecuteRequest(new CreateItemOperation(), _oArgs, this);
		}

        public void OnInvokeReturned(InfoSet result)
		{
			_oRequest.SetValue("@affectedrows", "1");

			_oRequest.CompleteRequest();
		}

		//Gets a list of current attendees using the API's Get method
		private GList<ctAttendee> GetAttendees()
		{
			// Pick the attendee list that belongs to the table
			string attendeeType = StringUtility.EqualsIgnoreCase(_sTable, "Calendar_RequiredAttendees") ? "RequiredAttendees" : "OptionalAttendees";
			GList<ctAttendee> l = new GList<ctAttendee>();
            // Grab all current attendees... a little convoluted, but if we're updating something else and not the attendees, we need to know which were there before
            InfoSet oHelper = _oRequest.GetFieldHelper();
            GetItemOperation op = new GetItemOperation();
			StringUtility.AddToArgs(_oArgs, oHelper, false);
			InfoSet[] resInfoSet = _oRequest.ExecuteRequest(op, _oArgs);
			string response = resInfoSet[0].GetValue("response");
			XmlParser p = new XmlParser(_oRequest);
			// The same XPath marks both the rows and the source, so each Mailbox element becomes
			// one row with its name and email address.
			p.DefineTable(new IOTable(), "/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage/Items/CalendarItem/" + attendeeType + "/Attendee/Mailbox", true);
			p.SetSource(response, "/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage/Items/CalendarItem/" + attendeeType + "/Attendee/Mailbox");
			GList<InfoSet> rows = p.FetchRows();
			p.CloseSource();

			// Loop through them and stuff them into our new List
			foreach (InfoSet t in rows)
            {
				l.Add(new ctAttendee(t.GetValue("name"), t.GetValue("emailaddress")));
			}
			
			return l;
		} 

		private GList<ctAttendee> _aAttendees = new GList<ctAttendee>();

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
