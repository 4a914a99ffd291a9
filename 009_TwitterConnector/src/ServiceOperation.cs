/*
 * Describes one operation of a scripted service from the service's metadata and serves that
 * description in many output forms. Load runs an InfoParser in meta-only mode over a script. The
 * parser calls back into ReadMetaElements for each info, input, attr, ns and output element, which
 * fills the shared lists Inputs, Attributes and Outputs, the parallel NamespacePrefixes and
 * NamespaceUris lists, and the operation-level fields. Respond then chooses a renderer from
 * context.Options.Format, or by default streams one row per summary, data attribute, input,
 * namespace and output through context.InvokeCallback. BuildInfoItem and BuildSummary check a
 * call's input against the loaded definitions, fill meta attributes and return a new info item, so
 * they rely on Load having filled the lists first.
 */
using System;

namespace Twitter.Connector
{
	internal sealed partial class ServiceOperation : ServiceBase
	{
		/// <summary>
		/// Starts with empty definition lists so every renderer can count them before any Load has
		/// run. serviceName comes from InfoCheck.GetNameUnder for the given protocol, and it is the
		/// name every exception raised in this class reports. Name is stored as given and is what
		/// GetOperationName returns in all but one case.
		/// </summary>
		public ServiceOperation(string protocol, string name)
		{
			serviceName = InfoCheck.GetNameUnder(protocol);
			Inputs = new ItemList();
			Outputs = new ItemList();
			Attributes = new ItemList();
			NamespacePrefixes = new ItemList();
			NamespaceUris = new ItemList();
			Name = name;
		}

		/// <summary>
		/// Maps the three-state validate setting to a bool: -1 means unset and falls back to
		/// ValidateDefault, 1 means on, and 0 or any other value means off. For example, -1 with
		/// ValidateDefault false gives false, and 1 gives true. Callers OR the operation's setting
		/// with the argument's setting, so either one being on turns on the IsSafeValue check.
		/// </summary>
		private bool IsValidationEnabled(int setting)
		{
			bool enabled = (setting == -1 ? ValidateDefault : setting == 1);
			return enabled;
		}

		public string GetName()
		{
			return Name;
		}

		/// <summary>
		/// Returns Name, except when Name is the one fixed name tested here and Title is non-empty;
		/// then Title is used as the display name. For example, Name "search" with Title "Search"
		/// still gives "search". The result appears in sheet names, download file names, error
		/// messages and the _opname meta attribute, so changing it changes all of them.
		/// </summary>
		private string GetOperationName()
		{
			if(Helpers.IsNullOrEmpty(Title) || !Name.Equals("MIRORELOperation"))
			{
				return Name;
			}
			return Title;
		}

		/// <summary>
		/// Builds one two-cell worksheet row holding a name and then its value, each XML-escaped so
		/// that free input text can sit inside the Data element. BuildExcelQuery appends these rows
		/// directly under its header row, so the parameter at list index i lands on sheet row i+2.
		/// Its query formulas depend on that position.
		/// </summary>
		private TextBuilder BuildExcelRow(string name, string value)
		{
			TextBuilder row = new TextBuilder();
			row.Append("\n   <Row ss:AutoFitHeight='0'>");
			row.Append("\n    <Cell><Data ss:Type='String'>" + Helpers.EscapeXml(name) + "</Data></Cell>");
			row.Append("\n    <Cell><Data ss:Type='String'>" + Helpers.EscapeXml(value) + "</Data></Cell>");
			row.Append("\n   </Row>");
			return row;
		}

		/// <summary>
		/// Builds the plain-text usage page for the infocon format. When there are no data
		/// attributes, it lists the inputs in a required section and an optional section, writing
		/// each section only if it has an entry, and then lists the outputs. When any data
		/// attributes exist, it lists only those and ignores inputs and outputs. The output and
		/// attribute headings are written inside their loops at index 0, so an empty list prints no
		/// heading at all.
		/// </summary>
		private string BuildUsageText()
		{
			string text = "";
			bool hasOptional = false;
			bool hasRequired = false;
			string required = "";
			string optional = "";
			text += "\n\n Usage Info \n";
			text += "-------------\n\n";
			// Each label goes through FormatLabel, which pads it to a fixed width so that the
			// values line up in one column.
			text = text + " " + FormatLabel("Name") + GetOperationName() + "\n";
			text = text + " " + FormatLabel("Description") + Description + "\n";
			text = text + " " + FormatLabel("Methods") + Methods + "\n";
			// The two kinds of operation are mutually exclusive here: the presence of data
			// attributes decides which lists the page shows.
			if(Attributes.Count() == 0)
			{
				for(int i = 0; i < Inputs.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Inputs.Get(i);
					if(argument.Required)
					{
						hasRequired = true;
						required += FormatArgument(argument);
					}
					else
					{
						optional += FormatArgument(argument);
						hasOptional = true;
					}
				}
				if(hasRequired)
				{
					text += "\n Required Input Attributes ";
					text += "\n---------------------------\n\n";
					text += required;
				}
				if(hasOptional)
				{
					text += "\n Optional Input Attributes ";
					text += "\n---------------------------\n\n";
					text += optional;
				}
				for(int i = 0; i < Outputs.Count(); i++)
				{
					if(i == 0)
					{
						text += "\n Output Attributes ";
						text += "\n-------------------\n\n";
					}
					text += FormatArgument((OperationArgument)Outputs.Get(i));
				}
			}
			else
			{
				for(int i = 0; i < Attributes.Count(); i++)
				{
					if(i == 0)
					{
						text += "\n Data Attributes ";
						text += "\n-------------------\n\n";
					}
					text += FormatArgument((OperationArgument)Attributes.Get(i));
				}
			}
			return text;
		}

		/// <summary>
		/// Produces a spreadsheet XML workbook whose web query posts the operation's parameters
		/// back to this script and loads the first HTML table of the response into a named result
		/// range. Parameter names and values are first gathered into the parallel lists names and
		/// values. Each gathered entry then gets a visible row, a post-string entry and a query
		/// Parameter, all in the same order.
		/// </summary>
		private string BuildExcelQuery(Item input, string format)
		{
			ItemList names = new ItemList();
			ItemList values = new ItemList();
			// The result range is one column wide per declared output. With no outputs it falls
			// back to ten columns.
			int columns = Outputs.Count();
			if(columns == 0)
			{
				columns = 10;
			}
			// format is "@html" or "@html-x", as chosen by Respond, and it is appended after the
			// question mark of the script address.
			string url = Helpers.ScriptAddress() + "?" + format;
			string postString = "";
			bool first = true;
			// Every attribute of the incoming item is copied except names that start with '@'.
			// Each value of a multi-valued attribute becomes its own row, so key q with values a
			// and b adds two rows and two post-string entries.
			ItemList keys = input.GetNames("*");
			for(int i = 0; i < keys.Count(); i++)
			{
				string key = (string)keys.Get(i);
				if(key.StartsWith("@"))
				{
					continue;
				}
				ItemList keyValues = input.GetValues(key, true);
				for(int j = 0; j < keyValues.Count(); j++)
				{
					names.Add(key);
					values.Add((string)keyValues.Get(j));
					if(!first)
					{
						// The post string ends up as XML element text, so the separator ampersand
						// and the quotes below are written already entity-escaped.
						postString += "&amp;";
					}
					string encodedKey = Helpers.EscapeXml(key);
					// Each entry has the form key=["keyN","key"] with entity-encoded quotes, where
					// N is the 1-based position of this value among the key's own values. For
					// example, the second value of q gives q=["q2","q"].
					postString = postString + encodedKey + "=[&quot;" + encodedKey + (j + 1) + "&quot;,&quot;" + encodedKey + "&quot;]";
					first = false;
				}
			}
			// Next come the declared inputs the request did not supply, so the sheet shows the
			// parameters a caller still has to fill in. Inputs whose name does not parse, or that
			// take all values or a pattern, are skipped because they have no single cell. Optional
			// inputs without a default are skipped as well, and a name already gathered is not
			// repeated. A required input with no default gets an empty value cell.
			for(int i = 0; i < Inputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Inputs.Get(i);
				KnownAttribute attribute = Helpers.ParseAttributeName(argument.Name);
				if(attribute == null || attribute.AllValues || attribute.IsPattern)
				{
					continue;
				}
				if(!argument.Required && argument.Default == null)
				{
					continue;
				}
				if(names.Contains(argument.Name))
				{
					continue;
				}
				names.Add(argument.Name);
				values.Add((argument.Default == null) ? "" : argument.Default);
				if(!first)
				{
					postString += "&amp;";
				}
				string encodedName = Helpers.EscapeXml(argument.Name);
				postString = postString + encodedName + "=[&quot;" + encodedName + "&quot;,&quot;" + encodedName + "&quot;]";
				first = false;
			}
			// The header row is row 1 and the parameters fill rows 2 to n+1, so the result range
			// starts two empty rows later. For three parameters that is row 7. With no parameters
			// there is no header, and the range is row 4.
			int resultRow = names.Count() + 4;
			TextBuilder sheet = new TextBuilder();
			sheet.Append("\n<?xml version='1.0'?>");
			sheet.Append("\n<?mso-application progid='Excel.Sheet'?>");
			sheet.Append("\n<Workbook xmlns='urn:schemas-microsoft-com:office:spreadsheet'");
			sheet.Append("\n xmlns:o='urn:schemas-microsoft-com:office:office'");
			sheet.Append("\n xmlns:x='urn:schemas-microsoft-com:office:excel'");
			sheet.Append("\n xmlns:ss='urn:schemas-microsoft-com:office:spreadsheet'");
			sheet.Append("");
			sheet.Append("\n <DocumentProperties xmlns='urn:schemas-microsoft-com:office:office'>");
			sheet.Append("\n  <Author>MelmeTro Excel Generator</Author>");
			sheet.Append("\n  <LastAuthor>MelmeTro Excel Generator</LastAuthor>");
			sheet.Append("\n  <Created>" + Helpers.XmlNow() + "</Created>");
			sheet.Append("\n  <Company>MelmeTro</Company>");
			sheet.Append("\n  <Version>12.00</Version>");
			sheet.Append("\n </DocumentProperties>");
			sheet.Append("\n <Styles>");
			sheet.Append("\n  <Style ss:ID='s82'>");
			sheet.Append("\n   <Borders>");
			sheet.Append("\n    <Border ss:Position='Bottom' ss:LineStyle='Continuous' ss:Weight='1' />");
			sheet.Append("\n   </Borders>");
			sheet.Append("\n   <Font ss:FontName='Calibri' x:Family='Swiss' ss:Size='11' ss:Color='#000000' ss:Bold='1'/>");
			sheet.Append("\n  </Style>");
			sheet.Append("\n  <Style ss:ID='s83'>");
			sheet.Append("\n   <Borders>");
			sheet.Append("\n    <Border ss:Position='Bottom' ss:LineStyle='Continuous' ss:Weight='1' />");
			sheet.Append("\n   </Borders>");
			sheet.Append("\n   <Font ss:FontName='Calibri' x:Family='Swiss' ss:Size='11' ss:Color='#000000' ss:Italic='1'/>");
			sheet.Append("\n  </Style>");
			sheet.Append("\n </Styles>");
			sheet.Append("\n");
			// The worksheet name is also the sheet reference used in the named range and in every
			// parameter formula, so all of them must use the same GetOperationName value.
			sheet.Append("\n <Worksheet ss:Name='" + GetOperationName() + "'>");
			sheet.Append("\n  <Names>");
			// The named range covers a single row, from column 1 to the computed column count, and
			// the QueryTable below refers to it by name.
			sheet.Append("\n   <NamedRange ss:Name='MelmeTro_Result_Range' ss:RefersTo='=" + GetOperationName() + "!R" + resultRow + "C1:R" + resultRow + "C" + columns + "'/>");
			sheet.Append("\n  </Names>");
			sheet.Append("\n  <Table ss:ExpandedColumnCount='40' ss:ExpandedRowCount='80' x:FullColumns='1' x:FullRows='1' ss:DefaultRowHeight='15'>");
			// The styled header row is written only before the first parameter, so zero parameters
			// leave the table with no rows. The 25 empty cells carry the header's bottom-border
			// style across the row.
			for(int i = 0; i < names.Count(); i++)
			{
				if(i == 0)
				{
					sheet.Append("\n   <Row ss:AutoFitHeight='0'>");
					sheet.Append("\n    <Cell ss:StyleID='s82'><Data ss:Type='String'>Input Parameters</Data></Cell>");
					sheet.Append("\n    <Cell ss:StyleID='s83'><Data ss:Type='String'>(Please enable data connections to retrieve data from the service.)</Data></Cell>");
					for(int cell = 0; cell < 25; cell++)
					{
						sheet.Append("\n    <Cell ss:StyleID='s83'/>");
					}
					sheet.Append("\n   </Row>");
				}
				sheet.Append(BuildExcelRow((string)names.Get(i), (string)values.Get(i)));
			}
			sheet.Append("\n  </Table>");
			sheet.Append("\n  <QueryTable xmlns='urn:schemas-microsoft-com:office:excel'>");
			sheet.Append("\n   <RefreshOnFileOpen/>");
			sheet.Append("\n   <Name>MelmeTro_Result_Range</Name>");
			sheet.Append("\n   <AutoFormatFont/>");
			sheet.Append("\n   <AutoFormatPattern/>");
			sheet.Append("\n   <QuerySource>");
			sheet.Append("\n    <QueryType>Web</QueryType>");
			sheet.Append("\n    <EnableRedirections/>");
			sheet.Append("\n    <RefreshedInXl9/>");
			sheet.Append("\n    <URLString x:HRef='" + url + "'/>");
			sheet.Append("\n    <WebPostString>" + postString + "</WebPostString>");
			sheet.Append("\n    <HTMLTables>");
			sheet.Append("\n     <Number>1</Number>");
			sheet.Append("\n    </HTMLTables>");
			sheet.Append("\n    <VersionLastEdit>3</VersionLastEdit>");
			sheet.Append("\n    <VersionLastRefresh>3</VersionLastRefresh>");
			// One query Parameter per gathered name, whose formula reads column 2 of row i+2. That
			// cell is the value cell BuildExcelRow wrote for the same index, which is why the
			// gathering order and the row order must match.
			for(int i = 0; i < names.Count(); i++)
			{
				string name = (string)names.Get(i);
				sheet.Append("\n    <Parameter>");
				sheet.Append("\n     <Name>" + Helpers.EscapeXml(name) + (i + 1) + "</Name>");
				sheet.Append("\n     <SQLType>Character</SQLType>");
				sheet.Append("\n     <ParameterType>Formula</ParameterType>");
				sheet.Append("\n     <Formula>" + GetOperationName() + "!R" + (i + 2) + "C2</Formula>");
				sheet.Append("\n     <NonDefaultName/>");
				sheet.Append("\n     <RefreshOnChange/>");
				sheet.Append("\n    </Parameter>");
			}
			sheet.Append("\n   </QuerySource>");
			sheet.Append("\n  </QueryTable>");
			sheet.Append("\n </Worksheet>");
			sheet.Append("\n</Workbook>");
			return sheet.ToString();
		}

		private string BuildPhoneHtml()
		{
			TextBuilder html = new TextBuilder();
			string title = Title;
			if(title == null)
			{
				title = GetOperationName();
			}
			html.Append(HtmlBuilder.PageStart(title));
			html.Append("<div data-role=\"page\">\n  <div data-role=\"header\">\n");
			html.Append("    <h1>").Append(title).Append("</h1>\n");
			html.Append("  </div>\n");
			html.Append("  <p>").Append(Description).Append("</p>\n");
			TextBuilder required = new TextBuilder();
			TextBuilder optional = new TextBuilder();
			for(int i = 0; i < Inputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Inputs.Get(i);
				KnownAttribute attribute = Helpers.ParseAttributeName(argument.Name);
				if(attribute == null || attribute.AllValues || attribute.IsPattern)
				{
					continue;
				}
				string field = HtmlBuilder.InputField(argument.Name, "id" + i, argument.Style, argument.Default, argument.Description, argument.Values);
				if(argument.Required)
				{
					required.Append(field);
				}
				else
				{
					optional.Append(field);
				}
			}
			html.Append("  <form action=\"").Append(Helpers.ScriptAddress() + "?@phone").Append("\" method=\"post\">\n");
			// Required fields get a plain heading, while optional fields go into a collapsed
			// section. Each block is written only when at least one field went into it.
			if(required.Length() > 0)
			{
				html.Append("    <h3>Required Parameters</h3>\n");
				html.Append(required);
			}
			if(optional.Length() > 0)
			{
				html.Append("    <div data-role=\"collapsible\" data-collapsed=\"true\">\n      <h3>Optional Parameters</h3>\n");
				html.Append(optional);
				html.Append("</div>\n");
			}
			html.Append("    <div data-role=\"fieldcontain\">\n      <button type=\"submit\" data-theme=\"a\">Submit</button>\n    </div>\n  </form>\n");
			html.Append(HtmlBuilder.PageEnd());
			return html.ToString();
		}

		/// <summary>
		/// Replaces Inputs, Outputs and Attributes with empty lists and reparses the script for
		/// metadata only. The namespace lists, OtherInfo and the operation-level fields are not
		/// reset, so loading twice keeps earlier namespaces and extra info. A null or empty script
		/// leaves everything untouched. Any exception from parsing is swallowed, leaving the lists
		/// with whatever was read before the failure.
		/// </summary>
		public void Load(string script)
		{
			if(!Helpers.IsNullOrEmpty(script))
			{
				Inputs = new ItemList();
				Outputs = new ItemList();
				Attributes = new ItemList();
				try
				{
					// This object is passed as both callback targets, so the parser reports each
					// meta element to ReadMetaElements. The field must be assigned before Parse
					// runs, because ReadMetaElements reads parser.Current to get the element's
					// attributes.
					parser = new InfoParser(this, this);
					parser.SetMetaOnly(true);
					parser.Parse(script);
				}
				catch(Exception)
				{
				}
			}
		}

		/// <summary>
		/// Writes a description of the operation in the form named by context.Options.Format. Each
		/// named format renders one whole document into context.Options.Response as bytes. Several
		/// of them also set headers on the item returned by GetItem(""). A null or unknown format
		/// falls through to the default branch, which fills meta attributes and streams rows
		/// through InvokeCallback.
		/// </summary>
		public void Respond(ExecutionContext context)
		{
			if(context.Options.Format != null && context.Options.Format.Equals("infocon"))
			{
				string usage = BuildUsageText();
				context.Options.Response = ByteEncoder.GetBytes(usage);
			}
			else if(context.Options.Format != null && context.Options.Format.Equals("wsdl"))
			{
				string wsdl = new WsdlGenerator().Generate(this, context.GetInput());
				context.Options.Response = ByteEncoder.GetBytes(wsdl);
			}
			else if(context.Options.Format != null && context.Options.Format.Equals("googlegadgetinfo"))
			{
				string gadget = BuildGadgetXml();
				// The header item is checked for null before headers are set, so a context without
				// one still gets the gadget body.
				if(context.GetItem("") != null)
				{
					context.GetItem("").SetAttribute("Content-Type", "application/xml");
				}
				context.Options.Response = ByteEncoder.GetBytes(gadget);
			}
			else if(context.Options.Format != null && context.Options.Format.Equals("iqy"))
			{
				// The ex_non_rss option switches the query URL from @html to @html-x. The download
				// is named after the operation with an .xml extension.
				string format = "@html";
				if(Helpers.HasOption("ex_non_rss", context.Options))
				{
					format = "@html-x";
				}
				string query = BuildExcelQuery(context.GetInput(), format);
				if(context.GetItem("") != null)
				{
					context.GetItem("").SetAttribute("Content-Type", "application/vnd.ms-excel");
					context.GetItem("").SetAttribute("Content-Disposition", "attachment; filename=" + GetOperationName() + ".xml");
				}
				context.Options.Response = ByteEncoder.GetBytes(query);
			}
			else if(context.Options.Format != null && context.Options.Format.Equals("infoxml"))
			{
				string info = BuildXmlInfo();
				context.Options.Response = ByteEncoder.GetBytes(info);
			}
			else if(context.Options.Format != null && context.Options.Format.Equals("info-j"))
			{
				// The JSON branch sets a UTF-8 JSON content type before building the body.
				context.GetItem("").SetAttribute("Content-Type", "application/json;charset=utf-8");
				string info = BuildJsonInfo();
				context.Options.Response = ByteEncoder.GetBytes(info);
			}
			else if(context.Options.Format != null && context.Options.Format.Equals("phoneinfo"))
			{
				string info = BuildPhoneHtml();
				context.Options.Response = ByteEncoder.GetBytes(info);
			}
			else
			{
				// The default branch: title falls back to the operation name, and description
				// falls back to a generated sentence naming the operation, whenever either field
				// is null or empty.
				string title;
				string description;
				if(Title != null && !Title.Equals(""))
				{
					title = Title;
				}
				else
				{
					title = GetOperationName();
				}
				if(Description != null && !Description.Equals(""))
				{
					description = Description;
				}
				else
				{
					description = "Usage information for the operation " + GetOperationName() + ".";
				}
				// When DescribesApi is set, the description is replaced by the three
				// NoInfoMessages joined with trailing spaces, even if a Description was defined.
				if(DescribesApi)
				{
					description = "";
					for(int i = 0; i < NoInfoMessages.Length; i++)
					{
						description = description + NoInfoMessages[i] + " ";
					}
				}
				// These meta attributes are set whether or not Format asks for a summary row.
				// TreatAs and Url may be null here.
				Item meta = context.GetMeta();
				meta.SetAttribute("rss:title", title);
				meta.SetAttribute("rss:description", description);
				meta.SetAttribute("info:methods", Methods);
				meta.SetAttribute("info:keywords", Keywords);
				meta.SetAttribute("info:url", Url);
				meta.SetAttribute("info:treatas", TreatAs);
				meta.SetAttribute("info:properties", Properties);
				meta.SetAttribute("info:connection", Connection);
				meta.SetAttribute("info:restrictuser", RestrictUser);
				meta.SetAttribute("info:restrictrole", RestrictRole);
				// A single output item is reused for every row, and each later loop clears it with
				// RemoveMatching("*") before filling it, so attributes from one row do not carry
				// into the next.
				Item output = context.GetOutputItem();
				output.DeclareNamespace("info", "http://www.connector.example/ns/v2/info");
				// Only a Format equal to ModeFull emits the summary row. It carries the same
				// operation fields as the meta, plus one other:key attribute for each OtherInfo
				// entry.
				if(Format == ModeFull)
				{
					output.SetAttribute("info:type", "summary");
					output.SetAttribute("info:name", title);
					output.SetAttribute("info:title", title);
					output.SetAttribute("info:description", description);
					output.SetAttribute("info:methods", Methods);
					output.SetAttribute("info:keywords", Keywords);
					output.SetAttribute("info:url", Url);
					output.SetAttribute("info:treatas", TreatAs);
					output.SetAttribute("info:properties", Properties);
					output.SetAttribute("info:connection", Connection);
					output.SetAttribute("info:restrictuser", RestrictUser);
					output.SetAttribute("info:restrictrole", RestrictRole);
					Cursor cursor = OtherInfo.GetCursor();
					while(cursor.MoveNext())
					{
						string key = (string)cursor.GetCurrent();
						string value = (string)OtherInfo.Get(key);
						output.SetAttribute("other:" + key, value);
					}
					context.InvokeCallback(output);
				}
				// Data attribute rows are emitted whenever any attributes exist, whatever the
				// Format. Names that pass NameFilter are remembered in dataNames, so an input with
				// the same name is not listed again as an input row.
				ItemList dataNames = new ItemList();
				if(Attributes.Count() != 0)
				{
					for(int i = 0; i < Attributes.Count(); i++)
					{
						// Clearing happens before the filter test, so a skipped attribute leaves
						// the item empty rather than holding the previous row.
						output.RemoveMatching("*");
						OperationArgument argument = (OperationArgument)Attributes.Get(i);
						if(!Helpers.MatchesPattern(argument.Name, NameFilter))
						{
							continue;
						}
						output.SetAttribute("info:type", "data");
						output.SetAttribute("info:name", argument.Name);
						dataNames.Add(argument.Name);
						output.SetAttribute("info:datatype", argument.Type);
						output.SetAttribute("info:description", argument.Description);
						output.SetAttribute("info:required", argument.Required ? "true" : "false");
						// bool.ToString writes these flags as "True" and "False", while
						// info:required uses lower case, so consumers see both spellings.
						output.SetAttribute("info:iskey", argument.IsKey.ToString());
						output.SetAttribute("info:isreadonly", argument.ReadOnly.ToString());
						output.SetAttribute("info:normalized", argument.Normalized.ToString());
						output.SetAttribute("info:isnullable", argument.IsNullable.ToString());
						output.SetAttribute("info:properties", argument.Property);
						output.SetAttribute("info:columnsize", argument.ColumnSize);
						output.SetAttribute("info:precision", argument.Precision);
						output.SetAttribute("info:other", argument.Other);
						output.SetAttribute("info:alias", argument.Alias);
						output.SetAttribute("info:scale", argument.Scale);
						output.SetAttribute("info:references", argument.Reference);
						output.SetAttribute("info:relationships", argument.Relationships);
						if(argument.Values != null && argument.Values.Count() > 0)
						{
							output.SetAttribute("info:value", argument.Values);
						}
						output.SetAttribute("info:default", argument.Default);
						Cursor cursor = argument.OtherAttributes.GetCursor();
						while(cursor.MoveNext())
						{
							string key = (string)cursor.GetCurrent();
							string value = (string)argument.OtherAttributes.Get(key);
							output.SetAttribute("other:" + key, value);
						}
						context.InvokeCallback(output);
					}
				}
				// Input rows appear for Format values 0 and 1. ModeSummary shares the value 1 with
				// ModeNoInputs, so either constant selects this branch.
				if(Format == ModeFull || Format == ModeNoInputs)
				{
					for(int i = 0; i < Inputs.Count(); i++)
					{
						output.RemoveMatching("*");
						OperationArgument argument = (OperationArgument)Inputs.Get(i);
						if(!Helpers.MatchesPattern(argument.Name, NameFilter) || dataNames.Contains(argument.Name))
						{
							continue;
						}
						output.SetAttribute("info:type", "input");
						output.SetAttribute("info:name", argument.Name);
						output.SetAttribute("info:datatype", argument.Type);
						output.SetAttribute("info:description", argument.Description);
						output.SetAttribute("info:required", argument.Required ? "true" : "false");
						// A null group is written as an empty string, whereas the other null
						// fields are passed to SetAttribute unchanged.
						output.SetAttribute("info:group", argument.Group ?? "");
						output.SetAttribute("info:source", argument.Source);
						output.SetAttribute("info:style", argument.Style);
						output.SetAttribute("info:other", argument.Other);
						output.SetAttribute("info:alias", argument.Alias);
						if(argument.Values != null && argument.Values.Count() > 0)
						{
							output.SetAttribute("info:value", argument.Values);
						}
						output.SetAttribute("info:default", argument.Default);
						Cursor cursor = argument.OtherAttributes.GetCursor();
						while(cursor.MoveNext())
						{
							string key = (string)cursor.GetCurrent();
							string value = (string)argument.OtherAttributes.Get(key);
							output.SetAttribute("other:" + key, value);
						}
						context.InvokeCallback(output);
					}
				}
				// Namespace and output rows appear only for operations without data attributes.
				// Namespace rows need Format 0 or 3, and output rows need Format 0 or 2.
				if(Attributes.Count() == 0)
				{
					if(Format == ModeFull || Format == ModeNoNamespaces)
					{
						for(int i = 0; i < NamespacePrefixes.Count(); i++)
						{
							output.RemoveMatching("*");
							string prefix = (string)NamespacePrefixes.Get(i);
							string uri = (string)NamespaceUris.Get(i);
							output.SetAttribute("info:prefix", prefix);
							output.SetAttribute("info:namespace", uri);
							output.SetAttribute("info:type", "namespace");
							context.InvokeCallback(output);
						}
					}
					if(Format == ModeFull || Format == ModeNoOutputs)
					{
						for(int i = 0; i < Outputs.Count(); i++)
						{
							output.RemoveMatching("*");
							OperationArgument argument = (OperationArgument)Outputs.Get(i);
							if(!Helpers.MatchesPattern(argument.Name, NameFilter))
							{
								continue;
							}
							// An output named "p:title" is split into prefix p and local name
							// title. An unprefixed name takes the first declared prefix if there
							// is one, so "title" with prefixes [a, b] is reported as "a:title".
							string prefix = "";
							string localName = argument.Name;
							int colon = localName.IndexOf(':');
							if(colon != -1)
							{
								prefix = StringHelper2.Substring(localName, 0, colon);
								localName = StringHelper2.Substring(localName, colon + 1);
							}
							else if(NamespacePrefixes.Count() > 0)
							{
								prefix = (string)NamespacePrefixes.Get(0);
							}
							output.SetAttribute("info:type", "output");
							output.SetAttribute("info:name", ((prefix.Length == 0) ? "" : (prefix + ":")) + localName);
							output.SetAttribute("info:datatype", argument.Type);
							output.SetAttribute("info:description", argument.Description);
							output.SetAttribute("info:columnsize", argument.ColumnSize);
							output.SetAttribute("info:precision", argument.Precision);
							output.SetAttribute("info:other", argument.Other);
							output.SetAttribute("info:alias", argument.Alias);
							// The prefix is looked up in NamespacePrefixes to fetch the URI at the
							// same index. If no declared prefix matches, index ends at Count and a
							// fixed anonymous namespace URI is used. No info:ns is written when
							// the output has no prefix at all.
							if(!Helpers.IsNullOrEmpty(prefix))
							{
								int index = 0;
								for(; index < NamespacePrefixes.Count(); index++)
								{
									if(prefix.Equals((string)NamespacePrefixes.Get(index)))
									{
										output.SetAttribute("info:ns", (string)NamespaceUris.Get(index));
										break;
									}
								}
								if(index == NamespacePrefixes.Count())
								{
									output.SetAttribute("info:ns", "http://www.connector.example/ns/v2/anonymous/");
								}
							}
							Cursor cursor = argument.OtherAttributes.GetCursor();
							while(cursor.MoveNext())
							{
								string key = (string)cursor.GetCurrent();
								string value = (string)argument.OtherAttributes.Get(key);
								output.SetAttribute("other:" + key, value);
							}
							context.InvokeCallback(output);
						}
					}
				}
			}
		}

		private string BuildGadgetXml()
		{
			string height = "600";
			string width = "800";
			string author = "MelmeTro Gadget Generator";
			string authorEmail = "info@connector.example";
			string scrolling = "true";
			string icon = "http://www.connector.example/favicon.ico";
			string titleUrl = "http://www.connector.example";
			string xml = "";
			string href = Helpers.ScriptAddress();
			href += "?@igoogle";
			xml += "<?xml version=\"1.0\" encoding=\"UTF-8\" ?>";
			xml += "\n\t<Module>";
			xml = xml + "\n\t\t<ModulePrefs title=\"" + Title + "\"";
			xml = xml + "\n\t\t\t title_url=\"" + titleUrl + "\"";
			xml = xml + "\n\t\t\t height=\"" + height + "\"";
			xml = xml + "\n\t\t\t width=\"" + width + "\"";
			xml = xml + "\n\t\t\t author=\"" + author + "\"";
			xml = xml + "\n\t\t\t author_email=\"" + authorEmail + "\"";
			xml = xml + "\n\t\t\t scrolling=\"" + scrolling + "\">";
			xml = xml + "\n\t\t\t<Icon>" + icon + "</Icon>";
			xml += "\n\t\t</ModulePrefs>";
			for(int i = 0; i < Inputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Inputs.Get(i);
				string dataType = "string";
				string required = "false";
				string enumValues = "";
				if(argument.Required)
				{
					required = "true";
				}
				if(argument.Values != null && argument.Values.Count() > 0)
				{
					for(int j = 0; j < argument.Values.Count(); j++)
					{
						enumValues = enumValues + "\n\t\t\t<EnumValue value=\"" + argument.Values.Get(j) + "\"/>";
					}
					dataType = "enum";
				}
				xml = xml + "\n\t\t<UserPref name=\"" + argument.Name + "\" display_name=\"" + argument.Description + "\"";
				xml = xml + " datatype=\"" + dataType + "\"";
				xml = xml + " default_value=\"" + argument.Default + "\"";
				// The closing quote of the required attribute is added by the branch below, either
				// before the EnumValue children or together with the self-closing tag.
				xml = xml + " required=\"" + required;
				if(enumValues.Length > 0)
				{
					xml = xml + "\">" + enumValues + "\n\t\t</UserPref>";
				}
				else
				{
					xml += "\"/>";
				}
			}
			xml = xml + "\n\t\t<Content preferred_width=\"" + width + "\" preferred_height=\"" + height + "\" type=\"url\" href=\"" + href + "\"/>";
			xml += "\n\t</Module>";
			return xml;
		}

		/// <summary>
		/// The parser callback methods in this class have empty bodies, so during a metadata load
		/// only ReadMetaElements changes any state.
		/// </summary>
		public void OnStatusText(string text)
		{
		}

		public void OnMessage(string text)
		{
		}

		/// <summary>
		/// Called by the parser for each meta element. The element's attributes are read from
		/// parser.Current, and the text, prefix and closed arguments are not used. Keys are
		/// lower-cased and mostly matched by prefix, so "desc", "descr" and "description" all set
		/// Description. The first matching branch wins, which makes the order of the tests
		/// significant. Each input, attr and output element appends one argument, and each ns
		/// element appends one prefix and URI pair.
		/// </summary>
		public void ReadMetaElements(string prefix, string element, string text, bool closed)
		{
			ItemDefinition definition = parser.Current;
			if(element.Equals("info"))
			{
				for(int i = 0; i < definition.Attributes.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.Attributes.Get(i);
					string key = node.GetName().ToLower();
					string value = node.GetValue();
					// Because the key is already lower-cased, the EqualsIgnoreCase tests below act
					// as exact matches. The other-prefix test comes last here, so an other:
					// attribute whose name matches an earlier branch sets that field instead of
					// going into OtherInfo.
					if(key.StartsWith("desc"))
					{
						Description = value;
					}
					else if(key.StartsWith("url"))
					{
						Url = value;
					}
					else if(key.StartsWith("title"))
					{
						Title = value;
					}
					else if(key.StartsWith("style"))
					{
						Style = value;
					}
					else if(key.Equals("link"))
					{
						Link = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "strict"))
					{
						// Strict becomes true only for the value "true" in any letter case; any
						// other value sets it to false.
						Strict = value.ToLower().Equals("true");
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "treatas"))
					{
						TreatAs = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "keywords"))
					{
						Keywords = value;
					}
					else if(key.StartsWith("prop"))
					{
						Properties = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "validate"))
					{
						// Once a validate attribute is read, Validate is 1 or 0, so the operation
						// no longer falls back to ValidateDefault.
						Validate = value.ToLower().Equals("true") ? 1 : 0;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "compileoptions"))
					{
						// compileOptions is replaced on each compileoptions attribute and becomes
						// null when the value is empty.
						compileOptions = ParseCompileOptions(value);
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "connection"))
					{
						Connection = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "restrictuser"))
					{
						RestrictUser = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "restrictrole"))
					{
						RestrictRole = value;
					}
					else if(node.GetPrefix().Equals("other"))
					{
						OtherInfo.Add(key, value);
					}
				}
			}
			else if(element.Equals("input"))
			{
				OperationArgument argument = new OperationArgument();
				for(int i = 0; i < definition.Attributes.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.Attributes.Get(i);
					string key = node.GetName().ToLower();
					string value = node.GetValue();
					string space = node.GetPrefix().ToLower();
					// For arguments the other: prefix is tested first, so other:name lands in
					// OtherAttributes and never sets Name.
					if(space.Equals("other"))
					{
						argument.OtherAttributes.Add(key, value);
					}
					else if(key.StartsWith("desc"))
					{
						argument.Description = value;
					}
					else if(key.StartsWith("nam"))
					{
						// The prefix "nam" accepts "name" as well as shorter or longer spellings.
						argument.Name = value;
					}
					else if(key.StartsWith("req"))
					{
						argument.Required = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("def"))
					{
						argument.Default = value;
					}
					else if(key.StartsWith("type"))
					{
						argument.Type = value;
					}
					else if(key.StartsWith("value"))
					{
						// Allowed values are split on commas and trimmed in place, so "a, b ,c"
						// becomes [a, b, c]. The exact, case-sensitive checks in BuildInfoItem and
						// ProcessInputs compare against these trimmed strings.
						argument.Values = Helpers.SplitList(value, ",");
						for(int j = 0; j < argument.Values.Count(); j++)
						{
							string allowed = (string)argument.Values.Get(j);
							argument.Values.Set(allowed.Trim(), j);
						}
					}
					else if(key.StartsWith("style"))
					{
						argument.Style = value;
					}
					else if(key.Equals("source") || key.Equals("src"))
					{
						// A source is kept only when it parses as a plain single-valued attribute
						// name, and then it is replaced by the parsed name. All-values, pattern or
						// unparsable sources become null, which ProcessInputs treats as having no
						// source.
						argument.Source = value;
						KnownAttribute attribute = Helpers.ParseAttributeName(argument.Source);
						if(attribute == null || attribute.AllValues || attribute.IsPattern)
						{
							argument.Source = null;
						}
						else
						{
							argument.Source = attribute.Name;
						}
					}
					else if(key.Equals("group"))
					{
						argument.Group = value;
					}
					else if(key.StartsWith("key"))
					{
						argument.IsKey = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("prop"))
					{
						argument.Property = value;
					}
					else if(key.StartsWith("other"))
					{
						argument.Other = value;
					}
					else if(key.StartsWith("alias"))
					{
						argument.Alias = value;
					}
					else if(key.StartsWith("validate"))
					{
						argument.Validate = value.ToLower().Equals("true") ? 1 : 0;
					}
				}
				Inputs.Add(argument);
			}
			else if(element.Equals("attr"))
			{
				OperationArgument argument = new OperationArgument();
				// IsNullable defaults to the opposite of IsKey unless an explicit isnullable
				// attribute was read earlier. nullableSet lets that explicit value win when it
				// comes before key, and when it comes after key it simply overwrites. So key=true
				// alone gives IsNullable false, while isnullable=true followed by key=true keeps
				// true.
				bool nullableSet = false;
				for(int i = 0; i < definition.Attributes.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.Attributes.Get(i);
					string key = node.GetName().ToLower();
					string space = node.GetPrefix().ToLower();
					string value = node.GetValue();
					if(space.Equals("other"))
					{
						argument.OtherAttributes.Add(key, value);
					}
					else if(key.StartsWith("desc"))
					{
						argument.Description = value;
					}
					else if(key.StartsWith("nam"))
					{
						argument.Name = value;
					}
					else if(key.StartsWith("style"))
					{
						argument.Style = value;
					}
					else if(key.StartsWith("req"))
					{
						argument.Required = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("def"))
					{
						argument.Default = value;
					}
					else if(key.StartsWith("type"))
					{
						argument.Type = value;
					}
					else if(key.StartsWith("value"))
					{
						argument.Values = Helpers.SplitList(value, ",");
						for(int j = 0; j < argument.Values.Count(); j++)
						{
							string allowed = (string)argument.Values.Get(j);
							argument.Values.Set(allowed.Trim(), j);
						}
					}
					else if(key.StartsWith("key"))
					{
						argument.IsKey = value.ToLower().Equals("true");
						if(!nullableSet)
						{
							argument.IsNullable = !argument.IsKey;
						}
					}
					else if(key.StartsWith("readonly"))
					{
						argument.ReadOnly = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("normalized"))
					{
						argument.Normalized = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("isnullable"))
					{
						argument.IsNullable = value.ToLower().Equals("true");
						nullableSet = true;
					}
					else if(key.StartsWith("prop"))
					{
						argument.Property = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "columnsize"))
					{
						argument.ColumnSize = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "precision"))
					{
						argument.Precision = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "decimaldigits") || StringHelper2.EqualsIgnoreCase(key, "numericscale") || StringHelper2.EqualsIgnoreCase(key, "scale"))
					{
						argument.Scale = value;
					}
					else if(key.StartsWith("other"))
					{
						argument.Other = value;
					}
					else if(key.StartsWith("alias"))
					{
						argument.Alias = value;
					}
					else if(key.StartsWith("reference"))
					{
						argument.Reference = value;
					}
					else if(key.StartsWith("validate"))
					{
						argument.Validate = value.ToLower().Equals("true") ? 1 : 0;
					}
					else if(key.StartsWith("relationships"))
					{
						argument.Relationships = value;
					}
				}
				Attributes.Add(argument);
			}
			else if(element.Equals("ns"))
			{
				// Keys starting with "pref" set the prefix and keys starting with "name" set the
				// URI. A ns element without a prefix is dropped, so NamespacePrefixes and
				// NamespaceUris always gain entries together and stay aligned by index.
				KeyValue ns = new KeyValue();
				for(int i = 0; i < definition.Attributes.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.Attributes.Get(i);
					string key = node.GetName().ToLower();
					string value = node.GetValue();
					if(key.StartsWith("pref"))
					{
						ns.Name = value;
					}
					else if(key.StartsWith("name"))
					{
						ns.Value = value;
					}
				}
				ns.Set(ns.Name, ns.Value);
				if(ns.Name != null)
				{
					NamespacePrefixes.Add(ns.Name);
					NamespaceUris.Add(ns.Value);
				}
			}
			else if(element.Equals("output"))
			{
				OperationArgument argument = new OperationArgument();
				for(int i = 0; i < definition.Attributes.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.Attributes.Get(i);
					string key = node.GetName().ToLower();
					string space = node.GetPrefix().ToLower();
					string value = node.GetValue();
					if(space.Equals("other"))
					{
						argument.OtherAttributes.Add(key, value);
					}
					else if(key.StartsWith("desc"))
					{
						argument.Description = value;
					}
					else if(key.Equals("name"))
					{
						argument.Name = value;
					}
					else if(key.StartsWith("type"))
					{
						argument.Type = value;
					}
					else if(key.Equals("group"))
					{
						argument.Group = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "columnsize"))
					{
						argument.ColumnSize = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "precision"))
					{
						argument.Precision = value;
					}
					else if(key.StartsWith("other"))
					{
						argument.Other = value;
					}
					else if(key.StartsWith("alias"))
					{
						argument.Alias = value;
					}
				}
				Outputs.Add(argument);
			}
		}

		public void OnWarningText(string text)
		{
		}

		public void OnCodeMessage(int code, string text)
		{
		}

		public void OnArgsMessage(string text, string[] args)
		{
		}

		public void OnErrorText(string text)
		{
		}

		public void OnDebugText(string text)
		{
		}

		public void OnInfoText(string text)
		{
		}

		public void OnNamedValue(string name, string value)
		{
		}

		public void OnLinkAdded(string prefix, string name, string value, bool closed)
		{
		}

		public void OnPairValue(string name, string value)
		{
		}

		/// <summary>
		/// Renders one argument as a padded label line followed by its description. Extra lines
		/// follow for the allowed values, joined by comma and space, and for the default when it is
		/// not null. These continuation lines use a blank padded label so their text lines up under
		/// the description column.
		/// </summary>
		private string FormatArgument(OperationArgument argument)
		{
			string text = " " + FormatLabel(argument.Name) + argument.Description + "\n";
			if(argument.Values != null && argument.Values.Count() > 0)
			{
				text = text + " " + FormatLabel("") + " Allowed Values : ";
				for(int i = 0; i < argument.Values.Count(); i++)
				{
					if(i != 0)
					{
						text += ", ";
					}
					text += (string)argument.Values.Get(i);
				}
				text += "\n";
			}
			if(argument.Default != null)
			{
				text = text + " " + FormatLabel("") + " Default : " + argument.Default + "\n";
			}
			return text;
		}

		private string FormatLabel(string label)
		{
			// The format item left-aligns the label in a 20-character field and does not cut
			// longer labels. "Name" becomes "Name" plus 16 spaces, followed by " : ".
			string format = "{0,-20}";
			return string.Format(format, label) + " : ";
		}

		public string GetDefaultPrefix()
		{
			return DefaultPrefix;
		}

		public string GetDescription()
		{
			return Description;
		}

		/// <summary>
		/// Gathers values for a table-style operation's data attributes from posted entry data, an
		/// OData path key and the call's input, then checks them. The returned info item holds one
		/// attribute per data attribute, followed by the ordinary inputs added by ProcessInputs.
		/// Posted data comes from the first of odata:, atom: or json:postdata found in meta. Any
		/// invalid name, extra value, disallowed value or failed script check throws, so a returned
		/// item has passed all of these checks.
		/// </summary>
		public Item BuildInfoItem(Item input, ExecutionContext context)
		{
			Item meta = context.GetMeta();
			Item postData = context.EnsureItem("_postdata");
			postData.SetMarked(true);
			Item pathInfo = new Item("pathinfo_item");
			// ReadODataKey fills pathInfo from the odata:path meta value. A true result switches
			// the response to entry format.
			bool hasPath = Helpers.ReadODataKey(meta.GetAttribute("odata:path", false), pathInfo);
			if(hasPath)
			{
				Helpers.AddOptions("FormatAsEntry", context.Options);
			}
			bool isJson = false;
			string post = meta.GetAttribute("odata:postdata", false);
			if(post == null)
			{
				post = meta.GetAttribute("atom:postdata", false);
			}
			if(post == null)
			{
				post = meta.GetAttribute("json:postdata", false);
				// isJson is true only when json:postdata supplied the data, which means neither
				// the odata nor the atom form was present.
				isJson = post != null;
			}
			if(post != null)
			{
				// Posted data is parsed into the marked _postdata item on the context, and
				// FormatAsEntry is added here too, so either posted data or a path key selects
				// entry format.
				Helpers.ReadPostedEntry(context, postData, post, isJson);
				Helpers.MarkRead(postData);
				Helpers.AddOptions("FormatAsEntry", context.Options);
			}
			Item info = new Item("info_item");
			ItemList keyNames = new ItemList();
			for(int i = 0; i < Attributes.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Attributes.Get(i);
				// Spaces are removed from the name before parsing. Any data attribute whose name
				// does not parse stops the whole call with an exception.
				KnownAttribute attribute = Helpers.ParseAttributeName(argument.Name.Replace(" ", ""));
				if(attribute == null)
				{
					throw new ConnectorException(serviceName, "Info could not be processed. An invalid attribute name '" + argument.Name + "' was used.");
				}
				if(argument.IsKey)
				{
					keyNames.Add(attribute.Name);
				}
				if(!attribute.AllValues && !attribute.IsPattern)
				{
					// A single-valued attribute's value is looked up in this order: posted data
					// under the alias if one is set, otherwise under the declared name; then
					// posted data under the parsed name; then under the attribute's text; then the
					// input under the parsed name; and finally the input under the text. The first
					// non-null result wins.
					string value = postData.GetAttribute(Helpers.IsNullOrEmpty(argument.Alias) ? argument.Name : argument.Alias, false);
					if(value == null)
					{
						value = postData.GetAttribute(attribute.Name, false);
					}
					if(value == null)
					{
						value = postData.GetAttribute(attribute.Text, false);
					}
					// A path key for this attribute is copied to meta as odatapath:name. It does
					// not itself become the attribute's value.
					if(pathInfo.GetValue(attribute.Name) != null)
					{
						meta.SetAttribute("odatapath:" + attribute.Name, pathInfo.GetValue(attribute.Name));
					}
					// The input is checked for multiple values even when posted data already
					// supplied the value, so two input values throw in either case.
					int count = input.CountValues(attribute.Name, true);
					if(count > 1)
					{
						throw new ConnectorException(serviceName, "The data table " + GetOperationName() + " expects a single value for the attribute '" + argument.Name + "'. More than one value was provided.");
					}
					if(value == null)
					{
						value = input.GetValue(attribute.Name);
					}
					if(value == null)
					{
						value = input.GetValue(attribute.Text);
					}
					if(value != null)
					{
						// The allowed list for the message is built up to the match or to the end.
						// When nothing matches, index reaches Count and allowed holds the full
						// list. Matching is exact and case-sensitive, so "A" fails against [a, b].
						if(argument.Values != null && argument.Values.Count() > 0)
						{
							string allowed = "";
							int index = 0;
							for(; index < argument.Values.Count(); index++)
							{
								if(index != 0)
								{
									allowed += ", ";
								}
								allowed += (string)argument.Values.Get(index);
								if(value.Equals((string)argument.Values.Get(index)))
								{
									break;
								}
							}
							if(index == argument.Values.Count())
							{
								throw new ConnectorException(serviceName, "The data table " + GetOperationName() + " expects one of the following as a value for the attribute '" + argument.Name + "'. The eligible values are: " + allowed);
							}
						}
						if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.Validate))
						{
							if(!IsSafeValue(value))
							{
								throw ExceptionFactory.Create(serviceName, "Invalid input for attribute {0} to operation {1}.", new object[] { argument.Name, GetOperationName() });
							}
						}
					}
					// The attribute is set even when no value was found, in which case it is set
					// with null.
					info.SetAttribute(attribute.Name, value);
				}
				else if(attribute.AllValues)
				{
					// All-values attributes read every value under the attribute's text from the
					// input only; posted data is not consulted for them.
					ItemList list = input.GetValues(attribute.Text, true);
					if(list != null)
					{
						for(int j = 0; j < list.Count(); j++)
						{
							string value = (string)list.Get(j);
							if(argument.Values != null && argument.Values.Count() > 0)
							{
								string allowed = "";
								int index = 0;
								for(; index < argument.Values.Count(); index++)
								{
									if(index != 0)
									{
										allowed += ", ";
									}
									allowed += (string)argument.Values.Get(index);
									if(value.Equals((string)argument.Values.Get(index)))
									{
										break;
									}
								}
								if(index == argument.Values.Count())
								{
									throw new ConnectorException(serviceName, "The operation " + GetOperationName() + " expects one of the following as a value for the attribute '" + argument.Name + "'. The eligible values are: " + allowed);
								}
							}
							if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.Validate))
							{
								if(!IsSafeValue(value))
								{
									throw ExceptionFactory.Create(serviceName, "Invalid input for attribute {0} to operation {1}.", new object[] { argument.Name, GetOperationName() });
								}
							}
						}
					}
					info.SetAttribute(attribute.Text, list);
				}
				else
				{
					throw new ConnectorException(serviceName, "Info could not be processed. An invalid attribute name '" + argument.Name + "' was used.");
				}
			}
			// When the table has exactly one key, no value was found for that key, and pathInfo
			// holds a _defaultVALUE entry, that entry is stored as the key's odatapath meta
			// attribute.
			if(keyNames.Count() == 1 && info.GetValue((string)keyNames.Get(0)) == null && pathInfo.GetAttribute("_defaultVALUE", false) != null)
			{
				meta.SetAttribute("odatapath:" + keyNames.Get(0), pathInfo.GetAttribute("_defaultVALUE", false));
			}
			// A null resolver source is passed, so source-based resolution never applies to inputs
			// handled through this path.
			ProcessInputs(context, info, input, null);
			// When context.IsScope(8) holds, the paging attributes rows@next and iterator@key are
			// copied from the input to info, unless info already has them.
			if(context.IsScope(8))
			{
				string nextKey = "rows@next";
				string next = input.GetAttribute(nextKey, true);
				if(next != null && info.GetAttribute(nextKey, false) == null)
				{
					info.SetAttribute(nextKey, next);
				}
				string iteratorKey = "iterator@key";
				string iterator = input.GetAttribute(iteratorKey, true);
				if(iterator != null && info.GetAttribute(iteratorKey, false) == null)
				{
					info.SetAttribute(iteratorKey, iterator);
				}
			}
			meta.SetAttribute("_opname", GetOperationName());
			// An empty Title makes rss:title fall back to the operation name.
			if(Title.Length > 0)
			{
				meta.SetAttribute("rss:title", Title);
			}
			else
			{
				meta.SetAttribute("rss:title", GetOperationName());
			}
			meta.SetAttribute("rss:description", Description);
			// rss:link is written only when meta has none yet. Link is preferred, and otherwise
			// the script address with ?@html is used if that address is non-empty.
			if(meta.CountValues("rss:link") == 0)
			{
				if(Link.Length > 0)
				{
					meta.SetAttribute("rss:link", Link);
				}
				else
				{
					string link = Helpers.ScriptAddress() + "?@html";
					if(link.Length > 0)
					{
						meta.SetAttribute("rss:link", link);
					}
				}
			}
			return info;
		}

		/// <summary>
		/// Checks every declared input against the call's input and copies accepted values into
		/// target, throwing on the first problem. How the name parses decides the handling:
		/// single-valued names take exactly one value, falling back to a resolved source and then
		/// to the default; all-values names take the whole list; pattern names copy every matching
		/// input attribute under its own name. resolverSource is used only when non-null.
		/// </summary>
		private void ProcessInputs(ExecutionContext context, Item target, Item input, string resolverSource)
		{
			for(int i = 0; i < Inputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Inputs.Get(i);
				string attributeName = argument.Name.Replace(" ", "");
				KnownAttribute attribute = Helpers.ParseAttributeName(attributeName);
				if(attribute == null)
				{
					throw ExceptionFactory.Create(serviceName, "The inputs could not be processed. An invalid attribute name '{0}' was used.", new object[] { argument.Name });
				}
				if(!attribute.AllValues && !attribute.IsPattern)
				{
					bool found = false;
					string value = null;
					// Zero values means not found yet, one value is checked, and more than one
					// throws. The allowed-values and script checks apply only to a value taken
					// from the input, never to a resolved source or a default.
					int count = input.CountValues(attribute.Text, true);
					if(count == 1)
					{
						found = true;
						value = input.GetValue(attribute.Text);
						if(argument.Values != null && argument.Values.Count() > 0)
						{
							string allowed = "";
							int index = 0;
							for(; index < argument.Values.Count(); index++)
							{
								if(index != 0)
								{
									allowed += ", ";
								}
								allowed += (string)argument.Values.Get(index);
								if(value.Equals((string)argument.Values.Get(index)))
								{
									break;
								}
							}
							if(index == argument.Values.Count())
							{
								throw ExceptionFactory.Create(serviceName, "The operation {0} expects one of the following as a value for the attribute {1}'. The eligible values are: {2}.", new object[] { GetOperationName(), argument.Name, allowed });
							}
						}
						if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.Validate))
						{
							if(!IsSafeValue(value))
							{
								throw ExceptionFactory.Create(serviceName, "Invalid input for attribute {0} to operation {1}.", new object[] { argument.Name, GetOperationName() });
							}
						}
					}
					else if(count > 1)
					{
						throw ExceptionFactory.Create(serviceName, "The operation {0} expects a single value for the attribute {1}. More than one value was provided.", new object[] { GetOperationName(), argument.Name });
					}
					if(!found && !Helpers.IsNullOrEmpty(argument.Source))
					{
						string resolved = null;
						if(resolverSource != null)
						{
							// A new ValueResolver is built over resolverSource for each input that
							// needs one, and it is asked for the argument's Source. A null result
							// leaves the input unfound so the default can apply.
							ValueResolver resolver = new ValueResolver(resolverSource);
							resolved = resolver.Resolve(argument.Source);
						}
						if(resolved != null)
						{
							value = resolved;
							found = true;
						}
					}
					if(!found && argument.Default != null)
					{
						value = argument.Default;
						found = true;
					}
					// A required input fails only when the input, the source and the default all
					// gave nothing, so a required input that has a default never throws here. An
					// optional input with nothing found leaves target without that attribute.
					if(argument.Required && !found)
					{
						throw ExceptionFactory.Create(serviceName, "The attribute {0} is required by {1}.", new object[] { argument.Name, GetOperationName() });
					}
					if(found)
					{
						target.SetAttribute(attribute.Text, value);
					}
				}
				else if(attribute.AllValues)
				{
					ItemList list = input.GetValues(attribute.Text, true);
					// A required all-values input throws on a null or empty list. Target receives
					// the list even when it is null.
					if(argument.Required && (list == null || list.Count() == 0))
					{
						throw ExceptionFactory.Create(serviceName, "The attribute {0} is required by {1}.", new object[] { argument.Name, GetOperationName() });
					}
					if(list != null)
					{
						for(int j = 0; j < list.Count(); j++)
						{
							string value = (string)list.Get(j);
							if(argument.Values != null && argument.Values.Count() > 0)
							{
								string allowed = "";
								int index = 0;
								for(; index < argument.Values.Count(); index++)
								{
									if(index != 0)
									{
										allowed += ", ";
									}
									allowed += (string)argument.Values.Get(index);
									if(value.Equals((string)argument.Values.Get(index)))
									{
										break;
									}
								}
								if(index == argument.Values.Count())
								{
									throw ExceptionFactory.Create(serviceName, "The operation {0} expects one of the following as a value for the attribute {1}. The eligible values are: {2}.", new object[] { GetOperationName(), argument.Name, allowed });
								}
							}
							if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.Validate))
							{
								if(!IsSafeValue(value))
								{
									throw ExceptionFactory.Create(serviceName, "Invalid input for attribute {0} to operation {1}.", new object[] { argument.Name, GetOperationName() });
								}
							}
						}
					}
					target.SetAttribute(attribute.Text, list);
				}
				else
				{
					// The argument's name is used as a pattern, and GetNames returns every
					// matching input attribute name. Each match is checked and copied with its
					// full value list. In this branch the allowed values in the error message are
					// separated by newlines rather than commas.
					ItemList matches = input.GetNames(argument.Name, true);
					if(argument.Required && matches.Count() == 0)
					{
						throw ExceptionFactory.Create(serviceName, "At least one attribute matching {0} is required to call the operation {1}.", new object[] { argument.Name, GetOperationName() });
					}
					for(int j = 0; j < matches.Count(); j++)
					{
						string name = (string)matches.Get(j);
						ItemList list = input.GetValues(name, true);
						if(list != null)
						{
							for(int k = 0; k < list.Count(); k++)
							{
								string value = (string)list.Get(k);
								if(argument.Values != null && argument.Values.Count() > 0)
								{
									string allowed = "";
									int index = 0;
									for(; index < argument.Values.Count(); index++)
									{
										allowed = allowed + (string)argument.Values.Get(index) + "\n";
										if(value.Equals((string)argument.Values.Get(index)))
										{
											break;
										}
									}
									if(index == argument.Values.Count())
									{
										throw ExceptionFactory.Create(serviceName, "The operation {0} expects one of the following as a value for the attribute {1}. The eligible values are: {2}.", new object[] { GetOperationName(), argument.Name, allowed });
									}
								}
								if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.Validate))
								{
									if(!IsSafeValue(value))
									{
										throw ExceptionFactory.Create(serviceName, "Invalid input for attribute {0} to operation {1}.", new object[] { name, GetOperationName() });
									}
								}
							}
						}
						target.SetAttribute(name, list);
					}
				}
			}
		}

		/// <summary>
		/// Processes the inputs with the resolver source from the options, sets the operation's
		/// meta attributes, and declares every namespace on the output item. Unlike BuildInfoItem,
		/// it handles no data attributes and no posted entries.
		/// </summary>
		public Item BuildSummary(Item input, ExecutionContext context)
		{
			Item output = context.GetOutputItem();
			Item meta = context.GetMeta();
			string resolverSource = context.Options.ResolverSource;
			Item info = new Item("info_item");
			ProcessInputs(context, info, input, resolverSource);
			meta.SetAttribute("_opname", GetOperationName());
			if(Title.Length > 0)
			{
				meta.SetAttribute("rss:title", Title);
			}
			else
			{
				meta.SetAttribute("rss:title", GetOperationName());
			}
			meta.SetAttribute("rss:description", Description);
			if(meta.CountValues("rss:link") == 0)
			{
				if(Link.Length > 0)
				{
					meta.SetAttribute("rss:link", Link);
				}
				else
				{
					string link = Helpers.ScriptAddress() + "?@html";
					if(link.Length > 0)
					{
						meta.SetAttribute("rss:link", link);
					}
				}
			}
			// rss:treatas is written only when meta lacks it and TreatAs is not null.
			if(meta.CountValues("rss:treatas") == 0 && TreatAs != null)
			{
				meta.SetAttribute("rss:treatas", TreatAs);
			}
			// The loop runs backwards, so index 0 is handled last, and the first declared prefix
			// becomes the output's prefix and DefaultPrefix. With no namespaces the body never
			// runs, and DefaultPrefix keeps its earlier value.
			for(int i = NamespacePrefixes.Count() - 1; i >= 0 && i < NamespacePrefixes.Count(); i--)
			{
				string prefix = (string)NamespacePrefixes.Get(i);
				string uri = (string)NamespaceUris.Get(i);
				output.DeclareNamespace(prefix, uri);
				if(i == 0)
				{
					output.SetPrefix(prefix);
					DefaultPrefix = prefix;
				}
			}
			return info;
		}

		/// <summary>
		/// Writes the definition onto target as parallel list attributes, with one list per field
		/// and one entry per argument. So entry k of every info:input@ list describes the same
		/// input. Without data attributes it writes the namespaces, inputs and outputs; with any,
		/// it writes only the attr lists.
		/// </summary>
		public void WriteInfoElements(Item target)
		{
			target.SetAttribute("info:operation", Name);
			target.SetAttribute("info:operation@title", Title);
			target.SetAttribute("info:operation@description", Description);
			target.SetAttribute("info:operation@methods", Methods);
			if(Attributes.Count() == 0)
			{
				ItemList prefixes = new ItemList();
				ItemList uris = new ItemList();
				for(int i = 0; i < NamespacePrefixes.Count(); i++)
				{
					string prefix = (string)NamespacePrefixes.Get(i);
					string uri = (string)NamespaceUris.Get(i);
					prefixes.Add(prefix);
					uris.Add(uri);
				}
				target.SetAttribute("info:prefix", prefixes);
				target.SetAttribute("info:prefix@ns", uris);
				ItemList names = new ItemList();
				ItemList descriptions = new ItemList();
				ItemList defaults = new ItemList();
				ItemList sources = new ItemList();
				ItemList styles = new ItemList();
				ItemList groups = new ItemList();
				ItemList types = new ItemList();
				ItemList others = new ItemList();
				ItemList aliases = new ItemList();
				ItemList keys = new ItemList();
				ItemList required = new ItemList();
				ItemList nullDefaults = new ItemList();
				for(int i = 0; i < Inputs.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Inputs.Get(i);
					names.Add(argument.Name);
					descriptions.Add(argument.Description);
					// A null default is stored as an empty string with nulldefault set to true, so
					// a reader can tell a null default from an empty one.
					if(argument.Default == null)
					{
						defaults.Add("");
						nullDefaults.Add("true");
					}
					else
					{
						defaults.Add(argument.Default);
						nullDefaults.Add("false");
					}
					sources.Add(argument.Source);
					styles.Add(argument.Style);
					groups.Add(argument.Group);
					types.Add(argument.Type);
					others.Add(argument.Other);
					aliases.Add(argument.Alias);
					keys.Add(argument.IsKey ? "true" : "false");
					// Required is written through bool.ToString as "True" or "False", while key
					// uses lower case.
					required.Add(argument.Required.ToString());
				}
				target.SetAttribute("info:input@name", names);
				target.SetAttribute("info:input@description", descriptions);
				target.SetAttribute("info:input@default", defaults);
				target.SetAttribute("info:input@nulldefault", nullDefaults);
				target.SetAttribute("info:input@source", sources);
				target.SetAttribute("info:input@style", styles);
				target.SetAttribute("info:input@group", groups);
				target.SetAttribute("info:input@ds:type", types);
				target.SetAttribute("info:input@other", others);
				target.SetAttribute("info:input@alias", aliases);
				target.SetAttribute("info:input@key", keys);
				target.SetAttribute("info:input@required", required);
				ItemList outputNames = new ItemList();
				ItemList outputTypes = new ItemList();
				ItemList outputDescriptions = new ItemList();
				ItemList outputOthers = new ItemList();
				ItemList outputAliases = new ItemList();
				for(int i = 0; i < Outputs.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Outputs.Get(i);
					outputNames.Add(argument.Name);
					outputDescriptions.Add(argument.Description);
					outputTypes.Add(argument.Type);
					outputOthers.Add(argument.Other);
					outputAliases.Add(argument.Alias);
				}
				target.SetAttribute("info:output", outputNames);
				target.SetAttribute("info:output@description", outputDescriptions);
				target.SetAttribute("info:output@datatype", outputTypes);
				target.SetAttribute("info:output@other", outputOthers);
				target.SetAttribute("info:output@alias", outputAliases);
			}
			else
			{
				ItemList names = new ItemList();
				ItemList descriptions = new ItemList();
				ItemList styles = new ItemList();
				ItemList types = new ItemList();
				ItemList others = new ItemList();
				ItemList aliases = new ItemList();
				ItemList keys = new ItemList();
				ItemList readOnly = new ItemList();
				for(int i = 0; i < Attributes.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Attributes.Get(i);
					names.Add(argument.Name);
					descriptions.Add(argument.Description);
					styles.Add(argument.Style);
					types.Add(argument.Type);
					others.Add(argument.Other);
					aliases.Add(argument.Alias);
					keys.Add(argument.IsKey ? "true" : "false");
					readOnly.Add(argument.ReadOnly ? "true" : "false");
				}
				target.SetAttribute("info:attr@name", names);
				target.SetAttribute("info:attr@description", descriptions);
				target.SetAttribute("info:attr@style", styles);
				target.SetAttribute("info:attr@xs:type", types);
				target.SetAttribute("info:attr@other", others);
				target.SetAttribute("info:attr@alias", aliases);
				target.SetAttribute("info:attr@key", keys);
				target.SetAttribute("info:attr@readonly", readOnly);
			}
		}

		/// <summary>
		/// Renders the definition as an info XML element with title, methods and description
		/// attributes. Its children are one element per namespace, input and output, or only attr
		/// elements when data attributes exist. Optional attributes appear only when non-empty.
		/// Allowed values are joined with commas into one attribute, and required is written from
		/// the bool as True or False.
		/// </summary>
		public string BuildXmlInfo()
		{
			string xml = "<info xmlns:mirorel=\"http://www.connector.example/ns/v2/\" ";
			xml += "xmlns:xs=\"http://www.w3.org/2001/XMLSchema-instance\" ";
			xml = xml + "title=\"" + Title + "\"";
			xml = xml + " methods=\"" + Methods + "\"";
			xml = xml + " description=\"" + GetDescription() + "\">\n";
			if(Attributes.Count() == 0)
			{
				for(int i = 0; i < NamespacePrefixes.Count(); i++)
				{
					string prefix = (string)NamespacePrefixes.Get(i);
					string uri = (string)NamespaceUris.Get(i);
					xml = xml + "<ns prefix=\"" + prefix + "\" name=\"" + uri + "\"/>\n";
				}
				for(int i = 0; i < Inputs.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Inputs.Get(i);
					xml = xml + "<input name=\"" + argument.Name + "\" ";
					xml = xml + "description=\"" + Helpers.EscapeXml(argument.Description) + "\" ";
					if(!Helpers.IsNullOrEmpty(argument.Default))
					{
						xml = xml + "default=\"" + Helpers.EscapeXml(argument.Default) + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Source))
					{
						xml = xml + "source=\"" + argument.Source + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Style))
					{
						xml = xml + "style=\"" + argument.Style + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Group))
					{
						xml = xml + "group=\"" + argument.Group + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Type))
					{
						xml = xml + "xs:type=\"" + argument.Type + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Other))
					{
						xml = xml + "other=\"" + argument.Other + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Alias))
					{
						xml = xml + "alias=\"" + argument.Alias + "\" ";
					}
					if(argument.IsKey)
					{
						xml += "key=\"true\" ";
					}
					if(argument.Values != null && argument.Values.Count() > 0)
					{
						xml += "values=\"";
						for(int j = 0; j < argument.Values.Count(); j++)
						{
							if(j != 0)
							{
								xml += ",";
							}
							xml += (string)argument.Values.Get(j);
						}
						xml += "\" ";
					}
					xml = xml + "required=\"" + argument.Required + "\" ";
					xml += "/>\n";
				}
				for(int i = 0; i < Outputs.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Outputs.Get(i);
					xml = xml + "<output name=\"" + argument.Name + "\" ";
					if(!Helpers.IsNullOrEmpty(argument.Type))
					{
						xml = xml + "xs:type=\"" + argument.Type + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Other))
					{
						xml = xml + "other=\"" + argument.Other + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Alias))
					{
						xml = xml + "alias=\"" + argument.Alias + "\" ";
					}
					xml = xml + "description=\"" + argument.Description + "\"/>\n";
				}
			}
			else
			{
				for(int i = 0; i < Attributes.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Attributes.Get(i);
					xml = xml + "<attr name=\"" + Helpers.EscapeXml(argument.Name) + "\" ";
					xml = xml + "description=\"" + Helpers.EscapeXml(argument.Description) + "\" ";
					if(!Helpers.IsNullOrEmpty(argument.Style))
					{
						xml = xml + "style=\"" + argument.Style + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Type))
					{
						xml = xml + "xs:type=\"" + argument.Type + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.ColumnSize))
					{
						xml = xml + "columnsize=\"" + argument.ColumnSize + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Precision))
					{
						xml = xml + "precision=\"" + argument.Precision + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Other))
					{
						xml = xml + "other=\"" + argument.Other + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.Alias))
					{
						xml = xml + "alias=\"" + argument.Alias + "\" ";
					}
					if(argument.IsKey)
					{
						xml += "key=\"true\" ";
					}
					if(argument.Values != null && argument.Values.Count() > 0)
					{
						xml += "values=\"";
						for(int j = 0; j < argument.Values.Count(); j++)
						{
							if(j != 0)
							{
								xml += ",";
							}
							xml += Helpers.EscapeXml((string)argument.Values.Get(j));
						}
						xml += "\" ";
					}
					xml += "/>\n";
				}
			}
			xml += "</info>";
			return xml;
		}

		/// <summary>
		/// Builds a JSON object with name (taken from Title), description, methods, and the arrays
		/// attrs, inputs and outputs, passing every string through JsonEscaper. Each element of the
		/// array that ByteEncoder.G returns for Methods is written as a JSON string.
		/// </summary>
		public string BuildJsonInfo()
		{
			string json = "{\"name\":\"" + JsonEscaper.Escape(Title) + "\",";
			json = json + "\"description\":\"" + JsonEscaper.Escape(GetDescription()) + "\",";
			json += "\"methods\":[";
			string[] methods = ByteEncoder.G(Methods, ",", true, false);
			for(int i = 0; i < methods.Length; i++)
			{
				if(i > 0)
				{
					json += ",";
				}
				json = json + "\"" + JsonEscaper.Escape(methods[i]) + "\"";
			}
			json += "],";
			json += "\"attrs\": [";
			for(int i = 0; i < Attributes.Count(); i++)
			{
				if(i > 0)
				{
					json += ",";
				}
				OperationArgument argument = (OperationArgument)Attributes.Get(i);
				json = json + "{\"name\":\"" + JsonEscaper.Escape(argument.Name) + "\"";
				json = json + ",\"description\":\"" + JsonEscaper.Escape(argument.Description) + "\"";
				json = json + ",\"alias\":\"" + JsonEscaper.Escape(argument.Alias) + "\"";
				// key is written as a JSON boolean, while required in the inputs is a quoted
				// "true" or "false" string.
				json = json + ",\"key\":" + (argument.IsKey ? "true" : "false");
				json = json + ",\"type\":\"" + JsonEscaper.Escape(argument.Type) + "\"";
				// The values array appears only when allowed values exist, so the key is absent
				// rather than an empty array.
				if(argument.Values != null && argument.Values.Count() > 0)
				{
					json += ",\"values\": [";
					for(int j = 0; j < argument.Values.Count(); j++)
					{
						if(j != 0)
						{
							json += ",";
						}
						json = json + "\"" + JsonEscaper.Escape((string)argument.Values.Get(j)) + "\"";
					}
					json += "]";
				}
				json += "}";
			}
			json += "],";
			json += "\"inputs\": [";
			for(int i = 0; i < Inputs.Count(); i++)
			{
				if(i > 0)
				{
					json += ",";
				}
				OperationArgument argument = (OperationArgument)Inputs.Get(i);
				json = json + "{\"name\":\"" + JsonEscaper.Escape(argument.Name) + "\"";
				json = json + ",\"description\":\"" + JsonEscaper.Escape(argument.Description) + "\"";
				json = json + ",\"default\":\"" + JsonEscaper.Escape(argument.Default) + "\"";
				json = json + ",\"source\":\"" + JsonEscaper.Escape(argument.Source) + "\"";
				json = json + ",\"alias\":\"" + JsonEscaper.Escape(argument.Alias) + "\"";
				json = json + ",\"key\":" + (argument.IsKey ? "true" : "false");
				json = json + ",\"required\":\"" + (argument.Required ? "true" : "false") + "\"";
				json = json + ",\"type\":\"" + JsonEscaper.Escape(argument.Type) + "\"";
				if(argument.Values != null && argument.Values.Count() > 0)
				{
					json += ",\"values\": [";
					for(int j = 0; j < argument.Values.Count(); j++)
					{
						if(j != 0)
						{
							json += ",";
						}
						json = json + "\"" + JsonEscaper.Escape((string)argument.Values.Get(j)) + "\"";
					}
					json += "]";
				}
				json += "}";
			}
			json += "],";
			json += "\"outputs\": [";
			for(int i = 0; i < Outputs.Count(); i++)
			{
				if(i > 0)
				{
					json += ",";
				}
				OperationArgument argument = (OperationArgument)Outputs.Get(i);
				json = json + "{\"name\":\"" + JsonEscaper.Escape(argument.Name) + "\"";
				json = json + ",\"description\":\"" + JsonEscaper.Escape(argument.Description) + "\"";
				json = json + ",\"alias\":\"" + JsonEscaper.Escape(argument.Alias) + "\"";
				json = json + ",\"type\":\"" + JsonEscaper.Escape(argument.Type) + "\"";
				json += "}";
			}
			json += "]";
			json += "}";
			return json;
		}

		/// <summary>
		/// Serializes the full definition back into script-style markup: an info element qualified
		/// through DirectiveDescriptor.Qualify, whose attribute names match the keys
		/// ReadMetaElements recognizes, followed by ns, input, attr and output children. Unlike
		/// BuildXmlInfo, it writes inputs, attributes and outputs together and includes every
		/// non-empty operation-level setting. Namespace entries use pref, which the reader's "pref"
		/// prefix match accepts.
		/// </summary>
		public string BuildCompactXml()
		{
			string xml = "<" + DirectiveDescriptor.Qualify(serviceName, "info") + " ";
			if(!Helpers.IsNullOrEmpty(Title))
			{
				xml = xml + "title=\"" + Title + "\" ";
			}
			if(!Helpers.IsNullOrEmpty(Description))
			{
				xml = xml + "description=\"" + Description + "\" ";
			}
			if(!Helpers.IsNullOrEmpty(Url))
			{
				xml = xml + "url=\"" + Url + "\" ";
			}
			if(!Helpers.IsNullOrEmpty(Style))
			{
				xml = xml + "style=\"" + Style + "\" ";
			}
			if(!Helpers.IsNullOrEmpty(Link))
			{
				xml = xml + "link=\"" + Link + "\" ";
			}
			if(Strict)
			{
				xml += "strict=\"true\" ";
			}
			if(!Helpers.IsNullOrEmpty(TreatAs))
			{
				xml = xml + "treatas=\"" + TreatAs + "\" ";
			}
			if(!Helpers.IsNullOrEmpty(Keywords))
			{
				xml = xml + "keywords=\"" + Keywords + "\" ";
			}
			if(!Helpers.IsNullOrEmpty(Properties))
			{
				xml = xml + "properties=\"" + Properties + "\" ";
			}
			if(!Helpers.IsNullOrEmpty(Connection))
			{
				xml = xml + "connection=\"" + Connection + "\" ";
			}
			if(!Helpers.IsNullOrEmpty(RestrictUser))
			{
				xml = xml + "restrictuser=\"" + RestrictUser + "\" ";
			}
			if(!Helpers.IsNullOrEmpty(RestrictRole))
			{
				xml = xml + "restrictrole=\"" + RestrictRole + "\" ";
			}
			// validate is written only when it has been set, so reloading the output keeps an
			// unset operation falling back to ValidateDefault.
			if(Validate != -1)
			{
				xml = xml + "validate=\"" + ((Validate == 1) ? "true" : "false") + "\" ";
			}
			xml += ">\n";
			for(int i = 0; i < NamespacePrefixes.Count(); i++)
			{
				string prefix = (string)NamespacePrefixes.Get(i);
				string uri = (string)NamespaceUris.Get(i);
				xml = xml + "<ns pref=\"" + prefix + "\" name=\"" + uri + "\"/>\n";
			}
			for(int i = 0; i < Inputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Inputs.Get(i);
				xml = xml + "<input name=\"" + argument.Name + "\" ";
				xml = xml + "description=\"" + Helpers.EscapeXml(argument.Description) + "\" ";
				// An input's default is written whenever it is not null, even when empty, while an
				// attr's default needs a non-empty value. So only inputs keep an empty default
				// when the markup is read back.
				if(argument.Default != null)
				{
					xml = xml + "default=\"" + Helpers.EscapeXml(argument.Default) + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Source))
				{
					xml = xml + "source=\"" + argument.Source + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Style))
				{
					xml = xml + "style=\"" + argument.Style + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Group))
				{
					xml = xml + "group=\"" + argument.Group + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Type))
				{
					xml = xml + "xs:type=\"" + argument.Type + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Other))
				{
					xml = xml + "other=\"" + argument.Other + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Alias))
				{
					xml = xml + "alias=\"" + argument.Alias + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Property))
				{
					xml = xml + "properties=\"" + argument.Property + "\" ";
				}
				if(argument.IsKey)
				{
					xml += "key=\"true\" ";
				}
				if(argument.Validate != -1)
				{
					xml = xml + "validate=\"" + ((argument.Validate == 1) ? "true" : "false") + "\" ";
				}
				if(argument.Values != null && argument.Values.Count() > 0)
				{
					xml += "values=\"";
					for(int j = 0; j < argument.Values.Count(); j++)
					{
						if(j != 0)
						{
							xml += ",";
						}
						xml += (string)argument.Values.Get(j);
					}
					xml += "\" ";
				}
				// Required is written as True or False. ReadMetaElements lower-cases the value
				// before comparing it with "true", so both spellings read back correctly.
				xml = xml + "required=\"" + (argument.Required ? "True" : "False") + "\" ";
				xml += "/>\n";
			}
			for(int i = 0; i < Attributes.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Attributes.Get(i);
				xml = xml + "<attr name=\"" + Helpers.EscapeXml(argument.Name) + "\" ";
				xml = xml + "description=\"" + Helpers.EscapeXml(argument.Description) + "\" ";
				if(!Helpers.IsNullOrEmpty(argument.Style))
				{
					xml = xml + "style=\"" + argument.Style + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Type))
				{
					xml = xml + "xs:type=\"" + argument.Type + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Other))
				{
					xml = xml + "other=\"" + argument.Other + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Alias))
				{
					xml = xml + "alias=\"" + argument.Alias + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Property))
				{
					xml = xml + "properties=\"" + argument.Property + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.ColumnSize))
				{
					xml = xml + "columnsize=\"" + argument.ColumnSize + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Scale))
				{
					xml = xml + "scale=\"" + argument.Scale + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Precision))
				{
					xml = xml + "precision=\"" + argument.Precision + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Reference))
				{
					xml = xml + "reference=\"" + argument.Reference + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Default))
				{
					xml = xml + "default=\"" + Helpers.EscapeXml(argument.Default) + "\" ";
				}
				if(argument.IsKey)
				{
					xml += "key=\"true\" ";
				}
				if(argument.ReadOnly)
				{
					xml += "readonly=\"true\" ";
				}
				if(argument.Values != null && argument.Values.Count() > 0)
				{
					xml += "values=\"";
					for(int j = 0; j < argument.Values.Count(); j++)
					{
						if(j != 0)
						{
							xml += ",";
						}
						xml += Helpers.EscapeXml((string)argument.Values.Get(j));
					}
					xml += "\" ";
				}
				xml = xml + "required=\"" + (argument.Required ? "True" : "False") + "\" ";
				xml += "/>\n";
			}
			for(int i = 0; i < Outputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Outputs.Get(i);
				xml = xml + "<output name=\"" + argument.Name + "\" ";
				if(!Helpers.IsNullOrEmpty(argument.Type))
				{
					xml = xml + "xs:type=\"" + argument.Type + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Group))
				{
					xml = xml + "group=\"" + argument.Group + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.ColumnSize))
				{
					xml = xml + "columnsize=\"" + argument.ColumnSize + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Precision))
				{
					xml = xml + "precision=\"" + argument.Precision + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Other))
				{
					xml = xml + "other=\"" + argument.Other + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.Alias))
				{
					xml = xml + "alias=\"" + argument.Alias + "\" ";
				}
				xml = xml + "description=\"" + argument.Description + "\"/>\n";
			}
			xml = xml + "</" + DirectiveDescriptor.Qualify(serviceName, "info") + ">";
			return xml;
		}

		/// <summary>
		/// Parses a semicolon-separated list of name=value pairs into a table keyed by lower-cased,
		/// trimmed names. For example, "a=1; B = two;flag" gives a=1 and b=two. Empty segments and
		/// segments without '=' are ignored, and a name with nothing after '=' maps to an empty
		/// string. Null or empty input gives null.
		/// </summary>
		private IndexTable<string, string> ParseCompileOptions(string options)
		{
			if(Helpers.IsNullOrEmpty(options))
			{
				return null;
			}
			IndexTable<string, string> result = new IndexTable<string, string>();
			string[] parts = StringHelper2.Split(options, ";");
			foreach(string part in parts)
			{
				if(Helpers.IsNullOrEmpty(part))
				{
					continue;
				}
				string value = "";
				int equals = part.IndexOf('=');
				if(equals > -1)
				{
					string key = StringHelper2.Substring(part, 0, equals).Trim();
					if(equals + 1 < part.Length)
					{
						value = StringHelper2.Substring(part, equals + 1).Trim();
					}
					result.Add(key.ToLower(), value);
				}
			}
			return result;
		}

		/// <summary>
		/// Lookup ignores case because keys are stored lower-cased. It returns null when no options
		/// were parsed, when the name is null or empty, or when the name is absent.
		/// </summary>
		public string GetCompileOption(string name)
		{
			if(compileOptions == null || Helpers.IsNullOrEmpty(name) || !compileOptions.ContainsKey(name.ToLower()))
			{
				return null;
			}
			return compileOptions.Get(name.ToLower());
		}

		/// <summary>
		/// Only a missing option yields defaultValue; an option set to an empty string is returned
		/// as that empty string.
		/// </summary>
		public string GetCompileOptionOrDefault(string name, string defaultValue)
		{
			string value = GetCompileOption(name);
			return (value == null) ? defaultValue : value;
		}

		/// <summary>
		/// Null or empty input is ignored, so an existing Methods value is kept.
		/// </summary>
		public void SetMethods(string methods)
		{
			if(methods != null && !methods.Equals(""))
			{
				Methods = methods;
			}
		}

		public string GetMethods()
		{
			return Methods;
		}

		public string GetServiceName()
		{
			return serviceName;
		}

		/// <summary>
		/// Values shorter than seven characters pass without decoding, because both tag openers
		/// searched for are seven characters long. Longer values go through Helpers.DecodeLower and
		/// fail if they contain either opener.
		/// </summary>
		private static bool IsSafeValue(string value)
		{
			if(value == null || value.Length < 7)
			{
				return true;
			}
			value = Helpers.DecodeLower(value);
			return !value.Contains("<script") && !value.Contains("<iframe");
		}

		/// <summary>
		/// These values are compared with Format in Respond's default branch. 0 emits every row
		/// kind; 1 emits only input rows, 2 only output rows and 3 only namespace rows, in each
		/// case besides the data attribute rows. Only 0 adds the summary row.
		/// </summary>
		public static int ModeFull = 0;

		public static int ModeNoInputs = 1;

		public static int ModeSummary = 1;

		public static int ModeNoNamespaces = 3;

		public static int ModeNoOutputs = 2;

		/// <summary>
		/// Joined with spaces into the description when DescribesApi is set.
		/// </summary>
		private static string[] NoInfoMessages = new string[]
		{
			"This service does not define any meta-information (see the keyword mirorel:info in MIRORELScript guide).",
			"Please encourage the administrator of this service to describe the API of this service.",
			"Simple meta-information not only clarifies the usage but also facilitates calling the service using software tools."
		};

		/// <summary>
		/// The constructor asks this descriptor for the service name under the given protocol.
		/// </summary>
		internal static DirectiveDescriptor InfoCheck = new DirectiveDescriptor("info_check", "mirorel:info_check", "api:info_check", "arc:info_check", new string[0]);

		/// <summary>
		/// Pattern tested against argument names in Respond; the default "*" is passed to
		/// Helpers.MatchesPattern for every attribute, input and output row.
		/// </summary>
		internal string NameFilter = "*";

		/// <summary>
		/// Inputs, Outputs and Attributes hold OperationArgument entries, are filled by
		/// ReadMetaElements, and are replaced with new empty lists by Load.
		/// </summary>
		internal ItemList Inputs = null;

		internal ItemList Outputs = null;

		public ItemList Attributes = null;

		/// <summary>
		/// Parallel to NamespaceUris: entry i of one list pairs with entry i of the other, and the
		/// ns handler always adds to both together.
		/// </summary>
		internal ItemList NamespacePrefixes = null;

		internal ItemList NamespaceUris = null;

		public string Title = "";

		internal string Link = "";

		internal string Name = "";

		internal string Keywords = "";

		/// <summary>
		/// Set by BuildSummary to the first declared namespace prefix.
		/// </summary>
		internal string DefaultPrefix = "";

		public string Description = "";

		internal string Style = "";

		/// <summary>
		/// TreatAs starts as null, and BuildSummary skips rss:treatas while it stays null.
		/// </summary>
		internal string TreatAs = null;

		internal string Url = null;

		internal string Methods = "";

		internal string Properties = "";

		/// <summary>
		/// Chooses which row kinds Respond's default branch emits, compared against the Mode
		/// constants; 0 emits them all.
		/// </summary>
		internal int Format = 0;

		internal bool Strict = false;

		/// <summary>
		/// -1 means unset; ReadMetaElements stores 1 or 0 once a validate attribute is read.
		/// </summary>
		internal int Validate = -1;

		/// <summary>
		/// Consulted by IsValidationEnabled only when a setting is -1.
		/// </summary>
		internal bool ValidateDefault = false;

		public string Connection = "";

		public string RestrictUser = "";

		public string RestrictRole = "";

		/// <summary>
		/// Filled from other: attributes of the info element under lower-cased names, and emitted
		/// as other: attributes on the summary row.
		/// </summary>
		public ItemBag OtherInfo = new ItemBag();

		/// <summary>
		/// When true, Respond replaces the description with the NoInfoMessages text.
		/// </summary>
		public bool DescribesApi = false;

		/// <summary>
		/// Assigned by Load before parsing and read by ReadMetaElements during the parse.
		/// </summary>
		private InfoParser parser = null;

		private string serviceName = null;

		/// <summary>
		/// Stays null until a compileoptions attribute with a non-empty value is read;
		/// GetCompileOption returns null while it is null.
		/// </summary>
		private IndexTable<string, string> compileOptions;
	}
}
