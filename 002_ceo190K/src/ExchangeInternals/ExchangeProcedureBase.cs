using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>
	/// The base of the Exchange procedures (SELECT, ADD, UPDATE, DELETE, ...). Initialize reads what the
	/// procedure runs on from its context: the data connection ("connection"), the parsed query
	/// ("query"), its table and the table's columns; Input is the input handed to the EWS operation,
	/// a copy of the context's input, and Responses collects the responses the operation returns.
	/// </summary>
	internal class ExchangeProcedureBase {
		protected internal OperationContext Context;
		protected internal IDataConnection Connection;
		protected internal SqlParser Query;
		protected internal string Table = "";
		protected internal TableColumns Columns = new TableColumns();
		protected internal EwsRestrictionBuilder Restriction;
		protected internal OperationItem Input;
		protected internal ObjectList Responses = new ObjectList();
		/// <summary>The read-only columns of the table, which updates leave out.</summary>
		protected internal string[] ReadOnlyColumns = new string[0];

		protected internal void Initialize(OperationContext context, bool hasTable) {
			Context = context;
			Connection = (IDataConnection)context.GetObject("connection");
			Query = (SqlParser)context.GetObject("query");
			Input = context.NewItem();
			AL.CopyAttributes(context.Input(), Input, true);
			if (!hasTable || Query == null) {
				return;
			}
			SqlStatement statement = Query.GetStatement();
			Table = statement.GetTableName();
			Columns = new TableColumns(Connection.GetColumns(null, null, Table));
			List<string> readOnly = new List<string>();
			foreach (ColumnInfo column in Columns.A()) {
				if (column.GetIsReadonly()) {
					readOnly.Add(column.GetColumnName());
				}
			}
			ReadOnlyColumns = readOnly.ToArray();
			Restriction = new EwsRestrictionBuilder(statement, Columns, Query.GetStatementType(), false);
			Restriction.enhancedSql = AL.ParseBool(Connection.GetConnectionProperty("supportenhancedsql"), true);
		}

		/// <summary>The path of a table's items in an EWS response, such as "/Items/CalendarItem".</summary>
		public static string ItemsPath(string table) {
			return new EwsOperationBase().A(table);
		}

		/// <summary>The position of a name in a list, case ignored; -1 when absent.</summary>
		public static int IndexOfName(string[] names, string name) {
			for (int i = 0; i < names.Length; i++) {
				if (StringHelpers.EqualsIgnoreCase(names[i], name)) {
					return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// The data type name a column is sent with: "edm.datetime" and "edm.time" for dates and
		/// times, else the column's own type name ("string", "bool", "int", "aggregate").
		/// </summary>
		public static string SentTypeName(ColumnInfo column) {
			switch (column.GetDataType()) {
				case ColumnInfo.DATA_TYPE_TIMESTAMP:
				case ColumnInfo.DATA_TYPE_DATE:
					return "edm.datetime";
				case ColumnInfo.DATA_TYPE_TIME:
					return "edm.time";
				default:
					return AL.DefaultIfEmpty(column.GetDataTypeName(), "");
			}
		}

		/// <summary>The ids of the items a FindItem with this restriction returns, joined by commas.</summary>
		protected internal string FindItemIds(string table, string filter) {
			OperationItem request = Context.NewItem();
			AL.CopyAttributes(Input, request, true);
			request.ReplaceAttribute("foldername", table.ToLower());
			request.ReplaceAttribute("select", "itemid");
			request.ReplaceAttribute("filter", filter ?? "");
			List<string> ids = new List<string>();
			foreach (OperationItem item in Context.RunAndCollect(new FindItemOperation(), request)) {
				foreach (string name in item.Names()) {
					if (name.EndsWith(":itemid@id", StringComparison.OrdinalIgnoreCase) && !AL.IsNullOrEmpty(item.GetAttribute(name))) {
						ids.Add(item.GetAttribute(name));
					}
				}
			}
			return string.Join(",", ids.ToArray());
		}

		/// <summary>The change key of one item, read with GetItem.</summary>
		protected internal string GetItemChangeKey(string table, string itemId) {
			OperationItem request = Context.NewItem();
			AL.CopyAttributes(Input, request, true);
			request.ReplaceAttribute("foldername", table.ToLower());
			request.ReplaceAttribute("itemid", itemId);
			request.ReplaceAttribute("select", "ChangeKey");
			request.SetAttribute("fieldname#", "ChangeKey");
			request.SetAttribute("fieldotherxpath#", ItemsPath(table) + "/ItemId@ChangeKey");
			request.SetAttribute("fielduri#", "item:ItemId");
			request.SetAttribute("fieldindex#", "");
			foreach (OperationItem item in Context.RunAndCollect(new GetItemOperation(), request)) {
				if (!AL.IsNullOrEmpty(item.GetAttribute("ews:ChangeKey"))) {
					return item.GetAttribute("ews:ChangeKey");
				}
			}
			throw new OperationException("ExchangeError", "The item [" + itemId + "] was not found.");
		}

		/// <summary>The change key of a folder, read with GetFolder.</summary>
		protected internal string GetFolderChangeKey(string table, string folderId) {
			OperationItem request = Context.NewItem();
			AL.CopyAttributes(Input, request, true);
			request.ReplaceAttribute("foldername", table.ToLower());
			request.ReplaceAttribute("folderid", folderId);
			request.SetAttribute("fieldname#", "FolderChangeKey");
			request.SetAttribute("fieldotherxpath#", "/Folders/Folder/FolderId@ChangeKey");
			foreach (OperationItem item in Context.RunAndCollect(new GetFolderOperation(), request)) {
				if (!AL.IsNullOrEmpty(item.GetAttribute("ews:FolderChangeKey"))) {
					return item.GetAttribute("ews:FolderChangeKey");
				}
			}
			throw new OperationException("ExchangeError", "The folder [" + folderId + "] was not found.");
		}
	}
}
