/*
 * Runs INSERT and DELETE statements against Exchange as EWS item operations. Each procedure's Run
 * builds the shared Input item from the connection's server and the lower-cased table name, then
 * hands it to an operation with the procedure itself as the sink. That operation calls Receive for
 * each result, and Receive writes the outputs and publishes them. Run must come first, because it
 * stores the context that Receive writes to.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>
	/// ADD: creates one item from the columns of an INSERT through the EWS CreateItem operation.
	/// </summary>
	internal class ExchangeInsertProcedure : ExchangeProcedureBase, IOperation, IItemSink {
		private OperationContext context;

		public void Run(OperationContext connection) {
			context = connection;
			Initialize(context, true);
			Input.SetAttribute("url", context.GetInput("server"));
			Input.SetAttribute("foldername", base.Table.ToLower());

			string inserts = Restriction.GetColumnValues();
			// A bare "|" counts as no values, so an INSERT without columns fails here before
			// anything is sent.
			if (AL.IsNullOrEmpty(inserts) || inserts.Equals("|")) {
				throw new OperationException("ExchangeError", "You must specify column(s) to insert");
			}
			string[] names = Restriction.GetFieldNames().ToArray(typeof(string));
			string[] values = Restriction.GetFieldValues().ToArray(typeof(string));
			foreach (ColumnInfo column in Columns.A()) {
				// A column that the INSERT does not name gets -1 and is left out of the request.
				int index = IndexOfName(names, column.GetColumnName());
				if (index > -1) {
					string xpath = column.GetExtraInfo("other:XPath");
					// With no XPath on the column, table Contacts and field Subject give the items
					// path of Contacts followed by "/Subject".
					xpath = AL.IsNullOrEmpty(xpath) ? ExchangeProcedureBase.ItemsPath(base.Table) + "/" + names[index] : xpath;
					Input.SetAttribute("fieldotherxpath#", xpath);
					Input.SetAttribute("fieldotherindex#", AL.DefaultIfEmpty(column.GetExtraInfo("other:FieldIndex"), ""));
					Input.SetAttribute("fieldname#", names[index]);
					Input.SetAttribute("fieldvalue#", values[index]);
				}
			}
			// A ParentFolderId among the values names the folder the item is created in.
			string parentFolderId = Restriction.GetParentFolderIds();
			if (!AL.IsNullOrEmpty(parentFolderId)) {
				Input.SetAttribute("folderid", parentFolderId);
			}
			Responses.Clear();
			context.Run(new CreateItemOperation(), Input, this);
		}

		public string Describe() {
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info                     desc='Adds an entity to Exchange.'>");
			info.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
			info.Append("<output name='ItemId'         desc='The id of the created item.' />");
			info.Append("<output name='ChangeKey'      desc='The change key of the created item.' />");
			info.Append("</mirorel:info>");
			return info.ToString();
		}

		public void Receive(OperationItem result) {
			if (!AL.IsNullOrEmpty(result.GetAttribute("ItemId"))) context.SetOutput("ItemId", result.GetAttribute("ItemId"));
			if (!AL.IsNullOrEmpty(result.GetAttribute("ChangeKey"))) context.SetOutput("ChangeKey", result.GetAttribute("ChangeKey"));
			// Each result sets @affectedrows to "1" and then publishes it.
			context.SetOutput("@affectedrows", "1");
			context.Publish();
		}
	}

	/// <summary>
	/// DELETE: deletes the items a DELETE names, by ItemId or else by the items its WHERE finds,
	/// through the EWS DeleteItem operation.
	/// </summary>
	internal class ExchangeDeleteProcedure : ExchangeProcedureBase, IOperation, IItemSink {
		private OperationContext context;

		public void Run(OperationContext connection) {
			context = connection;
			Initialize(context, true);
			Input.SetAttribute("url", context.GetInput("server"));
			Input.SetAttribute("foldername", base.Table.ToLower());

			string itemIds = context.GetInput("ItemId");
			if (AL.IsNullOrEmpty(itemIds)) {
				// With no ItemId input, the WHERE restriction is used to look up the matching item
				// ids.
				itemIds = FindItemIds(base.Table, Restriction.GetRestriction(Input));
			}
			// If no ids are found, Run returns without sending a delete and without publishing any
			// output.
			if (AL.IsNullOrEmpty(itemIds)) {
				return;
			}
			string changeKey = Restriction.GetItemChangeKey();
			// Each trimmed id in the comma list gets its own DeleteItem call.
			foreach (string itemId in AL.Split(itemIds, true, ',')) {
				Input.ReplaceAttribute("itemid", itemId);
				// A change key from the restriction applies to every id; otherwise each item's key
				// is looked up separately.
				Input.ReplaceAttribute("itemchangekey", AL.IsNullOrEmpty(changeKey) ? this.GetItemChangeKey(base.Table, itemId) : changeKey);
				context.Run(new DeleteItemOperation(), Input, this);
			}
		}

		public string Describe() {
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info                     desc='Deletes an entity from Exchange.'>");
			info.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
			info.Append("<output name='@affectedrows'  desc='The number of items deleted.' />");
			info.Append("</mirorel:info>");
			return info.ToString();
		}

		public void Receive(OperationItem result) {
			// Results are published one at a time, so each deleted item yields an output row whose
			// count is "1".
			context.SetOutput("@affectedrows", "1");
			context.Publish();
		}
	}
}
