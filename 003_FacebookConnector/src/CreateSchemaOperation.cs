/*
 * Builds a schema document for one table and passes it, with the FileName input that the
 * description calls the full path of the schema to generate, to Strings.p. Execute first calls
 * BuildSchema and then reports success. BuildSchema takes the connection from the context and
 * reads table and column info through DataTypeConverter while a connection property is briefly
 * switched. It then collects rsdattr: inputs as attributes and hands everything, with the five
 * op-name inputs, to DataTypeConverter.U.
 */
using EvdeFen.Sql;
using System;

namespace FacebookConnector
{
    /// <summary>
    /// CreateSchema (MIROREL)
    /// Generate a schema file for the specified table.
    /// </summary>
    class CreateSchemaOperation : IRequestHandler
    {
        /// <summary>
        /// Returns the operation's self-description as an mirorel:info block listing its inputs and its
        /// single Result output. Only TableName and FileName are marked required.
        /// </summary>
        public String GetDescription() {
            // BuildSchema reads the inputs named here from the context; rsdattr: inputs are read
            // as well, although they are not listed.
            String info = "<mirorel:info title=\"CreateSchema\" desc=\"Creates a schema file for the specified table.\">";
info     += "\r\n  <input name=\"TableName\"       desc=\"The name of the table.\" required=\"True\"/>";
info     += "\r\n  <input name=\"FileName\"        desc=\"The full file path and name of the schema to generate.\" required=\"True\"/>";
info     += "\r\n  <input name=\"SimplifyNames\"   desc=\"Whether to output simple names for columns or not. Default is to simplify.\"/>";
info     += "\r\n  <input name=\"GetOp\"           desc=\"The name of the op used for executing a get.\"/>";
info     += "\r\n  <input name=\"PostOp\"          desc=\"The name of the op used for executing an insert.\"/>";
info     += "\r\n  <input name=\"MergeOp\"         desc=\"The name of the op used for executing an update.\"/>";
info     += "\r\n  <input name=\"DeleteOp\"        desc=\"The name of the op used for executing a delete.\"/>";
info     += "\r\n  <input name=\"GetDeletedOp\"    desc=\"The name of the op used for executing a getdeleted.\"/>";
info     += "\r\n  <output name=\"Result\"      desc=\"Returns Success or Failure.\"/>";
info     += "\r\n</mirorel:info>";
            return info;
        }
        /// <summary>
        /// Any exception from BuildSchema or Strings.p propagates, so the success output is set
        /// only after both return, and context.iU() is called last.
        /// </summary>
        public virtual void Execute(IRequestContext context) {
            string schema = BuildSchema(context);
            Strings.p(context, schema, context.GetInput("FileName"), false);
            context.SetOutput("result", "success");
            context.iU();
        }
        private string BuildSchema(IRequestContext context) {
            // The connection item must be an IDataConnection, or the cast throws
            // InvalidCastException.
            IDataConnection connection = (IDataConnection) context.GetItem("connection");
            string tableName = context.GetInput("TableName");
            try {
                // _ignore_generateschemafiles is true only around the two DataTypeConverter reads
                // and is set back to false after them; a failure while setting it is swallowed so
                // the schema is still built.
                connection.SetConnectionProperty("_ignore_generateschemafiles", "true");
            } catch (Exception) {}
            TableInfo table = DataTypeConverter.F(context, tableName, true);
            EvdeFen.Sql.ColumnInfo[] columns = DataTypeConverter.T(connection, tableName);
            try {
                connection.SetConnectionProperty("_ignore_generateschemafiles", "false");
            } catch (Exception) {}
            IParameterBag attributes = context.iX();
            // Each name returned for the rsdattr:* pattern becomes an attribute without its
            // prefix, e.g. rsdattr:version is stored as version with that input's value.
            string[] attributeNames = context.iK().wa("rsdattr:*");
            for (int index = 0; index < attributeNames.Length; index++) {
                string attributeName = attributeNames[index];
                attributes.Set(attributeName.Substring("rsdattr:".Length), context.GetInput(attributeName));
            }
            // The SimplifyNames input goes to Strings.xj together with true; the description
            // documents simplifying as the default.
            bool simplifyNames = Strings.xj(context.GetInput("SimplifyNames"), true);
            string schema = DataTypeConverter.U(table, columns, attributes, context.GetInput("GetOp"), context.GetInput("PostOp"), context.GetInput("MergeOp"), context.GetInput("DeleteOp"), context.GetInput("GetDeletedOp"), simplifyNames);
            return schema;
        }
    }
}
