/*
 * A procedure that builds a schema script for one table and writes it to a file. Execute calls
 * BuildSchema, which looks up the table's info and columns through the connection. BuildSchema
 * also gathers every input whose key starts with "rsdattr:" into a record, and passes that record,
 * the five op-name inputs and the SimplifyNames flag to QueryHelper.BuildApiScript. Execute writes
 * the returned text to the path in the FileName input, then sets the result output to success and
 * pushes it.
 */
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
  /// <summary>
  /// A stored procedure which converts a single table to schema and stores the schema in the chosen 
  /// file format.
  /// </summary>
  class CreateSchemaProcedure : Document
  {
    /// <summary>
    /// Returns fixed markup that lists the procedure's inputs, which ones are required, and its
    /// single Result output.
    /// </summary>
    public string GetRootElement()
    {
      string info = "<mirorel:info title=\"CreateSchema\" desc=\"Creates a schema file for the specified table.\">\r\n  <input name=\"TableName\"       desc=\"The name of the table.\" required=\"True\"/>\r\n  <input name=\"FileName\"        desc=\"The full file path and name of the schema to generate.\" required=\"True\"/>\r\n  <input name=\"SimplifyNames\"   desc=\"Whether to output simple names for columns or not. Default is to simplify.\"/>\r\n  <input name=\"GetOp\"           desc=\"The name of the op used for executing a get.\"/>\r\n  <input name=\"PostOp\"          desc=\"The name of the op used for executing an insert.\"/>\r\n  <input name=\"MergeOp\"         desc=\"The name of the op used for executing an update.\"/>\r\n  <input name=\"DeleteOp\"        desc=\"The name of the op used for executing a delete.\"/>\r\n  <input name=\"GetDeletedOp\"    desc=\"The name of the op used for executing a getdeleted.\"/>\r\n  <output name=\"Result\"      desc=\"Returns Success or Failure.\"/>\r\n</mirorel:info>";

      return info;
    }

    public virtual void Execute(HttpClientHelper mf)
    {
      string schema = BuildSchema(mf);

      ConnectionStringUtil.WriteSchemaFile(mf, schema, mf.GetInput("FileName"), false);

      mf.SetOutput("result", "success");
      mf.PushOutput();
    }

    private string BuildSchema(HttpClientHelper mf)
    {
      IDataConnection connection = (IDataConnection)mf.GetObject("connection");
      string tableName = mf.GetInput("TableName");
      try {
        // The property is set to true around the table and column lookups and back to false after
        // them. Any exception from setting it is caught and dropped, so the lookups run either
        // way.
        connection.SetConnectionProperty("_ignore_generateschemafiles", "true");
      }
      catch (Exception e) {
      }
      TableInfo tableInfo = QueryHelper.GetTableInfo(mf, tableName, true);
      ColumnInfo[] columns = QueryHelper.ListColumns(connection, tableName);
      try {
        connection.SetConnectionProperty("_ignore_generateschemafiles", "false");
      }
      catch (Exception e) {
      }

      HttpHeaderSet opMapping = mf.NewRecord();
      // Every input named "rsdattr:<x>" is copied into the record under "<x>". For example, input
      // "rsdattr:title" with value "T" becomes record key "title" with value "T".
      string[] attrs = mf.GetInputSet().FindKeys("rsdattr:*");
      for (int i = 0; i < attrs.Length; i++) {
        string str = attrs[i];
        string v = str.Substring("rsdattr:".Length);
        opMapping.Set(v, mf.GetInput(str));
      }
      
      // True is passed as the default, matching the input description that names are simplified
      // unless the caller asks otherwise.
      bool simplify = ConnectionStringUtil.ParseBool(mf.GetInput("SimplifyNames"), true);
      string schema = QueryHelper.BuildApiScript(tableInfo, columns, opMapping, 
                                          mf.GetInput("GetOp"), mf.GetInput("PostOp"), mf.GetInput("MergeOp"), mf.GetInput("DeleteOp"), mf.GetInput("GetDeletedOp"), 
                                          simplify);
      return schema;
    }
  }
}
