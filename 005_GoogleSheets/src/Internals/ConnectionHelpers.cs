using System;
using System.Globalization;

namespace GoogleSheets {
	/// <summary>
	/// Helpers the operations share: CopyParameters copies every name and value (lists as lists)
	/// of one item into another; WriteColumnInfo writes a column's definition as an output row in
	/// the form the column metadata rows take (ColumnName, TableName, Ordinal, DataTypeName, ...).
	/// </summary>
	internal static partial class ConnectionHelpers {
		public static void CopyParameters(Item from, Item to) {
			foreach (string name in from.GetNames()) {
				int count = from.GetValueCount(name);
				ObjectList list = from.GetValues()[(int)from.GetNameMap().O(name)] as ObjectList;
				if (list == null) {
					to.AddEntry(name, from.GetEntry(name));
					continue;
				}
				for (int i = 0; i < count; i++) to.AddEntry(name + "#", from.GetEntry(name, i));
			}
		}

		public static void WriteColumnInfo(IRequestContext context, EvdeFen.Sql.ColumnInfo column) {
			context.GetOutputItem().Remove(null);
			context.AddOutput("ColumnName", column.GetColumnName());
			context.AddOutput("TableName", column.GetTableName());
			context.AddOutput("Ordinal", column.GetOrdinal().ToString(CultureInfo.InvariantCulture));
			context.AddOutput("DataType", column.GetDataType().ToString(CultureInfo.InvariantCulture));
			context.AddOutput("DataTypeName", column.GetDataTypeName());
			if (column.GetColumnSize() > -1) context.AddOutput("Length", column.GetColumnSize().ToString(CultureInfo.InvariantCulture));
			context.AddOutput("IsKey", column.GetIsKey() ? "true" : "false");
			context.AddOutput("IsReadOnly", column.GetIsReadonly() ? "true" : "false");
			context.AddOutput("Description", column.GetDescription());
			context.PushOutput();
		}
	}
}
