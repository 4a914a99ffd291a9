using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>
	/// ADD: creates one item from the columns of an INSERT through the EWS CreateItem operation.
	/// </summary>
	internal class gIs : gIA, IW, HV {
		private IKd context;

		public void R(IKd connection) {
			context = connection;
			B(context, true);
			r.yh("url", context.nU("server"));
			r.yh("foldername", base.c.ToLower());

			string inserts = U.p();
			if (AL.fM(inserts) || inserts.Equals("|")) {
				throw new bA("ExchangeError", "You must specify column(s) to insert");
			}
			string[] names = U.V().m(typeof(string));
			string[] values = U.H().m(typeof(string));
			foreach (ColumnInfo column in djh.A()) {
				int index = m(names, column.GetColumnName());
				if (index > -1) {
					string xpath = column.GetExtraInfo("other:XPath");
					xpath = AL.fM(xpath) ? gIA.N(base.c) + "/" + names[index] : xpath;
					r.yh("fieldotherxpath#", xpath);
					r.yh("fieldotherindex#", AL.tN(column.GetExtraInfo("other:FieldIndex"), ""));
					r.yh("fieldname#", names[index]);
					r.yh("fieldvalue#", values[index]);
				}
			}
			// A ParentFolderId among the values names the folder the item is created in.
			string parentFolderId = U.G();
			if (!AL.fM(parentFolderId)) {
				r.yh("folderid", parentFolderId);
			}
			e.Clear();
			context.ci(new CreateItemOperation(), r, this);
		}

		public string c() {
			ItP info = new ItP();
			info.lq("<mirorel:info                     desc='Adds an entity to Exchange.'>");
			info.lq("<input name='*'               desc='Inputs may vary for various operations.' />");
			info.lq("<output name='ItemId'         desc='The id of the created item.' />");
			info.lq("<output name='ChangeKey'      desc='The change key of the created item.' />");
			info.lq("</mirorel:info>");
			return info.ToString();
		}

		public void Ut(IrX result) {
			if (!AL.fM(result.nX("ItemId"))) context.Ul("ItemId", result.nX("ItemId"));
			if (!AL.fM(result.nX("ChangeKey"))) context.Ul("ChangeKey", result.nX("ChangeKey"));
			context.Ul("@affectedrows", "1");
			context.qP();
		}
	}

	/// <summary>
	/// DELETE: deletes the items a DELETE names, by ItemId or else by the items its WHERE finds,
	/// through the EWS DeleteItem operation.
	/// </summary>
	internal class gIW : gIA, IW, HV {
		private IKd context;

		public void R(IKd connection) {
			context = connection;
			B(context, true);
			r.yh("url", context.nU("server"));
			r.yh("foldername", base.c.ToLower());

			string itemIds = context.nU("ItemId");
			if (AL.fM(itemIds)) {
				itemIds = x(base.c, U.B(r));
			}
			if (AL.fM(itemIds)) {
				return;
			}
			string changeKey = U.j();
			foreach (string itemId in AL.OE(itemIds, true, ',')) {
				r.yc("itemid", itemId);
				r.yc("itemchangekey", AL.fM(changeKey) ? this.j(base.c, itemId) : changeKey);
				context.ci(new DeleteItemOperation(), r, this);
			}
		}

		public string c() {
			ItP info = new ItP();
			info.lq("<mirorel:info                     desc='Deletes an entity from Exchange.'>");
			info.lq("<input name='*'               desc='Inputs may vary for various operations.' />");
			info.lq("<output name='@affectedrows'  desc='The number of items deleted.' />");
			info.lq("</mirorel:info>");
			return info.ToString();
		}

		public void Ut(IrX result) {
			context.Ul("@affectedrows", "1");
			context.qP();
		}
	}

	/// <summary>
	/// INSERTUPDATEATTENDEES: adds an attendee to a calendar item, or renames one, by reading the
	/// item's current attendee list and writing the whole list back with UpdateItem.
	/// </summary>
	internal class gIm : gIA, IW, HV {
		private IKd context;
		private readonly List<string[]> attendees = new List<string[]>();

		public void R(IKd connection) {
			context = connection;
			B(context, true);
			if (AL.fM(context.nU("emailaddress"))) {
				throw new bA("401", "The email address must be specified.");
			}
			if (AL.fM(context.nU("itemid"))) {
				throw new bA("401", "ItemId must be specified.");
			}
			string invitations = context.nU("sendmeetinginvitations").ToLower();
			if (!AL.fM(invitations) && !(invitations.Equals("sendtonone") || invitations.Equals("sendonlytoall") || invitations.Equals("sendtoallandsavecopy") || invitations.Equals("sendonlytochanged"))) {
				throw new bA("ExchangeError", "SendMeetingInvitations must be one of 'SendToNone', 'SendOnlyToAll', 'SendToAllAndSaveCopy', 'SendOnlyToChanged'.");
			}
			r.yh("url", context.nU("server"));
			r.yh("foldername", "calendar");
			r.yh("tablename", base.c);
			r.yh("itemid", context.nU("ItemId"));
			r.yh("isAttendeesTable", "true");

			ReadAttendees();
			if (O.GetStatementType() == StatementType.INSERT) {
				attendees.Add(new string[] { context.nU("name"), context.nU("emailaddress"), context.nU("emailaddress") });
			}
			else {
				string newEmailAddress = "";
				foreach (SqlColumn column in O.GetStatement().GetColumns()) {
					if (ItW.I(column.GetColumnName(), "emailaddress")) {
						newEmailAddress = column.GetValueExpr().Evaluate().GetOriginalValue().ToString();
					}
				}
				bool found = false;
				foreach (string[] attendee in attendees) {
					if (ItW.I(context.nU("emailaddress"), attendee[2])) {
						found = true;
						attendee[0] = context.nU("name");
						if (!AL.fM(newEmailAddress)) {
							attendee[1] = newEmailAddress;
						}
					}
				}
				if (!found) {
					throw new bA("404", "The attendee with the specified email, does not exist.");
				}
			}
			r.yc("totalattendees", attendees.Count.ToString());
			foreach (string[] attendee in attendees) {
				r.yh("name#", attendee[0]);
				r.yh("emailaddress#", attendee[1]);
			}
			e.Clear();
			context.ci(new ggC(), r, this);
		}

		/// <summary>Reads the current attendees of the item, so that the write keeps the others.</summary>
		private void ReadAttendees() {
			string attendeeType = ItW.I(base.c, "Calendar_RequiredAttendees") ? "RequiredAttendees" : "OptionalAttendees";
			IrX[] results = context.Ug(new ggW(), r);
			string response = results.Length > 0 ? results[0].nX("response") : "";
			if (AL.fM(response)) {
				return;
			}
			string path = "/Envelope/Body/GetItemResponse/ResponseMessages/GetItemResponseMessage/Items/CalendarItem/" + attendeeType + "/Attendee/Mailbox";
			IOj mappings = new IOj();
			mappings.j(path + "/Name", "name");
			mappings.j(path + "/EmailAddress", "emailaddress");
			gg parser = new gg(context);
			parser.P(mappings, path, false);
			parser.m(response);
			foreach (IrX row in parser.Y()) {
				attendees.Add(new string[] { row.nX("name"), row.nX("emailaddress"), row.nX("emailaddress") });
			}
		}

		public string c() {
			return null;
		}

		public void Ut(IrX result) {
			context.Ul("@affectedrows", "1");
			context.qP();
		}
	}

	/// <summary>
	/// EXECUTEOPERATION: runs the EWS operation named by the operationname input (send, move,
	/// create, update, delete or get a folder, read out-of-office settings, get attachments) and
	/// returns its "ews:" outputs without the prefix.
	/// </summary>
	internal class gIN : gIA, IW, HV {
		private IKd context;

		public static IW K(string operation) {
			switch (operation) {
				case "ewsSendItem": return new ExchangeSendItem();
				case "ewsMoveItem": return new ggN();
				case "ewsCreateFolder": return new CreateFolderOperation();
				case "ewsUpdateFolder": return new ExchangeUpdateFolder();
				case "ewsDeleteFolder": return new DeleteFolderOperation();
				case "ewsGetFolder": return new ggu();
				case "ewsGetUserOofSettings": return new ggd();
				case "ewsGetAttachment": return new ggs();
				default: throw new bA("operation", "The operation [" + operation + "] has not been mapped.");
			}
		}

		public void R(IKd connection) {
			context = connection;
			B(context, true);
			string operation = context.nU("operationname");
			r.yh("url", context.nU("server"));
			if (operation.Equals("ewsCreateFolder") || operation.Equals("ewsUpdateFolder")) {
				r.yh("foldername", operation.Equals("ewsCreateFolder") ? base.c : base.c.ToLower());
				string updates = operation.Equals("ewsCreateFolder") ? U.p() : U.m();
				if (AL.fM(updates) || updates.Equals("|")) {
					throw new bA("ExchangeError", "You must specify column(s) to update");
				}
				if (operation.Equals("ewsUpdateFolder")) {
					string folderId = context.nU("FolderId");
					r.yh("folderid", folderId);
					string changeKey = U.Go();
					r.yh("folderchangekey", AL.fM(changeKey) ? FolderChangeKey(folderId) : changeKey);
				}
				string[] names = U.V().m(typeof(string));
				string[] values = U.H().m(typeof(string));
				foreach (ColumnInfo column in djh.A()) {
					int index = m(names, column.GetColumnName());
					if (index > -1) {
						string xpath = column.GetExtraInfo("other:XPath");
						xpath = AL.fM(xpath) ? gIA.N(base.c) + "/" + names[index] : xpath;
						r.yh("fieldotherxpath#", xpath);
						r.yh("fieldotherindex#", AL.tN(column.GetExtraInfo("other:FieldIndex"), ""));
						r.yh("fieldotheruri#", column.GetExtraInfo("other:FieldURI"));
						r.yh("fieldname#", names[index]);
						r.yh("fieldvalue#", values[index]);
					}
				}
			}
			else if (operation.Equals("ewsDeleteFolder")) {
				r.yh("foldername", base.c.ToLower());
				r.yh("folderid", context.nU("FolderId"));
				string changeKey = U.Go();
				r.yh("folderchangekey", AL.fM(changeKey) ? FolderChangeKey(context.nU("FolderId")) : changeKey);
			}
			else if (operation.Equals("ewsGetUserOofSettings")) {
				r.yh("OofUser", context.nU("User"));
			}
			e.Clear();
			context.ci(K(operation), r, this);
		}

		/// <summary>The change key of a folder, read with GetFolder.</summary>
		private string FolderChangeKey(string folderId) {
			IrX request = context.qJ();
			AL.OW(r, request, true);
			request.yc("folderid", folderId);
			request.yh("fieldname#", "FolderChangeKey");
			request.yh("fieldotherxpath#", "/Folders/Folder/FolderId@ChangeKey");
			foreach (IrX item in context.Ug(new ggu(), request)) {
				if (!AL.fM(item.nX("ews:FolderChangeKey"))) {
					return item.nX("ews:FolderChangeKey");
				}
			}
			throw new bA("ExchangeError", "The folder [" + folderId + "] was not found.");
		}

		public string c() {
			ItP info = new ItP();
			info.lq("<mirorel:info                     desc='Executes on of many operations against an Exchange Server.'>");
			info.lq("<input name='*'               desc='Inputs may vary for various operations.' />");
			info.lq("<output name='*'              desc='Outputs may vary for various operations.' />");
			info.lq("</mirorel:info>");
			return info.ToString();
		}

		/// <summary>Copies the "ews:" outputs of the operation without their prefix.</summary>
		public void Ut(IrX result) {
			foreach (string name in result.nJ("ews:*")) {
				if (!AL.fM(result.nX(name))) {
					context.Ul(ItW.V(name, 4), result.nX(name));
				}
			}
			context.qP();
		}
	}
}
