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
			r.SetAttribute("url", context.GetInput("server"));
			r.SetAttribute("foldername", base.c.ToLower());

			string inserts = U.p();
			if (AL.IsNullOrEmpty(inserts) || inserts.Equals("|")) {
				throw new OperationException("ExchangeError", "You must specify column(s) to insert");
			}
			string[] names = U.V().ToArray(typeof(string));
			string[] values = U.H().ToArray(typeof(string));
			foreach (ColumnInfo column in djh.A()) {
				int index = IndexOfName(names, column.GetColumnName());
				if (index > -1) {
					string xpath = column.GetExtraInfo("other:XPath");
					xpath = AL.IsNullOrEmpty(xpath) ? ExchangeProcedureBase.ItemsPath(base.c) + "/" + names[index] : xpath;
					r.SetAttribute("fieldotherxpath#", xpath);
					r.SetAttribute("fieldotherindex#", AL.DefaultIfEmpty(column.GetExtraInfo("other:FieldIndex"), ""));
					r.SetAttribute("fieldname#", names[index]);
					r.SetAttribute("fieldvalue#", values[index]);
				}
			}
			// A ParentFolderId among the values names the folder the item is created in.
			string parentFolderId = U.G();
			if (!AL.IsNullOrEmpty(parentFolderId)) {
				r.SetAttribute("folderid", parentFolderId);
			}
			e.Clear();
			context.Run(new CreateItemOperation(), r, this);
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
			r.SetAttribute("url", context.GetInput("server"));
			r.SetAttribute("foldername", base.c.ToLower());

			string itemIds = context.GetInput("ItemId");
			if (AL.IsNullOrEmpty(itemIds)) {
				itemIds = FindItemIds(base.c, U.B(r));
			}
			if (AL.IsNullOrEmpty(itemIds)) {
				return;
			}
			string changeKey = U.j();
			foreach (string itemId in AL.Split(itemIds, true, ',')) {
				r.ReplaceAttribute("itemid", itemId);
				r.ReplaceAttribute("itemchangekey", AL.IsNullOrEmpty(changeKey) ? this.GetItemChangeKey(base.c, itemId) : changeKey);
				context.Run(new DeleteItemOperation(), r, this);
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
			context.SetOutput("@affectedrows", "1");
			context.Publish();
		}
	}
}
