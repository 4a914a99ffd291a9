/*
 * Generates an .rsd schema script for one SharePoint list. Execute invokes StatementWriter on the
 * list, and Accept turns each returned node into a ColumnDescriptor collected in columns. Only
 * after that call does Execute write each descriptor as an attr element, followed by a GET script
 * that lists items through spsListItems. The file goes to SchemaDirectory or, failing that, the
 * Location connection property, and the result, file path and column count are set as outputs.
 */
using System;
using System.IO;

namespace SharePointProvider
{
	/// <summary>
	/// CREATE SCHEMA
/// </summary>
internal class SchemaGenerator : IOperation, INodeSink
{
	private ListQueryStatement context;
	private ValueList columns = new ValueList();

	public string GetDescription()
	{
		SqlTextBuilder2 info = new SqlTextBuilder2();
		info.Append("<mirorel:info                     \tdesc='Creates the schema for the tables specified at the location defined by the Location connection string property.'>");
		info.Append("<input name='SchemaDirectory' desc='The directory where the schema file will be saved to.'/>");
		info.Append("<input name='Table'           \tdesc='The name of the table to create the schemas for.' />");
		info.Append("<input name='TableDescription' desc='An optional description of the table.'/>");
		info.Append("<output name='Result' \t\t\tdesc='Returns Success or Failure.'/>");
		info.Append("<output name='SchemaFile' \t\tdesc='The generated schema file.'/>");
		info.Append("<output name='Columns' \t\tdesc='The number of columns found.'/>");
		info.Append("</mirorel:info>");
		return info.ToString();
	}

	public void Execute(ListQueryStatement statement)
	{
		context = statement;
		IDataNode2 request = statement.CreateRequest();
		request.Attach(statement.GetInputs());
		SharePointConnection2 connection = (SharePointConnection2)statement.GetObject("connection");
		ConnectionHelper.Prepare(statement, request, connection);
		string table = statement.GetInput("table");
		request.AddEntry("list", table);
		// Reset so that a second Execute does not add to the columns of an earlier call.
		columns = new ValueList();
		((IVisitableStatement)statement).Invoke(new StatementWriter(), request, this);

		string description = context.GetInput("TableDescription");
		// Without a TableDescription, a list called Tasks is described as The SharePoint table
		// Tasks.
		if (description == null || description.Equals(""))
			description = "The SharePoint table " + table;

		string schemaFile = "";
		if (!CamlHelpers.IsNullOrEmpty(statement.GetInput("schemadirectory")))
			schemaFile = statement.GetInput("schemadirectory");
		else
			schemaFile = connection.GetConnectionProperty("location");
		// If neither directory source is set there is nowhere to write, so this fails before any
		// script is built.
		if (CamlHelpers.IsNullOrEmpty(schemaFile))
			throw ErrorFactory.Create("SharePoint Exception", "You must specify the Location connection string property or specify the Schema Directory where the schema file will be written.", new object[0]);
		// Adds the platform separator so the file name is appended inside the directory.
		if (!schemaFile.EndsWith(FileHandle.GetSeparator()))
			schemaFile += FileHandle.GetSeparator();
		string schemaDirectory = Path.GetFullPath(schemaFile);
		schemaFile = schemaFile + table + ".rsd";
		// The file's full path must stay under the directory's full path. A table name such as
		// ..\x, which resolves outside it, throws instead of writing.
		if (!Path.GetFullPath(schemaFile).StartsWith(schemaDirectory, StringComparison.OrdinalIgnoreCase))
			throw ErrorFactory.Create("SharePoint Exception", "The schema file for the table {0} must be written inside the schema directory.", new object[] { table });

		SqlTextBuilder2 script = new SqlTextBuilder2();
		script.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">\n\n");
		script.Append("  <mirorel:info title=\"" + table + "\" description=\"" + description + ".\">\n\n");
		// Key columns get a key attribute. The rows@next paging input and the comment are written
		// once, before the first non-key column.
		bool wroteHeader = false;
		for (int i = 0; i < columns.Size(); i++)
		{
			string key = "";
			ColumnDescriptor column = (ColumnDescriptor)columns.ElementAt(i);
			if (column.isKey)
			{
				key = "' key='true";
			}
			else if (!wroteHeader)
			{
				script.Append("    <input name='rows@next' xs:type='string' description='This is a system column used to page through the results in SharePoint.'/>\n\n\n");
				script.Append("    <!--You may add to or remove from the columns below.-->\n");
				wroteHeader = true;
			}
			// An empty column description falls back to the column name, and the SharePoint type
			// goes into the other attribute.
			script.Append("    <attr name='" + column.name + "' xs:type='" + column.GetXsdType() + key + "' description='" + (column.description.Equals("") ? column.name : column.description) + "' readonly='true' other='" + column.type + "'/>\n");
		}
		script.Append("  </mirorel:info>\n\n\n\n");
		script.Append("<mirorel:script method='GET'>\n");
		script.Append("  <mirorel:set attr='operationname' value='spsListItems'/>\n");
		script.Append("  <mirorel:set attr='list' value='" + table + "'/>\n");
		script.Append("  <mirorel:set attr='maxresults' value=\"[_query.limit | def('')]\"/>\n");
		script.Append("  <mirorel:set attr='filter' value=\"[_input.CAMLQuery | def('')]\"/>\n");
		script.Append("  <mirorel:call op='sharepointadoExecuteOperation' output='outcol'>\n");
		script.Append("    <mirorel:map from='outcol' to='toout' map='* = sps:*' />");
		script.Append("    <mirorel:push item='toout'/>\n");
		script.Append("  </mirorel:call>\n");
		script.Append("\n</mirorel:script>\n\n\n");
		script.Append("</mirorel:script>");
		CamlHelpers.WriteTextFile(context, script.ToString(), schemaFile, false);

		context.SetOutput("result", "success");
		context.SetOutput("schemafile", schemaFile);
		context.SetOutput("columns", columns.Size().ToString());
		context.LogInfo("Schema: " + table + ".rsd", "The schema " + schemaFile + " was created.");
	}

	/// <summary>
	/// Called once per field node from StatementWriter; isKey is left false here.
	/// </summary>
	public void Accept(IDataNode2 node)
	{
		ColumnDescriptor column = new ColumnDescriptor();
		column.type = node.FindText("type");
		column.name = node.FindText("name");
		column.displayName = node.FindText("displayname");
		column.isRequired = CamlHelpers.ParseBool(node.FindText("isrequired"), false);
		column.description = "An automatically generated column representing the " + column.displayName + " field in SharePoint.";
		columns.Add(column);
	}

	internal sealed class ColumnDescriptor
	{
		public string name;
		public string displayName;
		public string type;
		public string description;
		private string xsdType = "";
		public bool isKey = false;
		public bool isRequired = false;

		/// <summary>
		/// Resolves the XSD type on first use and caches it, with the empty string marking a type
		/// not yet resolved.
		/// </summary>
		public string GetXsdType()
		{
			if ("".Equals(xsdType))
				ResolveXsdType();
			return xsdType;
		}

		/// <summary>
		/// For example, Counter maps to integer, Currency to double and DateTime to datetime; any
		/// type not listed, such as Choice, becomes string.
		/// </summary>
		private void ResolveXsdType()
		{
			if ("AllDayEvent".Equals(type) || "Attachments".Equals(type) || "Boolean".Equals(type) || "Recurrence".Equals(type))
				xsdType = "boolean";
			else if ("Counter".Equals(type) || "Integer".Equals(type) || "WorkflowEventType".Equals(type) || "ModStat".Equals(type))
				xsdType = "integer";
			else if ("Currency".Equals(type) || "Number".Equals(type))
				xsdType = "double";
			else if ("DateTime".Equals(type))
				xsdType = "datetime";
			else
				xsdType = "string";
		}
	}
}
}
