using System;

namespace Twitter.Connector
{
	internal sealed partial class ServiceOperation : ServiceBase
	{
		public ServiceOperation(string protocol, string name)
		{
			serviceName = InfoCheck.K(protocol);
			Inputs = new ItemList();
			Outputs = new ItemList();
			Attributes = new ItemList();
			NamespacePrefixes = new ItemList();
			NamespaceUris = new ItemList();
			Name = name;
		}

		private bool IsValidationEnabled(int setting)
		{
			bool enabled = (setting == -1 ? ValidateDefault : setting == 1);
			return enabled;
		}

		public string GetName()
		{
			return Name;
		}

		private string GetOperationName()
		{
			if(Helpers.IsNullOrEmpty(Title) || !Name.Equals("MIRORELOperation"))
			{
				return Name;
			}
			return Title;
		}

		private TextBuilder BuildExcelRow(string name, string value)
		{
			TextBuilder row = new TextBuilder();
			row.Append("\n   <Row ss:AutoFitHeight='0'>");
			row.Append("\n    <Cell><Data ss:Type='String'>" + Helpers.EscapeXml(name) + "</Data></Cell>");
			row.Append("\n    <Cell><Data ss:Type='String'>" + Helpers.EscapeXml(value) + "</Data></Cell>");
			row.Append("\n   </Row>");
			return row;
		}

		private string BuildUsageText()
		{
			string text = "";
			bool hasOptional = false;
			bool hasRequired = false;
			string required = "";
			string optional = "";
			text += "\n\n Usage Info \n";
			text += "-------------\n\n";
			text = text + " " + FormatLabel("Name") + GetOperationName() + "\n";
			text = text + " " + FormatLabel("Description") + Description + "\n";
			text = text + " " + FormatLabel("Methods") + Methods + "\n";
			if(Attributes.Count() == 0)
			{
				for(int i = 0; i < Inputs.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Inputs.Get(i);
					if(argument.j)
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

		private string BuildExcelQuery(Item input, string format)
		{
			ItemList names = new ItemList();
			ItemList values = new ItemList();
			int columns = Outputs.Count();
			if(columns == 0)
			{
				columns = 10;
			}
			string url = Helpers.i() + "?" + format;
			string postString = "";
			bool first = true;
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
						postString += "&amp;";
					}
					string encodedKey = Helpers.EscapeXml(key);
					postString = postString + encodedKey + "=[&quot;" + encodedKey + (j + 1) + "&quot;,&quot;" + encodedKey + "&quot;]";
					first = false;
				}
			}
			for(int i = 0; i < Inputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Inputs.Get(i);
				KnownAttribute attribute = Helpers.hV(argument.f);
				if(attribute == null || attribute.bls || attribute.t)
				{
					continue;
				}
				if(!argument.j && argument.J == null)
				{
					continue;
				}
				if(names.Contains(argument.f))
				{
					continue;
				}
				names.Add(argument.f);
				values.Add((argument.J == null) ? "" : argument.J);
				if(!first)
				{
					postString += "&amp;";
				}
				string encodedName = Helpers.EscapeXml(argument.f);
				postString = postString + encodedName + "=[&quot;" + encodedName + "&quot;,&quot;" + encodedName + "&quot;]";
				first = false;
			}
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
			sheet.Append("\n  <Created>" + Helpers.o() + "</Created>");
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
			sheet.Append("\n <Worksheet ss:Name='" + GetOperationName() + "'>");
			sheet.Append("\n  <Names>");
			sheet.Append("\n   <NamedRange ss:Name='MelmeTro_Result_Range' ss:RefersTo='=" + GetOperationName() + "!R" + resultRow + "C1:R" + resultRow + "C" + columns + "'/>");
			sheet.Append("\n  </Names>");
			sheet.Append("\n  <Table ss:ExpandedColumnCount='40' ss:ExpandedRowCount='80' x:FullColumns='1' x:FullRows='1' ss:DefaultRowHeight='15'>");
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
			html.Append(HtmlBuilder.B(title));
			html.Append("<div data-role=\"page\">\n  <div data-role=\"header\">\n");
			html.Append("    <h1>").Append(title).Append("</h1>\n");
			html.Append("  </div>\n");
			html.Append("  <p>").Append(Description).Append("</p>\n");
			TextBuilder required = new TextBuilder();
			TextBuilder optional = new TextBuilder();
			for(int i = 0; i < Inputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Inputs.Get(i);
				KnownAttribute attribute = Helpers.hV(argument.f);
				if(attribute == null || attribute.bls || attribute.t)
				{
					continue;
				}
				string field = HtmlBuilder.i(argument.f, "id" + i, argument.V, argument.J, argument.L, argument.B);
				if(argument.j)
				{
					required.Append(field);
				}
				else
				{
					optional.Append(field);
				}
			}
			html.Append("  <form action=\"").Append(Helpers.i() + "?@phone").Append("\" method=\"post\">\n");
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
			html.Append(HtmlBuilder.E());
			return html.ToString();
		}

		public void Load(string script)
		{
			if(!Helpers.IsNullOrEmpty(script))
			{
				Inputs = new ItemList();
				Outputs = new ItemList();
				Attributes = new ItemList();
				try
				{
					parser = new InfoParser(this, this);
					parser.h(true);
					parser.l(script);
				}
				catch(Exception)
				{
				}
			}
		}

		public void Respond(ExecutionContext context)
		{
			if(context.Options.p != null && context.Options.p.Equals("infocon"))
			{
				string usage = BuildUsageText();
				context.Options.f = ByteEncoder.jf(usage);
			}
			else if(context.Options.p != null && context.Options.p.Equals("wsdl"))
			{
				string wsdl = new WsdlGenerator().i(this, context.GetInput());
				context.Options.f = ByteEncoder.jf(wsdl);
			}
			else if(context.Options.p != null && context.Options.p.Equals("googlegadgetinfo"))
			{
				string gadget = BuildGadgetXml();
				if(context.GetItem("") != null)
				{
					context.GetItem("").SetAttribute("Content-Type", "application/xml");
				}
				context.Options.f = ByteEncoder.jf(gadget);
			}
			else if(context.Options.p != null && context.Options.p.Equals("iqy"))
			{
				string format = "@html";
				if(Helpers.w("ex_non_rss", context.Options))
				{
					format = "@html-x";
				}
				string query = BuildExcelQuery(context.GetInput(), format);
				if(context.GetItem("") != null)
				{
					context.GetItem("").SetAttribute("Content-Type", "application/vnd.ms-excel");
					context.GetItem("").SetAttribute("Content-Disposition", "attachment; filename=" + GetOperationName() + ".xml");
				}
				context.Options.f = ByteEncoder.jf(query);
			}
			else if(context.Options.p != null && context.Options.p.Equals("infoxml"))
			{
				string info = BuildXmlInfo();
				context.Options.f = ByteEncoder.jf(info);
			}
			else if(context.Options.p != null && context.Options.p.Equals("info-j"))
			{
				context.GetItem("").SetAttribute("Content-Type", "application/json;charset=utf-8");
				string info = BuildJsonInfo();
				context.Options.f = ByteEncoder.jf(info);
			}
			else if(context.Options.p != null && context.Options.p.Equals("phoneinfo"))
			{
				string info = BuildPhoneHtml();
				context.Options.f = ByteEncoder.jf(info);
			}
			else
			{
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
				if(DescribesApi)
				{
					description = "";
					for(int i = 0; i < NoInfoMessages.Length; i++)
					{
						description = description + NoInfoMessages[i] + " ";
					}
				}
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
				Item output = context.GetOutputItem();
				output.DeclareNamespace("info", "http://www.connector.example/ns/v2/info");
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
				ItemList dataNames = new ItemList();
				if(Attributes.Count() != 0)
				{
					for(int i = 0; i < Attributes.Count(); i++)
					{
						output.RemoveMatching("*");
						OperationArgument argument = (OperationArgument)Attributes.Get(i);
						if(!Helpers.aj(argument.f, NameFilter))
						{
							continue;
						}
						output.SetAttribute("info:type", "data");
						output.SetAttribute("info:name", argument.f);
						dataNames.Add(argument.f);
						output.SetAttribute("info:datatype", argument.A);
						output.SetAttribute("info:description", argument.L);
						output.SetAttribute("info:required", argument.j ? "true" : "false");
						output.SetAttribute("info:iskey", argument.ble.ToString());
						output.SetAttribute("info:isreadonly", argument.blf.ToString());
						output.SetAttribute("info:normalized", argument.blg.ToString());
						output.SetAttribute("info:isnullable", argument.blh.ToString());
						output.SetAttribute("info:properties", argument.G);
						output.SetAttribute("info:columnsize", argument.O);
						output.SetAttribute("info:precision", argument.N);
						output.SetAttribute("info:other", argument.q);
						output.SetAttribute("info:alias", argument.K);
						output.SetAttribute("info:scale", argument.S);
						output.SetAttribute("info:references", argument.y);
						output.SetAttribute("info:relationships", argument.p);
						if(argument.B != null && argument.B.Count() > 0)
						{
							output.SetAttribute("info:value", argument.B);
						}
						output.SetAttribute("info:default", argument.J);
						Cursor cursor = argument.u.GetCursor();
						while(cursor.MoveNext())
						{
							string key = (string)cursor.GetCurrent();
							string value = (string)argument.u.Get(key);
							output.SetAttribute("other:" + key, value);
						}
						context.InvokeCallback(output);
					}
				}
				if(Format == ModeFull || Format == ModeNoInputs)
				{
					for(int i = 0; i < Inputs.Count(); i++)
					{
						output.RemoveMatching("*");
						OperationArgument argument = (OperationArgument)Inputs.Get(i);
						if(!Helpers.aj(argument.f, NameFilter) || dataNames.Contains(argument.f))
						{
							continue;
						}
						output.SetAttribute("info:type", "input");
						output.SetAttribute("info:name", argument.f);
						output.SetAttribute("info:datatype", argument.A);
						output.SetAttribute("info:description", argument.L);
						output.SetAttribute("info:required", argument.j ? "true" : "false");
						output.SetAttribute("info:group", argument.H ?? "");
						output.SetAttribute("info:source", argument.t);
						output.SetAttribute("info:style", argument.V);
						output.SetAttribute("info:other", argument.q);
						output.SetAttribute("info:alias", argument.K);
						if(argument.B != null && argument.B.Count() > 0)
						{
							output.SetAttribute("info:value", argument.B);
						}
						output.SetAttribute("info:default", argument.J);
						Cursor cursor = argument.u.GetCursor();
						while(cursor.MoveNext())
						{
							string key = (string)cursor.GetCurrent();
							string value = (string)argument.u.Get(key);
							output.SetAttribute("other:" + key, value);
						}
						context.InvokeCallback(output);
					}
				}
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
							if(!Helpers.aj(argument.f, NameFilter))
							{
								continue;
							}
							string prefix = "";
							string localName = argument.f;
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
							output.SetAttribute("info:datatype", argument.A);
							output.SetAttribute("info:description", argument.L);
							output.SetAttribute("info:columnsize", argument.O);
							output.SetAttribute("info:precision", argument.N);
							output.SetAttribute("info:other", argument.q);
							output.SetAttribute("info:alias", argument.K);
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
							Cursor cursor = argument.u.GetCursor();
							while(cursor.MoveNext())
							{
								string key = (string)cursor.GetCurrent();
								string value = (string)argument.u.Get(key);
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
			string href = Helpers.i();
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
				if(argument.j)
				{
					required = "true";
				}
				if(argument.B != null && argument.B.Count() > 0)
				{
					for(int j = 0; j < argument.B.Count(); j++)
					{
						enumValues = enumValues + "\n\t\t\t<EnumValue value=\"" + argument.B.Get(j) + "\"/>";
					}
					dataType = "enum";
				}
				xml = xml + "\n\t\t<UserPref name=\"" + argument.f + "\" display_name=\"" + argument.L + "\"";
				xml = xml + " datatype=\"" + dataType + "\"";
				xml = xml + " default_value=\"" + argument.J + "\"";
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

		public void OnStatusText(string text)
		{
		}

		public void OnMessage(string text)
		{
		}

		public void ReadMetaElements(string prefix, string element, string text, bool closed)
		{
			ItemDefinition definition = parser.cda;
			if(element.Equals("info"))
			{
				for(int i = 0; i < definition.W.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.W.Get(i);
					string key = node.V().ToLower();
					string value = node.C();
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
						Validate = value.ToLower().Equals("true") ? 1 : 0;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "compileoptions"))
					{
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
					else if(node.B().Equals("other"))
					{
						OtherInfo.Add(key, value);
					}
				}
			}
			else if(element.Equals("input"))
			{
				OperationArgument argument = new OperationArgument();
				for(int i = 0; i < definition.W.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.W.Get(i);
					string key = node.V().ToLower();
					string value = node.C();
					string space = node.B().ToLower();
					if(space.Equals("other"))
					{
						argument.u.Add(key, value);
					}
					else if(key.StartsWith("desc"))
					{
						argument.L = value;
					}
					else if(key.StartsWith("nam"))
					{
						argument.f = value;
					}
					else if(key.StartsWith("req"))
					{
						argument.j = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("def"))
					{
						argument.J = value;
					}
					else if(key.StartsWith("type"))
					{
						argument.A = value;
					}
					else if(key.StartsWith("value"))
					{
						argument.B = Helpers.ap(value, ",");
						for(int j = 0; j < argument.B.Count(); j++)
						{
							string allowed = (string)argument.B.Get(j);
							argument.B.Set(allowed.Trim(), j);
						}
					}
					else if(key.StartsWith("style"))
					{
						argument.V = value;
					}
					else if(key.Equals("source") || key.Equals("src"))
					{
						argument.t = value;
						KnownAttribute attribute = Helpers.hV(argument.t);
						if(attribute == null || attribute.bls || attribute.t)
						{
							argument.t = null;
						}
						else
						{
							argument.t = attribute.u;
						}
					}
					else if(key.Equals("group"))
					{
						argument.H = value;
					}
					else if(key.StartsWith("key"))
					{
						argument.ble = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("prop"))
					{
						argument.G = value;
					}
					else if(key.StartsWith("other"))
					{
						argument.q = value;
					}
					else if(key.StartsWith("alias"))
					{
						argument.K = value;
					}
					else if(key.StartsWith("validate"))
					{
						argument.U = value.ToLower().Equals("true") ? 1 : 0;
					}
				}
				Inputs.Add(argument);
			}
			else if(element.Equals("attr"))
			{
				OperationArgument argument = new OperationArgument();
				bool nullableSet = false;
				for(int i = 0; i < definition.W.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.W.Get(i);
					string key = node.V().ToLower();
					string space = node.B().ToLower();
					string value = node.C();
					if(space.Equals("other"))
					{
						argument.u.Add(key, value);
					}
					else if(key.StartsWith("desc"))
					{
						argument.L = value;
					}
					else if(key.StartsWith("nam"))
					{
						argument.f = value;
					}
					else if(key.StartsWith("style"))
					{
						argument.V = value;
					}
					else if(key.StartsWith("req"))
					{
						argument.j = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("def"))
					{
						argument.J = value;
					}
					else if(key.StartsWith("type"))
					{
						argument.A = value;
					}
					else if(key.StartsWith("value"))
					{
						argument.B = Helpers.ap(value, ",");
						for(int j = 0; j < argument.B.Count(); j++)
						{
							string allowed = (string)argument.B.Get(j);
							argument.B.Set(allowed.Trim(), j);
						}
					}
					else if(key.StartsWith("key"))
					{
						argument.ble = value.ToLower().Equals("true");
						if(!nullableSet)
						{
							argument.blh = !argument.ble;
						}
					}
					else if(key.StartsWith("readonly"))
					{
						argument.blf = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("normalized"))
					{
						argument.blg = value.ToLower().Equals("true");
					}
					else if(key.StartsWith("isnullable"))
					{
						argument.blh = value.ToLower().Equals("true");
						nullableSet = true;
					}
					else if(key.StartsWith("prop"))
					{
						argument.G = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "columnsize"))
					{
						argument.O = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "precision"))
					{
						argument.N = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "decimaldigits") || StringHelper2.EqualsIgnoreCase(key, "numericscale") || StringHelper2.EqualsIgnoreCase(key, "scale"))
					{
						argument.S = value;
					}
					else if(key.StartsWith("other"))
					{
						argument.q = value;
					}
					else if(key.StartsWith("alias"))
					{
						argument.K = value;
					}
					else if(key.StartsWith("reference"))
					{
						argument.y = value;
					}
					else if(key.StartsWith("validate"))
					{
						argument.U = value.ToLower().Equals("true") ? 1 : 0;
					}
					else if(key.StartsWith("relationships"))
					{
						argument.p = value;
					}
				}
				Attributes.Add(argument);
			}
			else if(element.Equals("ns"))
			{
				KeyValue ns = new KeyValue();
				for(int i = 0; i < definition.W.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.W.Get(i);
					string key = node.V().ToLower();
					string value = node.C();
					if(key.StartsWith("pref"))
					{
						ns.j = value;
					}
					else if(key.StartsWith("name"))
					{
						ns.f = value;
					}
				}
				ns.M(ns.j, ns.f);
				if(ns.j != null)
				{
					NamespacePrefixes.Add(ns.j);
					NamespaceUris.Add(ns.f);
				}
			}
			else if(element.Equals("output"))
			{
				OperationArgument argument = new OperationArgument();
				for(int i = 0; i < definition.W.Count(); i++)
				{
					AttributeNode node = (AttributeNode)definition.W.Get(i);
					string key = node.V().ToLower();
					string space = node.B().ToLower();
					string value = node.C();
					if(space.Equals("other"))
					{
						argument.u.Add(key, value);
					}
					else if(key.StartsWith("desc"))
					{
						argument.L = value;
					}
					else if(key.Equals("name"))
					{
						argument.f = value;
					}
					else if(key.StartsWith("type"))
					{
						argument.A = value;
					}
					else if(key.Equals("group"))
					{
						argument.H = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "columnsize"))
					{
						argument.O = value;
					}
					else if(StringHelper2.EqualsIgnoreCase(key, "precision"))
					{
						argument.N = value;
					}
					else if(key.StartsWith("other"))
					{
						argument.q = value;
					}
					else if(key.StartsWith("alias"))
					{
						argument.K = value;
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

		private string FormatArgument(OperationArgument argument)
		{
			string text = " " + FormatLabel(argument.f) + argument.L + "\n";
			if(argument.B != null && argument.B.Count() > 0)
			{
				text = text + " " + FormatLabel("") + " Allowed Values : ";
				for(int i = 0; i < argument.B.Count(); i++)
				{
					if(i != 0)
					{
						text += ", ";
					}
					text += (string)argument.B.Get(i);
				}
				text += "\n";
			}
			if(argument.J != null)
			{
				text = text + " " + FormatLabel("") + " Default : " + argument.J + "\n";
			}
			return text;
		}

		private string FormatLabel(string label)
		{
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

		public Item BuildInfoItem(Item input, ExecutionContext context)
		{
			Item meta = context.GetMeta();
			Item postData = context.EnsureItem("_postdata");
			postData.SetMarked(true);
			Item pathInfo = new Item("pathinfo_item");
			bool hasPath = Helpers.aC(meta.GetAttribute("odata:path", false), pathInfo);
			if(hasPath)
			{
				Helpers.N("FormatAsEntry", context.Options);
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
				isJson = post != null;
			}
			if(post != null)
			{
				Helpers.S(context, postData, post, isJson);
				Helpers.hp(postData);
				Helpers.N("FormatAsEntry", context.Options);
			}
			Item info = new Item("info_item");
			ItemList keyNames = new ItemList();
			for(int i = 0; i < Attributes.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Attributes.Get(i);
				KnownAttribute attribute = Helpers.hV(argument.f.Replace(" ", ""));
				if(attribute == null)
				{
					throw new ConnectorException(serviceName, "Info could not be processed. An invalid attribute name '" + argument.f + "' was used.");
				}
				if(argument.ble)
				{
					keyNames.Add(attribute.u);
				}
				if(!attribute.bls && !attribute.t)
				{
					string value = postData.GetAttribute(Helpers.IsNullOrEmpty(argument.K) ? argument.f : argument.K, false);
					if(value == null)
					{
						value = postData.GetAttribute(attribute.u, false);
					}
					if(value == null)
					{
						value = postData.GetAttribute(attribute.w, false);
					}
					if(pathInfo.GetValue(attribute.u) != null)
					{
						meta.SetAttribute("odatapath:" + attribute.u, pathInfo.GetValue(attribute.u));
					}
					int count = input.CountValues(attribute.u, true);
					if(count > 1)
					{
						throw new ConnectorException(serviceName, "The data table " + GetOperationName() + " expects a single value for the attribute '" + argument.f + "'. More than one value was provided.");
					}
					if(value == null)
					{
						value = input.GetValue(attribute.u);
					}
					if(value == null)
					{
						value = input.GetValue(attribute.w);
					}
					if(value != null)
					{
						if(argument.B != null && argument.B.Count() > 0)
						{
							string allowed = "";
							int index = 0;
							for(; index < argument.B.Count(); index++)
							{
								if(index != 0)
								{
									allowed += ", ";
								}
								allowed += (string)argument.B.Get(index);
								if(value.Equals((string)argument.B.Get(index)))
								{
									break;
								}
							}
							if(index == argument.B.Count())
							{
								throw new ConnectorException(serviceName, "The data table " + GetOperationName() + " expects one of the following as a value for the attribute '" + argument.f + "'. The eligible values are: " + allowed);
							}
						}
						if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.U))
						{
							if(!IsSafeValue(value))
							{
								throw ExceptionFactory.Create(serviceName, "Invalid input for attribute {0} to operation {1}.", new object[] { argument.f, GetOperationName() });
							}
						}
					}
					info.SetAttribute(attribute.u, value);
				}
				else if(attribute.bls)
				{
					ItemList list = input.GetValues(attribute.w, true);
					if(list != null)
					{
						for(int j = 0; j < list.Count(); j++)
						{
							string value = (string)list.Get(j);
							if(argument.B != null && argument.B.Count() > 0)
							{
								string allowed = "";
								int index = 0;
								for(; index < argument.B.Count(); index++)
								{
									if(index != 0)
									{
										allowed += ", ";
									}
									allowed += (string)argument.B.Get(index);
									if(value.Equals((string)argument.B.Get(index)))
									{
										break;
									}
								}
								if(index == argument.B.Count())
								{
									throw new ConnectorException(serviceName, "The operation " + GetOperationName() + " expects one of the following as a value for the attribute '" + argument.f + "'. The eligible values are: " + allowed);
								}
							}
							if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.U))
							{
								if(!IsSafeValue(value))
								{
									throw ExceptionFactory.Create(serviceName, "Invalid input for attribute {0} to operation {1}.", new object[] { argument.f, GetOperationName() });
								}
							}
						}
					}
					info.SetAttribute(attribute.w, list);
				}
				else
				{
					throw new ConnectorException(serviceName, "Info could not be processed. An invalid attribute name '" + argument.f + "' was used.");
				}
			}
			if(keyNames.Count() == 1 && info.GetValue((string)keyNames.Get(0)) == null && pathInfo.GetAttribute("_defaultVALUE", false) != null)
			{
				meta.SetAttribute("odatapath:" + keyNames.Get(0), pathInfo.GetAttribute("_defaultVALUE", false));
			}
			ProcessInputs(context, info, input, null);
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
					string link = Helpers.i() + "?@html";
					if(link.Length > 0)
					{
						meta.SetAttribute("rss:link", link);
					}
				}
			}
			return info;
		}

		private void ProcessInputs(ExecutionContext context, Item target, Item input, string resolverSource)
		{
			for(int i = 0; i < Inputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Inputs.Get(i);
				string attributeName = argument.f.Replace(" ", "");
				KnownAttribute attribute = Helpers.hV(attributeName);
				if(attribute == null)
				{
					throw ExceptionFactory.Create(serviceName, "The inputs could not be processed. An invalid attribute name '{0}' was used.", new object[] { argument.f });
				}
				if(!attribute.bls && !attribute.t)
				{
					bool found = false;
					string value = null;
					int count = input.CountValues(attribute.w, true);
					if(count == 1)
					{
						found = true;
						value = input.GetValue(attribute.w);
						if(argument.B != null && argument.B.Count() > 0)
						{
							string allowed = "";
							int index = 0;
							for(; index < argument.B.Count(); index++)
							{
								if(index != 0)
								{
									allowed += ", ";
								}
								allowed += (string)argument.B.Get(index);
								if(value.Equals((string)argument.B.Get(index)))
								{
									break;
								}
							}
							if(index == argument.B.Count())
							{
								throw ExceptionFactory.Create(serviceName, "The operation {0} expects one of the following as a value for the attribute {1}'. The eligible values are: {2}.", new object[] { GetOperationName(), argument.f, allowed });
							}
						}
						if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.U))
						{
							if(!IsSafeValue(value))
							{
								throw ExceptionFactory.Create(serviceName, "Invalid input for attribute {0} to operation {1}.", new object[] { argument.f, GetOperationName() });
							}
						}
					}
					else if(count > 1)
					{
						throw ExceptionFactory.Create(serviceName, "The operation {0} expects a single value for the attribute {1}. More than one value was provided.", new object[] { GetOperationName(), argument.f });
					}
					if(!found && !Helpers.IsNullOrEmpty(argument.t))
					{
						string resolved = null;
						if(resolverSource != null)
						{
							ValueResolver resolver = new ValueResolver(resolverSource);
							resolved = resolver.Y(argument.t);
						}
						if(resolved != null)
						{
							value = resolved;
							found = true;
						}
					}
					if(!found && argument.J != null)
					{
						value = argument.J;
						found = true;
					}
					if(argument.j && !found)
					{
						throw ExceptionFactory.Create(serviceName, "The attribute {0} is required by {1}.", new object[] { argument.f, GetOperationName() });
					}
					if(found)
					{
						target.SetAttribute(attribute.w, value);
					}
				}
				else if(attribute.bls)
				{
					ItemList list = input.GetValues(attribute.w, true);
					if(argument.j && (list == null || list.Count() == 0))
					{
						throw ExceptionFactory.Create(serviceName, "The attribute {0} is required by {1}.", new object[] { argument.f, GetOperationName() });
					}
					if(list != null)
					{
						for(int j = 0; j < list.Count(); j++)
						{
							string value = (string)list.Get(j);
							if(argument.B != null && argument.B.Count() > 0)
							{
								string allowed = "";
								int index = 0;
								for(; index < argument.B.Count(); index++)
								{
									if(index != 0)
									{
										allowed += ", ";
									}
									allowed += (string)argument.B.Get(index);
									if(value.Equals((string)argument.B.Get(index)))
									{
										break;
									}
								}
								if(index == argument.B.Count())
								{
									throw ExceptionFactory.Create(serviceName, "The operation {0} expects one of the following as a value for the attribute {1}. The eligible values are: {2}.", new object[] { GetOperationName(), argument.f, allowed });
								}
							}
							if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.U))
							{
								if(!IsSafeValue(value))
								{
									throw ExceptionFactory.Create(serviceName, "Invalid input for attribute {0} to operation {1}.", new object[] { argument.f, GetOperationName() });
								}
							}
						}
					}
					target.SetAttribute(attribute.w, list);
				}
				else
				{
					ItemList matches = input.GetNames(argument.f, true);
					if(argument.j && matches.Count() == 0)
					{
						throw ExceptionFactory.Create(serviceName, "At least one attribute matching {0} is required to call the operation {1}.", new object[] { argument.f, GetOperationName() });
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
								if(argument.B != null && argument.B.Count() > 0)
								{
									string allowed = "";
									int index = 0;
									for(; index < argument.B.Count(); index++)
									{
										allowed = allowed + (string)argument.B.Get(index) + "\n";
										if(value.Equals((string)argument.B.Get(index)))
										{
											break;
										}
									}
									if(index == argument.B.Count())
									{
										throw ExceptionFactory.Create(serviceName, "The operation {0} expects one of the following as a value for the attribute {1}. The eligible values are: {2}.", new object[] { GetOperationName(), argument.f, allowed });
									}
								}
								if(IsValidationEnabled(Validate) || IsValidationEnabled(argument.U))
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

		public Item BuildSummary(Item input, ExecutionContext context)
		{
			Item output = context.GetOutputItem();
			Item meta = context.GetMeta();
			string resolverSource = context.Options.Q;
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
					string link = Helpers.i() + "?@html";
					if(link.Length > 0)
					{
						meta.SetAttribute("rss:link", link);
					}
				}
			}
			if(meta.CountValues("rss:treatas") == 0 && TreatAs != null)
			{
				meta.SetAttribute("rss:treatas", TreatAs);
			}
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
					names.Add(argument.f);
					descriptions.Add(argument.L);
					if(argument.J == null)
					{
						defaults.Add("");
						nullDefaults.Add("true");
					}
					else
					{
						defaults.Add(argument.J);
						nullDefaults.Add("false");
					}
					sources.Add(argument.t);
					styles.Add(argument.V);
					groups.Add(argument.H);
					types.Add(argument.A);
					others.Add(argument.q);
					aliases.Add(argument.K);
					keys.Add(argument.ble ? "true" : "false");
					required.Add(argument.j.ToString());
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
					outputNames.Add(argument.f);
					outputDescriptions.Add(argument.L);
					outputTypes.Add(argument.A);
					outputOthers.Add(argument.q);
					outputAliases.Add(argument.K);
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
					names.Add(argument.f);
					descriptions.Add(argument.L);
					styles.Add(argument.V);
					types.Add(argument.A);
					others.Add(argument.q);
					aliases.Add(argument.K);
					keys.Add(argument.ble ? "true" : "false");
					readOnly.Add(argument.blf ? "true" : "false");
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
					xml = xml + "<input name=\"" + argument.f + "\" ";
					xml = xml + "description=\"" + Helpers.EscapeXml(argument.L) + "\" ";
					if(!Helpers.IsNullOrEmpty(argument.J))
					{
						xml = xml + "default=\"" + Helpers.EscapeXml(argument.J) + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.t))
					{
						xml = xml + "source=\"" + argument.t + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.V))
					{
						xml = xml + "style=\"" + argument.V + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.H))
					{
						xml = xml + "group=\"" + argument.H + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.A))
					{
						xml = xml + "xs:type=\"" + argument.A + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.q))
					{
						xml = xml + "other=\"" + argument.q + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.K))
					{
						xml = xml + "alias=\"" + argument.K + "\" ";
					}
					if(argument.ble)
					{
						xml += "key=\"true\" ";
					}
					if(argument.B != null && argument.B.Count() > 0)
					{
						xml += "values=\"";
						for(int j = 0; j < argument.B.Count(); j++)
						{
							if(j != 0)
							{
								xml += ",";
							}
							xml += (string)argument.B.Get(j);
						}
						xml += "\" ";
					}
					xml = xml + "required=\"" + argument.j + "\" ";
					xml += "/>\n";
				}
				for(int i = 0; i < Outputs.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Outputs.Get(i);
					xml = xml + "<output name=\"" + argument.f + "\" ";
					if(!Helpers.IsNullOrEmpty(argument.A))
					{
						xml = xml + "xs:type=\"" + argument.A + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.q))
					{
						xml = xml + "other=\"" + argument.q + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.K))
					{
						xml = xml + "alias=\"" + argument.K + "\" ";
					}
					xml = xml + "description=\"" + argument.L + "\"/>\n";
				}
			}
			else
			{
				for(int i = 0; i < Attributes.Count(); i++)
				{
					OperationArgument argument = (OperationArgument)Attributes.Get(i);
					xml = xml + "<attr name=\"" + Helpers.EscapeXml(argument.f) + "\" ";
					xml = xml + "description=\"" + Helpers.EscapeXml(argument.L) + "\" ";
					if(!Helpers.IsNullOrEmpty(argument.V))
					{
						xml = xml + "style=\"" + argument.V + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.A))
					{
						xml = xml + "xs:type=\"" + argument.A + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.O))
					{
						xml = xml + "columnsize=\"" + argument.O + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.N))
					{
						xml = xml + "precision=\"" + argument.N + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.q))
					{
						xml = xml + "other=\"" + argument.q + "\" ";
					}
					if(!Helpers.IsNullOrEmpty(argument.K))
					{
						xml = xml + "alias=\"" + argument.K + "\" ";
					}
					if(argument.ble)
					{
						xml += "key=\"true\" ";
					}
					if(argument.B != null && argument.B.Count() > 0)
					{
						xml += "values=\"";
						for(int j = 0; j < argument.B.Count(); j++)
						{
							if(j != 0)
							{
								xml += ",";
							}
							xml += Helpers.EscapeXml((string)argument.B.Get(j));
						}
						xml += "\" ";
					}
					xml += "/>\n";
				}
			}
			xml += "</info>";
			return xml;
		}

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
				json = json + "{\"name\":\"" + JsonEscaper.Escape(argument.f) + "\"";
				json = json + ",\"description\":\"" + JsonEscaper.Escape(argument.L) + "\"";
				json = json + ",\"alias\":\"" + JsonEscaper.Escape(argument.K) + "\"";
				json = json + ",\"key\":" + (argument.ble ? "true" : "false");
				json = json + ",\"type\":\"" + JsonEscaper.Escape(argument.A) + "\"";
				if(argument.B != null && argument.B.Count() > 0)
				{
					json += ",\"values\": [";
					for(int j = 0; j < argument.B.Count(); j++)
					{
						if(j != 0)
						{
							json += ",";
						}
						json = json + "\"" + JsonEscaper.Escape((string)argument.B.Get(j)) + "\"";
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
				json = json + "{\"name\":\"" + JsonEscaper.Escape(argument.f) + "\"";
				json = json + ",\"description\":\"" + JsonEscaper.Escape(argument.L) + "\"";
				json = json + ",\"default\":\"" + JsonEscaper.Escape(argument.J) + "\"";
				json = json + ",\"source\":\"" + JsonEscaper.Escape(argument.t) + "\"";
				json = json + ",\"alias\":\"" + JsonEscaper.Escape(argument.K) + "\"";
				json = json + ",\"key\":" + (argument.ble ? "true" : "false");
				json = json + ",\"required\":\"" + (argument.j ? "true" : "false") + "\"";
				json = json + ",\"type\":\"" + JsonEscaper.Escape(argument.A) + "\"";
				if(argument.B != null && argument.B.Count() > 0)
				{
					json += ",\"values\": [";
					for(int j = 0; j < argument.B.Count(); j++)
					{
						if(j != 0)
						{
							json += ",";
						}
						json = json + "\"" + JsonEscaper.Escape((string)argument.B.Get(j)) + "\"";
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
				json = json + "{\"name\":\"" + JsonEscaper.Escape(argument.f) + "\"";
				json = json + ",\"description\":\"" + JsonEscaper.Escape(argument.L) + "\"";
				json = json + ",\"alias\":\"" + JsonEscaper.Escape(argument.K) + "\"";
				json = json + ",\"type\":\"" + JsonEscaper.Escape(argument.A) + "\"";
				json += "}";
			}
			json += "]";
			json += "}";
			return json;
		}

		public string BuildCompactXml()
		{
			string xml = "<" + DirectiveDescriptor.o(serviceName, "info") + " ";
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
				xml = xml + "<input name=\"" + argument.f + "\" ";
				xml = xml + "description=\"" + Helpers.EscapeXml(argument.L) + "\" ";
				if(argument.J != null)
				{
					xml = xml + "default=\"" + Helpers.EscapeXml(argument.J) + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.t))
				{
					xml = xml + "source=\"" + argument.t + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.V))
				{
					xml = xml + "style=\"" + argument.V + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.H))
				{
					xml = xml + "group=\"" + argument.H + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.A))
				{
					xml = xml + "xs:type=\"" + argument.A + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.q))
				{
					xml = xml + "other=\"" + argument.q + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.K))
				{
					xml = xml + "alias=\"" + argument.K + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.G))
				{
					xml = xml + "properties=\"" + argument.G + "\" ";
				}
				if(argument.ble)
				{
					xml += "key=\"true\" ";
				}
				if(argument.U != -1)
				{
					xml = xml + "validate=\"" + ((argument.U == 1) ? "true" : "false") + "\" ";
				}
				if(argument.B != null && argument.B.Count() > 0)
				{
					xml += "values=\"";
					for(int j = 0; j < argument.B.Count(); j++)
					{
						if(j != 0)
						{
							xml += ",";
						}
						xml += (string)argument.B.Get(j);
					}
					xml += "\" ";
				}
				xml = xml + "required=\"" + (argument.j ? "True" : "False") + "\" ";
				xml += "/>\n";
			}
			for(int i = 0; i < Attributes.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Attributes.Get(i);
				xml = xml + "<attr name=\"" + Helpers.EscapeXml(argument.f) + "\" ";
				xml = xml + "description=\"" + Helpers.EscapeXml(argument.L) + "\" ";
				if(!Helpers.IsNullOrEmpty(argument.V))
				{
					xml = xml + "style=\"" + argument.V + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.A))
				{
					xml = xml + "xs:type=\"" + argument.A + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.q))
				{
					xml = xml + "other=\"" + argument.q + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.K))
				{
					xml = xml + "alias=\"" + argument.K + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.G))
				{
					xml = xml + "properties=\"" + argument.G + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.O))
				{
					xml = xml + "columnsize=\"" + argument.O + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.S))
				{
					xml = xml + "scale=\"" + argument.S + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.N))
				{
					xml = xml + "precision=\"" + argument.N + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.y))
				{
					xml = xml + "reference=\"" + argument.y + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.J))
				{
					xml = xml + "default=\"" + Helpers.EscapeXml(argument.J) + "\" ";
				}
				if(argument.ble)
				{
					xml += "key=\"true\" ";
				}
				if(argument.blf)
				{
					xml += "readonly=\"true\" ";
				}
				if(argument.B != null && argument.B.Count() > 0)
				{
					xml += "values=\"";
					for(int j = 0; j < argument.B.Count(); j++)
					{
						if(j != 0)
						{
							xml += ",";
						}
						xml += Helpers.EscapeXml((string)argument.B.Get(j));
					}
					xml += "\" ";
				}
				xml = xml + "required=\"" + (argument.j ? "True" : "False") + "\" ";
				xml += "/>\n";
			}
			for(int i = 0; i < Outputs.Count(); i++)
			{
				OperationArgument argument = (OperationArgument)Outputs.Get(i);
				xml = xml + "<output name=\"" + argument.f + "\" ";
				if(!Helpers.IsNullOrEmpty(argument.A))
				{
					xml = xml + "xs:type=\"" + argument.A + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.H))
				{
					xml = xml + "group=\"" + argument.H + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.O))
				{
					xml = xml + "columnsize=\"" + argument.O + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.N))
				{
					xml = xml + "precision=\"" + argument.N + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.q))
				{
					xml = xml + "other=\"" + argument.q + "\" ";
				}
				if(!Helpers.IsNullOrEmpty(argument.K))
				{
					xml = xml + "alias=\"" + argument.K + "\" ";
				}
				xml = xml + "description=\"" + argument.L + "\"/>\n";
			}
			xml = xml + "</" + DirectiveDescriptor.o(serviceName, "info") + ">";
			return xml;
		}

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

		public string GetCompileOption(string name)
		{
			if(compileOptions == null || Helpers.IsNullOrEmpty(name) || !compileOptions.ContainsKey(name.ToLower()))
			{
				return null;
			}
			return compileOptions.Get(name.ToLower());
		}

		public string GetCompileOptionOrDefault(string name, string defaultValue)
		{
			string value = GetCompileOption(name);
			return (value == null) ? defaultValue : value;
		}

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

		private static bool IsSafeValue(string value)
		{
			if(value == null || value.Length < 7)
			{
				return true;
			}
			value = Helpers.h(value);
			return !value.Contains("<script") && !value.Contains("<iframe");
		}

		public static int ModeFull = 0;

		public static int ModeNoInputs = 1;

		public static int ModeSummary = 1;

		public static int ModeNoNamespaces = 3;

		public static int ModeNoOutputs = 2;

		private static string[] NoInfoMessages = new string[]
		{
			"This service does not define any meta-information (see the keyword mirorel:info in MIRORELScript guide).",
			"Please encourage the administrator of this service to describe the API of this service.",
			"Simple meta-information not only clarifies the usage but also facilitates calling the service using software tools."
		};

		internal static DirectiveDescriptor InfoCheck = new DirectiveDescriptor("info_check", "mirorel:info_check", "api:info_check", "arc:info_check", new string[0]);

		internal string NameFilter = "*";

		internal ItemList Inputs = null;

		internal ItemList Outputs = null;

		public ItemList Attributes = null;

		internal ItemList NamespacePrefixes = null;

		internal ItemList NamespaceUris = null;

		public string Title = "";

		internal string Link = "";

		internal string Name = "";

		internal string Keywords = "";

		internal string DefaultPrefix = "";

		public string Description = "";

		internal string Style = "";

		internal string TreatAs = null;

		internal string Url = null;

		internal string Methods = "";

		internal string Properties = "";

		internal int Format = 0;

		internal bool Strict = false;

		internal int Validate = -1;

		internal bool ValidateDefault = false;

		public string Connection = "";

		public string RestrictUser = "";

		public string RestrictRole = "";

		public ItemBag OtherInfo = new ItemBag();

		public bool DescribesApi = false;

		private InfoParser parser = null;

		private string serviceName = null;

		private IndexTable<string, string> compileOptions;
	}
}
