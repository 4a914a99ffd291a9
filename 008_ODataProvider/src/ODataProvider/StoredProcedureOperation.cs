/*
 * Turns a SQL EXEC of a dynamic stored procedure into an OData function or action call and runs it
 * through UrlOperation. It acts only when UseDynamicStoredProcedures is true and the parsed query
 * is a stored procedure. After loading the procedure's metadata, it sorts each EXEC argument into
 * a bound table key, a collection table or a named parameter group. The URL is then built from the
 * bound entity, the collection href or the service URL, plus the procedure name with inline
 * parameters for GET, or with a JSON or XML body otherwise. Output parameters set the result shape
 * in RequestData.
 */
using System;

namespace ODataProvider {
internal class StoredProcedureOperation : ODataRequestBuilder, ConnectionCommandBase {
  public void Execute(CommandArguments args) {
    Initialize(args);

    BuildStoredProcedureRequest(args);
  }

  public void BuildStoredProcedureRequest(CommandArguments args) {
    // With the option off, nothing is built and UrlOperation is never called.
    if (!Connection.GetBoolProperty("UseDynamicStoredProcedures", false)) {
      return;
    }
    EvdeFen.Sql.SqlParser query = (EvdeFen.Sql.SqlParser) args.GetContextProperty("query");
    if (query.IsStoredProcedure()) {
      EvdeFen.Sql.SqlExecStatement exec = query.GetExec();
      EvdeFen.Sql.SpInfo[] procedures = null;
      StoredProcedureParameterList parameters = null;
      try {
        // The metadata must name exactly one procedure and include a parameter list. Anything
        // else, including lookup errors, ends as a ClientException wrapping the cause.
        procedures = Connection.GetProcedures(exec.GetTable().GetCatalog(), exec.GetTable().GetSchema(), exec.GetTableName());
        parameters = Connection.ListProcedureParameters(exec.GetTable().GetCatalog(), exec.GetTable().GetSchema(), exec.GetTableName());
        if (procedures == null || procedures.Length != 1 || parameters == null) {
          throw new ClientException("Unable to retrieve metadata about the stored procedure " + exec.GetTableName() + ".");
        }
      } catch (System.Exception ex) {
        throw new ClientException(ex);
      }
      // unqualifiedName stays true only when the URL is based on ServiceUrl or the request url.
      // Each entity-set branch below clears it, so there the procedure name gets its schema
      // namespace.
      bool unqualifiedName = true;
      EvdeFen.Sql.SpInfo procedure = procedures[0];
      // keyColumns collects EXEC arguments that supply key values for the bound table. groups
      // collects the remaining parameters, keyed by their OData parameter name.
      ValueList<EvdeFen.Sql.SqlColumn> keyColumns = new ValueList<EvdeFen.Sql.SqlColumn>();
      StringDictionary<string, ProcedureParameterGroup> groups = new StringDictionary<string, ProcedureParameterGroup>();
      if (procedures != null && procedures.Length == 1 && parameters != null) {
        string httpMethod = procedure.GetExtraInfo("other:httpmethod");
        string boundTable = null;
        // A procedure-level associated table makes this a collection call and skips the
        // per-argument binding analysis below, so isFirstBound stays false for every argument.
        string collectionTable = procedure.GetExtraInfo("other:associatedtable");
        string boundParamName = null;
        foreach (EvdeFen.Sql.SqlColumn column in exec.GetColumns()) {
          string paramName = column.GetColumnName();
          // Argument names may carry a leading @, which is stripped before matching parameter
          // metadata; for example, @CustomerID matches CustomerID.
          if (paramName.StartsWith("@")) {
            paramName = paramName.Substring(1);
          }
          EvdeFen.Sql.SpParameterInfo paramInfo = parameters.FindParameter(paramName);
          string tableName = null;
          ValueList<string> tableOptions = null;
          bool isFirstBound = false;
          bool isCollection = false;
          // Binding flags are read only for parameters found in the metadata, and only when the
          // procedure has no associated table.
          if (paramInfo != null && StringHelper.IsNullOrEmpty(collectionTable)) {
              isCollection = paramInfo.GetExtraInfo("other:odataparamtype").StartsWith("Collection(");
              isFirstBound = StringHelper.ToBool(paramInfo.GetExtraInfo("other:isfirstbound"), false);
              tableName = paramInfo.GetExtraInfo("other:associatedtable");
              // A first-bound parameter with type code 1, no table of its own and a name ending in
              // _table takes its table name from the argument's value. Its allowed table names
              // come from its values metadata.
              if (isFirstBound && tableName == null && paramInfo.GetParamType() == 1 && paramInfo.GetParameterName().EndsWith("_table") && column.GetValueExpr() != null) {
                tableName = column.GetValueExpr().Evaluate().GetValueAsString(null);
                tableOptions = StringHelper.WG(StringHelper.Us(paramInfo.GetExtraInfo("other:values"), true));
              }
          }
          // A table name not found exactly among the options is retried ignoring case. If it is
          // still absent, the error lists every option joined by commas, for example [
          // Orders,Customers ].
          if (isFirstBound && tableOptions != null && !StringHelper.IsNullOrEmpty(tableName) && !tableOptions.Contains(tableName)) {
            bool found = false;
            CamlStringBuilder available = new CamlStringBuilder();
            foreach (string option in tableOptions) {
              if (StringHelper.EqualsIgnoreCase(option, tableName)) {
                  found = true;
                  break;
              }
              available.vQ((available.X() > 0) ? "," : "").vQ(option);
            }
            if (!found) {
              throw new CompileException("500", "Table option [ " + tableName + " ] specified for " + paramInfo.GetParameterName() + " not available. Please pick from the available options of [ " + available.ToString() + " ]");
            }
            // On this path the _table argument itself counts as a key column. In the else branch,
            // arguments ending in _table are left out of keyColumns.
            keyColumns.Add(column);
          } else {
            if (isFirstBound && !StringHelper.IsNullOrEmpty(tableName) && !paramName.EndsWith("_table")) {
                keyColumns.Add(column);
            }
          }
          // The first non-collection bound table wins and records its OData parameter name. A
          // bound collection parameter sets collectionTable instead, if none is set yet.
          if (isFirstBound && !StringHelper.IsNullOrEmpty(tableName) && boundTable == null && !isCollection) {
            boundTable = tableName;
            boundParamName = paramInfo.GetExtraInfo("other:odataparamname");
          } else {
              if (isFirstBound && !StringHelper.IsNullOrEmpty(tableName) && collectionTable == null && isCollection) {
                  collectionTable = tableName;
                  boundParamName = paramInfo.GetExtraInfo("other:odataparamname");
              } else {
                  // A later first-bound argument naming a different table is accepted only when it
                  // shares the bound OData parameter name and ends in _table; it then replaces the
                  // bound table. Any other mix of tables throws.
                  if (isFirstBound && !StringHelper.IsNullOrEmpty(tableName) && !boundTable.Equals(tableName)) {
                      if (paramInfo.GetExtraInfo("other:odataparamname").Equals(boundParamName) && paramName.EndsWith("_table")) {
                          boundTable = tableName;
                      } else {
                          throw new CompileException("500", "Unable to honor the request. Keys from tables [" + boundTable + "] and [" + tableName + "] were referenced, but only one may be used at a time.");
                      }
                  } else {
                      // Non-bound arguments are grouped by OData parameter name. The group's
                      // associated table is taken from the first member seen with that name.
                      if (!isFirstBound) {
                          string odataParamName = paramInfo.GetExtraInfo("other:odataparamname");
                          ProcedureParameterGroup group = null;
                          if (groups.ContainsKey(odataParamName)) {
                              group = groups.e(odataParamName);
                          } else {
                              group = new ProcedureParameterGroup();
                              group.AssociatedTable = paramInfo.GetExtraInfo("other:associatedtable");
                              group.ODataParamName = odataParamName;
                              groups.O(group.ODataParamName, group);
                          }
                          group.Parameters.O(column, paramInfo);
                      }
                  }
              }
          }
        }
        CamlStringBuilder url = new CamlStringBuilder();
        // postData stays null for GET requests.
        string postData = null;
        // URL base, in priority order: the collection table's href, then the bound table's href
        // with a key segment, then ServiceUrl, then the request's url.
        if (!StringHelper.IsNullOrEmpty(collectionTable)) {
          EvdeFen.Sql.TableInfo table = ColumnProvider.Y(args, collectionTable, false);
          url.vQ(table.GetExtraInfo("other:TableHref"));
          unqualifiedName = false;
        } else {
          if (!StringHelper.IsNullOrEmpty(boundTable)) {
            EvdeFen.Sql.TableInfo table = ColumnProvider.Y(args, boundTable, false);
            ColumnResolver columns = ColumnProvider.l(args, boundTable);
            if (table == null || columns == null) {
              throw new CompileException("500", "Unable to find metadata for a table name matching [" + boundTable + "].");
            }
            StringDictionary<string, EvdeFen.Sql.SqlColumn> keyInputs = new StringDictionary<string, EvdeFen.Sql.SqlColumn>();
            // Columns failing the gi check are skipped. For each remaining column, the matching
            // argument is the one whose heirarchy text after the first dot equals the column name,
            // ignoring case; for example, Orders.OrderID matches OrderID.
            for (int i = 0; i < columns.e(); i++) {
              if (!columns.gi(i)) {
                continue;
              }
              EvdeFen.Sql.ColumnInfo keyColumn = columns.e(i);
              EvdeFen.Sql.SqlColumn keyInput = null;
              string keyName = null;
              foreach (EvdeFen.Sql.SqlColumn candidate in keyColumns) {
                string candidateName = candidate.GetColumnName();
                if (candidateName.IndexOf('@') == 0) {
                  candidateName = candidateName.Substring(1);
                }
                EvdeFen.Sql.SpParameterInfo candidateInfo = parameters.FindParameter(candidateName);
                string hierarchy = candidateInfo.GetExtraInfo("other:heirarchy");
                if (!StringHelper.IsNullOrEmpty(hierarchy)) {
                    string hierarchyColumn = hierarchy.Substring(hierarchy.IndexOf('.') + 1);
                    if (StringHelper.EqualsIgnoreCase(keyColumn.GetColumnName(), hierarchyColumn)) {
                      keyInput = candidate;
                      keyName = keyColumn.GetColumnName();
                      break;
                    }
                }
              }
              // Each processed column needs both a matching argument and a non-empty evaluated
              // value. Otherwise compilation fails, naming the column or the parameter.
              if (keyInput == null) {
                throw new CompileException("500", "Missing primary key input for [" + keyColumn.GetTableName() + "." + keyColumn.GetColumnName() + "].");
              }
              if (StringHelper.IsNullOrEmpty(keyInput.GetValueExpr().Evaluate().GetValueAsString(null))) {
                throw new CompileException("500", "Missing primary key input for parameter [" + keyInput.GetColumnName() + "].");
              }
              keyInputs.O(keyName, keyInput);
            }
            string tableHref = table.GetExtraInfo("other:TableHref");
            // With one key the segment holds just the literal, as in Orders(literal). With several
            // keys, each is written as name=literal and separated by commas, as in
            // Orders(OrderID=literal,LineNo=literal). With no key inputs, the bare table href is
            // used.
            if (keyInputs.q() > 0) {
              KeyEnumerator keys = keyInputs.b();
              while (keys.Dn()) {
                string keyName = (string) keys.DS();
                EvdeFen.Sql.SqlColumn keyInput = keyInputs.e(keyName);
                string inputName = keyInput.GetColumnName();
                if (inputName.IndexOf('@') == 0) {
                  inputName = inputName.Substring(1);
                }
                EvdeFen.Sql.SpParameterInfo inputInfo = parameters.FindParameter(inputName);
                string paramType = inputInfo.GetExtraInfo("other:odataparamtype");
                // Each key literal is formatted by its parameter's odataparamtype, using the date
                // formats and ConvertToTimezone.
                string literal = ODataFormatter.FormatLiteralOptions(paramType, keyInput.GetValueExpr().Evaluate().GetValueAsString(null), GetODataVersionNumber(), "", false, this.GetDateFormat(), GetDateTimeFormat(), this.GetDateTimeOffsetFormat(), ConvertToTimezone, true);
                if (url.X() == 0) {
                    url.vQ(tableHref + "(");
                    unqualifiedName = false;
                } else {
                    url.vQ(",");
                }
                if (keyInputs.q() > 1) {
                  url.vQ(StringHelper.UrlEncode(keyName) + "=" + literal);
                } else {
                  url.vQ(literal);
                }
              }
              url.vQ(")");
            } else {
              unqualifiedName = false;
              url.vQ(tableHref);
            }
          } else {
            if (!StringHelper.IsNullOrEmpty(ServiceUrl)) {
              url.vQ(ServiceUrl);
            } else {
                if (!StringHelper.IsNullOrEmpty(RequestData.GetValue("url"))) {
                    url.vQ(RequestData.GetValue("url"));
                }
            }
          }
        }
        if (url.u("/") != url.X() - 1) {
            url.vQ('/');
        }
        // Entity-set based URLs use namespace.ProcedureName; a URL based on the service root uses
        // the plain procedure name.
        url.vQ(unqualifiedName ? procedure.GetProcedureName() : procedure.GetExtraInfo("other:schemanamespace") + "." + procedure.GetProcedureName());
        url.vQ("(");
        // For GET, every grouped parameter is written inline inside the parentheses as
        // odataparamname=literal pairs separated by commas.
        if (httpMethod.Equals("GET")) {
          KeyEnumerator groupKeys = groups.b();
          bool first = true;
          while (groupKeys.Dn()) {
            string groupName = (string) groupKeys.DS();
            ProcedureParameterGroup group = groups.e(groupName);
            KeyEnumerator members = group.Parameters.b();
            while (members.Dn()) {
              EvdeFen.Sql.SqlColumn member = (EvdeFen.Sql.SqlColumn) members.DS();
              EvdeFen.Sql.SpParameterInfo memberInfo = group.Parameters.e(member);
              string memberType = memberInfo.GetExtraInfo("other:odataparamtype");
              if (memberType.StartsWith("Collection(")) {
                // The start index 11 is the length of 'Collection(', so the element type inside
                // the parentheses is what gets formatted.
                memberType = TextHelper.Substring(memberType, 11, memberType.Length - 1);
              }
              string enumType = "";
              bool isEnumeration = StringHelper.ToBool(memberInfo.GetExtraInfo("other:isenumeration"), false);
              // Enumeration parameters pass their own type as the enum type argument; for other
              // parameters that argument is empty.
              if (isEnumeration) {
                enumType = memberType;
              }
              string literal = ODataFormatter.FormatLiteralOptions(memberType, member.GetValueExpr().Evaluate().GetValueAsString(null), GetODataVersionNumber(), enumType, false, this.GetDateFormat(), GetDateTimeFormat(), this.GetDateTimeOffsetFormat(), ConvertToTimezone, true);
              url.vQ((!first) ? "," : "").vQ(memberInfo.GetExtraInfo("other:odataparamname")).vQ("=").vQ(literal);
              first = false;
            }
          }
        } else {
          // Other methods send parameters in a body. Its format follows the content type of the
          // first table returned by GetTables: XML when that type contains xml, otherwise JSON.
          CamlStringBuilder body = new CamlStringBuilder();
          EvdeFen.Sql.TableInfo[] tables = null;
          try {
            tables = Connection.GetTables(null, null, null);
          } catch (System.Exception tablesError) {
            throw new CompileException("500", StringHelper.GetMessage(tablesError), tablesError);
          }
          string contentType = GetContentType(tables[0]);
          StringDictionary<string, ColumnMetadata> values = new StringDictionary<string, ColumnMetadata>();
          KeyEnumerator groupKeys = groups.b();
          while (groupKeys.Dn()) {
            string groupName = (string) groupKeys.DS();
            ProcedureParameterGroup group = groups.e(groupName);
            // values is shared across groups, so it is cleared here to keep one group's members
            // out of the next.
            values.Clear();
            ColumnResolver tableColumns = null;
            EvdeFen.Sql.TableInfo tableInfo = null;
            NamedText entity = null;
            // A group with an associated table becomes a nested entity, using the schema namespace
            // and entity name read from that table's first column.
            if (!StringHelper.IsNullOrEmpty(group.AssociatedTable)) {
              entity = new NamedText();
              tableInfo = ColumnProvider.Y(args, group.AssociatedTable, true);
              tableColumns = ColumnProvider.B(args, tableInfo.GetCatalogName(), tableInfo.GetSchemaName(), group.AssociatedTable);
              entity.Label = tableColumns.UC(0, "other:schemanamespace");
              entity.Detail = tableColumns.UC(0, "other:entityname");
            }
            KeyEnumerator members = group.Parameters.b();
            while (members.Dn()) {
              EvdeFen.Sql.SqlColumn member = (EvdeFen.Sql.SqlColumn) members.DS();
              EvdeFen.Sql.SpParameterInfo memberInfo = group.Parameters.e(member);
              string hierarchy = memberInfo.GetExtraInfo("other:heirarchy");
              // A member with a dotted heirarchy maps to a column of the group's table. The name
              // is the part after the first dot, with later dots turned into underscores; for
              // example, Order.Address.City becomes Address_City. That column must exist, and a
              // SQL NULL value leaves the caption null.
              if (tableColumns != null && hierarchy != null && hierarchy.IndexOf('.') > -1) {
                hierarchy = hierarchy.Substring(hierarchy.IndexOf('.') + 1);
                hierarchy = hierarchy.Replace('.', '_');
                if (!tableColumns.e(hierarchy)) {
                    throw new CompileException("500", "Unable to determine how to reference the parameter [" + memberInfo.GetParameterName() + "] against the table [" + group.AssociatedTable + "].");
                }
                ColumnMetadata value = CreateParameter(args, tableColumns.h(hierarchy));
                if (member.GetValueExpr().Evaluate().GetValueType() == EvdeFen.Sql.SqlValueType.NULL) {
                  value.Caption = null;
                } else {
                  value.Caption = member.GetValueExpr().Evaluate().GetValueAsString(null);
                }
                values.O(value.Name.ToLower(), value);
              } else {
                string memberType = memberInfo.GetExtraInfo("other:odataparamtype");
                // Members without a dotted heirarchy, or in a group without a table, must be Edm
                // primitives or collections of them. These are written directly as top-level body
                // values; anything else throws.
                if (!StringHelper.IsNullOrEmpty(memberType) && (memberType.StartsWith("Edm.") || memberType.StartsWith("Collection(Edm.") || memberType.StartsWith("#Collection(Edm."))) {
                  ColumnMetadata value = new ColumnMetadata();
                  value.Name = memberInfo.GetParameterName();
                  value.InternalDataType = memberType;
                  value.InternalColumnName = memberInfo.GetParameterName();
                  value.Caption = member.GetValueExpr().Evaluate().GetValueAsString(null);
                  if (contentType.Contains("xml")) {
                    body.vQ(ODataFormatter.FormatXmlValue(value, "  "));
                  } else {
                    body.vQ((body.X() > 0 ? ",\r\n" : "") + ODataFormatter.FormatJsonValue(value, "  ", GetODataVersionNumber()));
                  }
                }
                else {
                    throw new CompileException("500", "Unable to determine how to handle the parameter [" + memberInfo.GetParameterName() + "].");
                }
              }
            }
            // Only groups tied to a table are emitted as a named nested entry. The XML entry
            // passes no namespace or entity name, while the JSON entry passes both.
            if (tableColumns != null) {
              if (contentType.Contains("xml")) {
                body.vQ("  <" + group.ODataParamName + ">");
                body.vQ(ODataFormatter.BuildEntryXml("", "", "  ", null, null, values, GetODataVersionNumber(), this.GetDateFormat(), GetDateTimeFormat(), this.GetDateTimeOffsetFormat(), ConvertToTimezone, ""));
                body.vQ("  </" + group.ODataParamName + ">");
              }
              else {
                body.vQ(body.X() > 0 ? ",\r\n" : "").vQ("  \"" + group.ODataParamName + "\": ");
                body.vQ(ODataFormatter.BuildJsonEntry("", "", "  ", entity.Label, entity.Detail, values, GetODataVersionNumber(), this.GetDateFormat(), GetDateTimeFormat(), this.GetDateTimeOffsetFormat(), ExcludeType, ConvertToTimezone, "storedprocedure"));
              }
            }
          }
          if (contentType.Contains("xml")) {
            postData = body.ToString();
          }
          else {
            // The JSON members are wrapped in braces to form a single object.
            postData = "{\r\n" + body.ToString() + "\r\n}";
          }
        }
        url.vQ(")");
        int outputCount = 0;
        bool hasPrimitiveCollection = false;
        string resultPath = "";
        // When the procedure returns a named complex type, the result is read as a navigation
        // entity under that name. Otherwise the output parameters with type codes 6 or 2 decide
        // the shape.
        bool returnsComplexType = StringHelper.ToBool(procedure.GetExtraInfo("other:returnscomplextype"), false);
        if (!returnsComplexType || StringHelper.IsNullOrEmpty(procedure.GetExtraInfo("other:returnsname"))) {
          for (int i = 0; i < parameters.e(); i++) {
            if (parameters.GetParamType2(i) == 6 || parameters.GetParamType2(i) == 2) {
              outputCount++;
              EvdeFen.Sql.SpParameterInfo output = parameters.GetParameter(i);
              string outputType = output.GetExtraInfo("other:odataparamtype");
              bool isCollectionResult = StringHelper.ToBool(output.GetExtraInfo("other:iscollection"), false);
              // Outputs flagged iscollection, or collections of non-Edm types, are read as an
              // entity set; anything else is read as a singleton. The loop stops after the second
              // output, and the last output examined sets parenttype.
              if (isCollectionResult || (outputType.StartsWith("Collection(") && !outputType.StartsWith("Collection(Edm."))) {
                RequestData.PutValue("parenttype", "EntitySet");
              } else {
                  RequestData.PutValue("parenttype", "Singleton");
              }
              if (outputType.StartsWith("Collection(Edm.")) {
                hasPrimitiveCollection = true;
                resultPath = output.GetExtraInfo("other:odataparamname");
              }
              if (outputCount > 1) {
                  break;
              }
            }
          }
        }
        else {
          RequestData.PutValue("parenttype", "NavigationEntity");
          RequestData.PutValue("pushonnavigation", procedure.GetExtraInfo("other:returnsname"));
        }
        // Only a single primitive-collection output gets an xpath: its OData name with dots made
        // into slashes, so a.b becomes /a/b.
        if (hasPrimitiveCollection && outputCount == 1) {
          RequestData.PutValue("xpathentityname", "/" + resultPath.Replace(".", "/"));
        }
        // The final URL, the HTTP method from the procedure metadata and the body are handed to
        // UrlOperation.
        RequestData.PutValue("url", url.ToString());
        RequestData.PutValue("httpmethod", httpMethod);
        RequestData.PutValue("postdata", postData);
        args.CallWithInput(new UrlOperation(), RequestData);
      }
    }
  }

  /// <summary>
  /// Builds a ColumnMetadata for a table column used inside a nested parameter value. Navigation
  /// details are filled in when the column is a navigation, or when it has a navproperty and
  /// BindOnNavigations is on; navproperty is kept in Remarks.
  /// </summary>
  protected internal ColumnMetadata CreateParameter(CommandArguments args, EvdeFen.Sql.ColumnInfo column) {
    ColumnMetadata parameter = new ColumnMetadata();
    parameter.Name = column.GetColumnName();
    parameter.InternalColumnName = column.GetExtraInfo("other:internalcolumnname");
    parameter.TableName = column.GetTableName();
    parameter.DataType = column.GetDataType();
    parameter.InternalDataType = column.GetExtraInfo("other:internaldatatype");
    
    parameter.SchemaNamespace = column.GetExtraInfo("other:schemanamespace");
    // IsCollection keeps its default unless iscollection metadata is present.
    if(!StringHelper.IsNullOrEmpty(column.GetExtraInfo("other:iscollection"))) {
      parameter.IsCollection = StringHelper.ToBool(column.GetExtraInfo("other:iscollection"), false);
    }
    
    parameter.IsKey = column.GetIsKey();
    parameter.IsNavigation = StringHelper.ToBool(column.GetExtraInfo("other:isnavigation"), false);
    if(parameter.IsNavigation || (!StringHelper.IsNullOrEmpty(column.GetExtraInfo("other:navproperty")) && BindOnNavigations)) {
      parameter.NavigationEntitySet = column.GetExtraInfo("other:navigationentityset");
      parameter.NavigationIsCollection = column.GetExtraInfo("other:naviscollection");
      parameter.Remarks = column.GetExtraInfo("other:navproperty");
    }

    return parameter;
  }

  public string GetDescription() {
    return "";
  }
}

/// <summary>
/// Holds the EXEC arguments that share one OData parameter name, each mapped to its parameter
/// metadata, plus the table they belong to, if any.
/// </summary>
internal sealed class ProcedureParameterGroup  {
  public string ODataParamName = null;
  public string AssociatedTable = null;
  public StringDictionary<EvdeFen.Sql.SqlColumn, EvdeFen.Sql.SpParameterInfo> Parameters = new StringDictionary<EvdeFen.Sql.SqlColumn, EvdeFen.Sql.SpParameterInfo>();
}
}
