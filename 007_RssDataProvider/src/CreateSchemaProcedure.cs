/*
 * Builds a schema file for the feed table from two other procedures: ListTablesProcedure supplies
 * the default table name and ListColumnsProcedure supplies the column rows. Both run with the same
 * options this procedure received. The output path comes from the filename option, or is derived
 * from Location and the table name. The result is one pushed row.
 */
namespace RssDataProvider
{
    using System;
    using System.IO;

    /// <summary>
    /// Writes the feed table's schema file: the table's name and each column with its type, size,
    /// key flag and the xPath it is read at, into the folder of the Location setting (or the file
    /// given). Pushes one row with the file's path.
    /// </summary>
    internal class CreateSchemaProcedure : ProcedureBase, IOperation
    {
        private const string SchemaNamespace = "http://www.xmlops.example/ns?XmlOps/v2/";

        public string GetDescription() => "<mirorel:info desc='Generates a schema file for the feed table.'> <input name=tablename desc='The name of the table; the feed title by default.' /><input name=filename desc='The file to write; the table name with the .rsd extension in Location by default.' /><output name='filename' desc='The file written.' /></mirorel:info>";

        public void Execute(ConfigSource p0)
        {
            InitArgs(p0);
            string table = m_cOps.Get("tablename");
            if (StringUtil2.IsNullOrEmpty(table))
            {
                ResultRows tables = new ResultRows();
                // Only the first listed table is used. When the listing is empty, the name falls
                // back to "Feed".
                Ops.Exec(new ListTablesProcedure(), new ConfigReader(m_cOps), tables);
                table = tables.Rows.Count > 0 ? tables.Rows[0].Get("tablename") : "Feed";
            }
            ResultRows columns = new ResultRows();
            // Each row this listing pushes becomes one attr element below, in the listed order.
            Ops.Exec(new ListColumnsProcedure(), new ConfigReader(m_cOps), columns);

            string file = m_cOps.Get("filename");
            if (StringUtil2.IsNullOrEmpty(file))
            {
                // An unset Location means the current directory. Environment variables in it are
                // expanded, and CreateDirectory leaves an existing folder as it is.
                string folder = Environment.ExpandEnvironmentVariables(StringUtil2.IfEmpty(Connection.GetConnectionProperty("Location"), "."));
                Directory.CreateDirectory(folder);
                // For example, table "Feed" with no Location gives Feed.rsd in the current
                // directory.
                file = Path.Combine(folder, table + ".rsd");
            }

            XmlWriterHandle writer = new XmlWriterHandle();
            writer.SetStream(StringUtil2.OpenOutput(p0, file, false));
            writer.WriteElement("mirorel:script", SchemaNamespace);
            writer.WriteElement("mirorel:info", SchemaNamespace);
            writer.WriteAttribute("title", "", table);
            writer.WriteAttribute("desc", "", "The items of the feed.");
            writer.WriteAttribute("format", "", StringUtil2.IfEmpty(Connection.GetConnectionProperty("Format"), "RSS"));
            writer.WriteAttribute("uri", "", m_cOps.Get("uri"));
            foreach (ConfigReader column in columns.Rows)
            {
                writer.WriteElement("attr", "");
                writer.WriteAttribute("name", "", column.Get("ColumnName"));
                writer.WriteAttribute("type", "", column.Get("DataTypeName"));
                writer.WriteAttribute("size", "", column.Get("ColumnSize"));
                // An empty IsKey is written as "false", while the other column attributes are
                // written as they come, even when empty.
                writer.WriteAttribute("key", "", StringUtil2.IfEmpty(column.Get("IsKey"), "false"));
                writer.WriteAttribute("readonly", "", column.Get("IsReadOnly"));
                writer.WriteAttribute("xpath", "", column.Get("other:xPath"));
                // The valueformat attribute is added only for columns that carry one.
                if (!StringUtil2.IsNullOrEmpty(column.Get("other:valueFormat")))
                {
                    writer.WriteAttribute("valueformat", "", column.Get("other:valueFormat"));
                }
                writer.EndElement();
            }
            writer.Flush();

            // The pushed row has a single filename value holding the path actually written.
            Ops.Add("filename", file);
            Ops.PushRow();
        }
    }
}
