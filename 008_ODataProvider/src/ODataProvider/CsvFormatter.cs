/*
 * Writes response items as CSV or TSV text and sends each item to the context's output stream as
 * soon as it arrives. Initialize picks the separator and download file name from the request,
 * after the base class has loaded column metadata and the requested columns. The first WriteItem
 * fixes the column list and writes a header row. Every later item is written against that same
 * list, so a property outside it is never output. Errors are written into the same stream as a row
 * of two escaped cells.
 */
using System;
using System.Text;
namespace ODataProvider
{
    internal sealed class CsvFormatter : ResponseFormatter
    {
        public CsvFormatter() : base()
        {
        }

        public override void WriteItem(ExecutionContext context, PropertyBag item)
        {
            // Rows after the first are preceded by a line break; the first row needs none because
            // the header already ends with one.
            if (rowCount != 0)
            {
                this.buffer.Append(newLine);
            }
            // columns is null only until the first item, so the header is built once. It uses that
            // item's property names unless columns are restricted.
            if (columns == null)
            {
                columns = new EventQueue();
                this.buffer.Append(BuildHeader(item));
            }
            this.buffer.Append(BuildRow(item));
            rowCount++;
            // Flushing after each item means the buffer holds the text of one row only, plus the
            // header on the first call.
            FlushOutput(context);
        }

        public override void Finish(ExecutionContext context)
        {
        }

        /// <summary>
        /// Encodes the buffer, writes it to the output stream when one exists, and then starts a
        /// fresh buffer. With no stream, the text is discarded when the buffer is replaced. A write
        /// failure becomes a CompileException and leaves the buffer as it was.
        /// </summary>
        protected internal void FlushOutput(ExecutionContext context)
        {
            try
            {
                byte[] bytes = ByteEncoding.GetBytes(this.buffer.ToString());
                if (context.OutputStream != null)
                {
                    context.OutputStream.Write(bytes);
                    context.OutputStream.Flush();
                }
                this.buffer = new CamlStringBuilder();
            }
            catch (Exception ex)
            {
                throw new CompileException("mirorel:console_repsonse", "Unable to write csv/tsv to the response." + "The write failed because of the following error." + ErrorFormatter.Describe(ex));
            }
        }

        private char separator = ',';

        private EventQueue columnNames;

        /// <summary>
        /// Takes the header names from the column map when columns are restricted, otherwise from
        /// the item, and sorts them. It skips names that fail to parse, rss-prefixed names when the
        /// ex_non_rss option is set, and names missing from a non-empty requested list that has no
        /// "*". Each kept name is recorded in columns, so BuildRow writes the cells in the same
        /// order.
        /// </summary>
        private string BuildHeader(PropertyBag item)
        {
            CamlStringBuilder header = new CamlStringBuilder();
            if (restrictColumns)
            {
                columnNames = GetColumnNames();
            }
            else
            {
                columnNames = item.GetNames(null, false);
            }
            if (columnNames.Size() > 0)
            {
                columnNames.Sort();
            }
            bool first = true;
            for (int index = 0; index < columnNames.Size(); index++)
            {
                string columnName = (string)columnNames.ValueAt(index);
                QualifiedName name = ScriptHelper.ParseName(columnName);
                if (name == null || (name.Prefix != null && name.Prefix.Equals("rss") && excludeNonRss))
                {
                    continue;
                }
                if (requestedColumns.Size() > 0 && !requestedColumns.ContainsKey((object)name.LocalName) && !requestedColumns.ContainsKey((object)"*"))
                {
                    continue;
                }
                if (!first)
                {
                    header.Append(this.separator);
                }
                else
                {
                    first = false;
                }
                columns.Add((object)columnName);
                this.AppendHeaderName(header, name, index);
            }
            header.Append(newLine);
            string result = header.ToString();
            return result;
        }

        /// <summary>
        /// Uses the column map's display name unless selectAll is set, and falls back to the local
        /// name when the map has none. The index is the position in the sorted name list, so an ID
        /// or ID_ header is lowercased only when it is the first sorted name. For example, ID_Num
        /// at index 0 becomes id_num.
        /// </summary>
        private void AppendHeaderName(CamlStringBuilder header, QualifiedName name, int index)
        {
            string headerName = name.LocalName;
            if (!selectAll)
            {
                headerName = StringHelper.Coalesce(GetColumnDisplayName(name.LocalName), headerName);
            }
            if (index == 0 && (headerName.Equals("ID") || headerName.StartsWith("ID_")))
            {
                headerName = headerName.ToLower();
            }
            header.Append(Escape(headerName));
        }

        private CamlStringBuilder buffer = new CamlStringBuilder();

        private bool excludeNonRss = false;

        private string BuildRow(PropertyBag item)
        {
            CamlStringBuilder row = new CamlStringBuilder();
            for (int i = 0; i < columns.Size(); i++)
            {
                if (i > 0)
                {
                    row.Append(this.separator);
                }
                string column = (string)columns.ValueAt(i);
                string value = this.FormatColumn(item, column);
                row.Append(value);
            }
            string result = row.ToString();
            return result;
        }

        /// <summary>
        /// Joins multiple values with spaces, then normalizes dates and booleans when the column
        /// map gives a data type and the value is non-empty, and finally escapes the cell.
        /// </summary>
        private string FormatColumn(PropertyBag item, string column)
        {
            string dataType = this.GetColumnDataType(column);
            string value = this.JoinValues(item.GetValues(column, true));
            if (!ScriptHelper.IsNullOrEmpty(dataType) && !ScriptHelper.IsNullOrEmpty(value))
            {
                value = ResponseFormatter.FormatIsoValue(value, dataType);
            }
            string result = this.Escape(value);
            return result;
        }

        /// <summary>
        /// A value that contains the separator or a double quote is wrapped in quotes, with each
        /// inner quote doubled; CR and LF are always dropped. With a comma separator, x,y becomes
        /// "x,y" and a"b becomes "a""b". The value a, line feed, b becomes ab.
        /// </summary>
        private string Escape(string value)
        {
            string escaped = "";
            bool hasSeparator = false;
            bool hasQuote = false;
            if (value.IndexOf(this.separator) != -1)
            {
                hasSeparator = true;
            }
            if (value.IndexOf('"') != -1)
            {
                hasQuote = true;
            }
            if (hasSeparator || hasQuote)
            {
                escaped += "\"";
            }
            for (int i = 0; i < value.Length; i++)
            {
                char ch = value[i];
                if (ch == '"')
                {
                    escaped += "\"\"";
                }
                else if (ch == '\r')
                {
                    continue;
                }
                else if (ch == '\n')
                {
                    continue;
                }
                else
                {
                    escaped = escaped + ch;
                }
            }
            if (hasSeparator || hasQuote)
            {
                escaped += "\"";
            }
            string result = escaped;
            return result;
        }

        private EventQueue columns = null;

        private string newLine = "\r\n";

        private int rowCount = 0;

        /// <summary>
        /// Null gives an empty string and a single value is returned as it is. Otherwise values are
        /// separated by one space, so the values a and b give "a b".
        /// </summary>
        private string JoinValues(EventQueue values)
        {
            string joined = "";
            if (values != null)
            {
                if (values.Size() == 1)
                {
                    joined = (string)values.ValueAt(0);
                }
                else
                {
                    for (int i = 0; i < values.Size(); i++)
                    {
                        if (i != 0)
                        {
                            joined += " ";
                        }
                        joined += (string)values.ValueAt(i);
                    }
                }
            }
            string result = joined;
            return result;
        }

        /// <summary>
        /// Writes the error code and description as two escaped cells joined by the current
        /// separator, and flushes them at once.
        /// </summary>
        public override void WriteError(ExecutionContext context, CompileException error)
        {
            if (rowCount != 0)
            {
                this.buffer.Append(newLine);
            }
            this.buffer.Append(this.Escape("mirorel:ecode:: " + error.GetCode()));
            this.buffer.Append(this.separator);
            this.buffer.Append(this.Escape("mirorel:emessage:: " + error.GetDescription()));
            FlushOutput(context);
        }

        /// <summary>
        /// The base setup runs first, so the column map and requested columns exist before the
        /// header is built.
        /// </summary>
        public override void Initialize(ExecutionContext context)
        {
            base.Initialize(context);
            string format = context.Request.Format;
            string requestedFileName = null;
            string title = null;
            if (ScriptHelper.HasOption("ex_non_rss", context.Request))
            {
                excludeNonRss = true;
            }
            // The file name starts after the eight letters of "filename" and one more character,
            // and runs to the next tab or to the end of the options.
            if (ScriptHelper.HasOption("filename", context.Request))
            {
                string options = context.Request.Options;
                int start = options.IndexOf("filename") + 9;
                int end = options.IndexOf('\t', start);
                if (end > start)
                {
                    requestedFileName = TextHelper.Substring(options, start, end);
                }
                else
                {
                    requestedFileName = TextHelper.Substring(options, start);
                }
            }
            else
            {
                PropertyBag input = context.GetInput();
                title = input.GetValue("rss:title");
            }
            // Any format other than csv is treated as TSV, with a tab separator and a .tsv default
            // name. The name comes from the filename option, else from the input's rss:title plus
            // the extension, else from the fixed default.
            if (format.Equals("csv"))
            {
                string fileName = "melmetro.csv";
                if (requestedFileName != null)
                {
                    fileName = requestedFileName;
                }
                else if (title != null)
                {
                    fileName = title + ".csv";
                }
                // The attachment header is added only when the context has a response object.
                if (context.GetResponse("") != null)
                {
                    context.GetResponse("").AddHeader("Content-Disposition", "attachment; filename=" + fileName);
                }
                this.separator = ',';
            }
            else
            {
                string fileName = "melmetro.tsv";
                if (requestedFileName != null)
                {
                    fileName = requestedFileName;
                }
                else if (title != null)
                {
                    fileName = title + ".tsv";
                }
                if (context.GetResponse("") != null)
                {
                    context.GetResponse("").AddHeader("Content-Disposition", "attachment; filename=" + fileName);
                }
                this.separator = '\t';
            }
            string columnList = null;
            // The column list starts after "columnnames" and one more character and runs to the
            // next tab. It is split on commas and each name is lowercased into columnNames.
            if (ScriptHelper.HasOption("columnnames", context.Request))
            {
                string options = context.Request.Options;
                int start = options.IndexOf("columnnames") + "columnnames".Length + 1;
                int end = options.IndexOf('\t', start);
                if (end > start)
                {
                    columnList = TextHelper.Substring(options, start, end);
                }
                else
                {
                    columnList = TextHelper.Substring(options, start);
                }
            }
            if (!StringHelper.IsEmpty(columnList))
            {
                columnNames = new EventQueue();
                string[] names = StringHelper.Split(columnList, true, ',');
                for (int i = 0; i < names.Length; i++)
                {
                    string name = names[i];
                    columnNames.Add((object)name.ToLower());
                }
            }
        }
    }
}
