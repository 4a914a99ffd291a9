/*
 * Shared base for response handlers that turn items into an output format. Subclasses implement
 * the writing and rely on the column metadata gathered here. Initialize reads the input item's
 * odata settings. When column restriction is requested, it loads a map of labels and data types
 * from the current table, then records the requested select columns and whether a wildcard select
 * applies. The lookup helpers and the static FormatValue methods let subclasses map column names
 * to display names and types, and render date and boolean values the same way.
 */
using System;
using System.Globalization;
namespace ODataProvider
{
    internal abstract class ResponseFormatter : BaseProcessor, IResponseHandler
    {
        public abstract void WriteItem(ExecutionContext context, PropertyBag item);

        public abstract void WriteError(ExecutionContext context, CompileException error);

        public abstract void Finish(ExecutionContext context);

        /// <summary>
        /// Returns the column map's keys, which LoadColumns stores lowercased; an empty map gives
        /// an empty queue.
        /// </summary>
        protected internal EventQueue GetColumnNames()
        {
            EventQueue names = new EventQueue();
            if (columnMap != null && columnMap.Size() > 0)
            {
                KeyEnumerator keys = columnMap.KeyIterator();
                while (keys.Next())
                {
                    names.Add((object)keys.GetCurrent().ToString());
                }
            }
            EventQueue result = names;
            return result;
        }

        /// <summary>
        /// Keys are matched as given, so callers must pass lowercased names to find entries. Empty
        /// or unknown names give an empty string, not null.
        /// </summary>
        protected internal string GetColumnDisplayName(string column)
        {
            ColumnInfo2 info;
            string result;
            if (ScriptHelper.IsNullOrEmpty(column) || !columnMap.ContainsKey((object)column))
            {
                result = "";
            }
            else
            {
                info = (ColumnInfo2)columnMap.Get(column);
                result = info.DisplayName;
            }
            return result;
        }

        /// <summary>
        /// Uses the same lookup rules as GetColumnDisplayName and returns the stored data type.
        /// </summary>
        protected internal string GetColumnDataType(string column)
        {
            ColumnInfo2 info;
            string result;
            if (ScriptHelper.IsNullOrEmpty(column) || !columnMap.ContainsKey((object)column))
            {
                result = "";
            }
            else
            {
                info = (ColumnInfo2)columnMap.Get(column);
                result = info.DataType;
            }
            return result;
        }

        /// <summary>
        /// Dates come out in ISO 8601 style, with a literal T, four fractional-second digits and
        /// the UTC offset from zzz.
        /// </summary>
        public static string FormatIsoValue(string value, string dataType)
        {
            string result = ResponseFormatter.FormatValue(value, dataType, "yyyy-MM-dd'T'HH:mm:ss.ffffzzz");
            return result;
        }

        /// <summary>
        /// Only Date, datetime and Boolean change the value, matched without regard to case. Dates
        /// are parsed with the invariant culture and reformatted with the given pattern, and
        /// booleans become lowercase true or false. Any other type returns the value unchanged.
        /// </summary>
        public static string FormatValue(string value, string dataType, string format)
        {
            string result;
            if (StringHelper.EqualsIgnoreCase(dataType, "Date") || StringHelper.EqualsIgnoreCase(dataType, "datetime"))
            {
                DateTimeParser parsed = DateTimeParser.Parse(value, false, System.Globalization.CultureInfo.InvariantCulture);
                value = parsed.Format(format);
            }
            else if (StringHelper.EqualsIgnoreCase(dataType, "Boolean"))
            {
                value = (StringHelper.ToBoolean(value, false) ? "true" : "false");
            }
            result = value;
            return result;
        }

        /// <summary>
        /// True only when some select column of the table is named "*"; a null table gives false.
        /// </summary>
        public static bool HasWildcardColumn(DataTable2 table)
        {
            int index;
            FieldDescriptor field;
            bool result;
            if (table == null)
            {
                result = false;
            }
            else
            {
                for (index = 0; index < table.SelectColumns.Size(); index++)
                {
                    field = (FieldDescriptor)table.SelectColumns.ItemAt(index);
                    if (field.Name.Equals("*"))
                    {
                        result = true;
                        return result;
                    }
                }
                result = false;
            }
            return result;
        }

        /// <summary>
        /// itemData is taken from the context input only if a subclass has not set it already.
        /// restrictColumns ends up true only when odata:restrictcolumns is true, and only then are
        /// columns loaded and odata:select parsed.
        /// </summary>
        public virtual void Initialize(ExecutionContext context)
        {
            if (itemData == null)
            {
                itemData = context.GetInput();
            }
            restrictColumns = true;
            if (StringHelper.IsTrue(itemData.GetValue("odata:restrictcolumns"), false))
            {
                LoadColumns(context);
            }
            else
            {
                restrictColumns = false;
            }
            if (restrictColumns)
            {
                string select = itemData.GetAttribute("odata:select", true);
                if (!ScriptHelper.IsNullOrEmpty(select))
                {
                    // Each selected name is keyed by its lowercased display name when the map has
                    // one, otherwise by its own lowercased text, with the original spelling as the
                    // value. For example, selecting Title whose label is Name stores the key name
                    // with the value Title.
                    string[] selected = StringHelper.SplitList(select, true);
                    for (int i = 0; i < selected.Length; i++)
                    {
                        string name = GetColumnDisplayName(selected[i].ToLower());
                        if (ScriptHelper.IsNullOrEmpty(name))
                        {
                            name = selected[i];
                        }
                        requestedColumns.Set(name.ToLower(), selected[i]);
                    }
                }
                // selectAll holds only when no specific column was selected and the table's select
                // list contains a wildcard.
                selectAll = requestedColumns.Size() <= 0 && HasWildcardColumn(operation);
            }
        }

        /// <summary>
        /// The table comes from the connection on top of the request's connection stack. When that
        /// stack is empty, it is looked up in the request's tables by the _opname attribute. Each
        /// column is mapped under its lowercased name to its label, or to its name when the label
        /// is empty, together with its data type.
        /// </summary>
        private void LoadColumns(ExecutionContext context)
        {
            if (context.Request.ConnectionStack.Size() > 0)
            {
                ConnectionItem connection = (ConnectionItem)context.Request.ConnectionStack.Peek();
                if (connection != null)
                {
                    operation = connection.GetTable();
                }
            }
            else
            {
                string operationName = itemData.GetAttribute("_opname", false);
                if (operationName != null)
                {
                    operation = (DataTable2)context.Request.Tables.Get(operationName);
                }
            }
            if (operation != null && operation.Columns.Size() > 0)
            {
                for (int i = 0; i < operation.Columns.Size(); i++)
                {
                    FieldDescriptor field = (FieldDescriptor)operation.Columns.ItemAt(i);
                    string name = field.Name;
                    string label = field.Label;
                    if (StringHelper.IsEmpty(label))
                    {
                        label = name;
                    }
                    string dataType = field.DataType;
                    columnMap.Set(name.ToLower(), new ColumnInfo2(label, dataType));
                }
            }
        }

        protected internal sealed class ColumnInfo2
        {
            public ColumnInfo2(string displayName, string dataType)
            {
                DisplayName = displayName;
                DataType = dataType;
            }

            public string DisplayName;
            public string DataType;
        }

        /// <summary>
        /// Keyed by lowercased column name, with ColumnInfo2 values.
        /// </summary>
        protected internal NameValueStore columnMap = new NameValueStore();
        protected internal PropertyBag itemData = null;
        protected internal bool selectAll = false;
        /// <summary>
        /// Keyed by lowercased display or column name, holding each name as it was requested.
        /// </summary>
        protected internal NameValueStore requestedColumns = new NameValueStore();
        protected internal bool restrictColumns = true;
        protected internal DataTable2 operation = null;

        protected ResponseFormatter()
        {
        }
    }
}
