using System;
using System.Linq;

namespace FacebookConnector
{
    internal sealed class OdataSchemaWriter : ResponseWriterBase, IResponseWriter
    {
        public void Begin(ExecutionContext context)
        {
        }
        public void WriteError(ExecutionContext context, DateException error)
        {
            this.builder = new StringAppender();
            this.builder.Fg("mirorel:ecode::" + error.GetCode()).Fg(",");
            this.builder.Fg("mirorel:emessage::" + error.k());
            this.WriteResponse(context);
        }
        public void WriteSchema(ExecutionContext context)
        {
            ResultRow row = context.f();
            string entityName = "";
            string serviceUrl = "";
            string appName = "";
            int index;
            bool skip = row == null;
            if (!skip)
            {
                skip = StringHelper.Df(row.GetValue("odata:link"));
                if (!skip)
                {
                    serviceUrl = row.GetValue("odata:link");
                    index = serviceUrl.LastIndexOf("api.rsc/");
                    skip = index <= -1;
                    if (!skip)
                    {
                        serviceUrl = StringOps.Substring(serviceUrl, 0, index) + "api.rsc/";
                    }
                }
                appName = row.GetValue("odata:appname");
            }
            this.builder.Fg("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
            this.builder.Fg("<Model xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" Name=\"" + appName + " OData Schema\" xmlns=\"http://schemas.microsoft.com/windows/2007/BusinessDataCatalog\">");
            this.builder.Fg("  <LobSystems>");
            this.builder.Fg("    <LobSystem Name=\"").Fg(appName).Fg("\" Type=\"OData\">");
            this.builder.Fg("      <Properties>");
            this.builder.Fg("        <Property Name=\"ODataServiceMetadataUrl\" Type=\"System.String\">").Fg(serviceUrl + "$metadata").Fg("</Property>");
            this.builder.Fg("        <Property Name=\"ODataServiceMetadataAuthenticationMode\" Type=\"System.String\">PassThrough</Property>");
            this.builder.Fg("        <Property Name=\"ODataServicesVersion\" Type=\"System.String\">2.0</Property>");
            this.builder.Fg("        <Property Name=\"AllowInsecureTokenExchange\" Type=\"System.Boolean\">true</Property>");
            this.builder.Fg("      </Properties>");
            this.builder.Fg("      <AccessControlList>");
            this.builder.Fg("        <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("          <Right BdcRight=\"Edit\" />");
            this.builder.Fg("          <Right BdcRight=\"Execute\" />");
            this.builder.Fg("          <Right BdcRight=\"SelectableInClients\" />");
            this.builder.Fg("          <Right BdcRight=\"SetPermissions\" />");
            this.builder.Fg("        </AccessControlEntry>");
            this.builder.Fg("      </AccessControlList>");
            this.builder.Fg("        <LobSystemInstances>");
            this.builder.Fg("          <LobSystemInstance Name=\"" + appName + " account\">\n ");
            this.builder.Fg("            <Properties>");
            this.builder.Fg("              <Property Name=\"ODataServiceUrl\" Type=\"System.String\">" + serviceUrl + "</Property>");
            this.builder.Fg("              <Property Name=\"ODataServiceAuthenticationMode\" Type=\"System.String\">PassThrough</Property>");
            this.builder.Fg("              <Property Name=\"ODataFormat\" Type=\"System.String\">application/atom+xml</Property>");
            this.builder.Fg("              <Property Name=\"HttpHeaderSetAcceptLanguage\" Type=\"System.Boolean\">true</Property>");
            this.builder.Fg("              <Property Name=\"AllowInsecureTokenExchange\" Type=\"System.Boolean\">true</Property>");
            this.builder.Fg("            </Properties>");
            this.builder.Fg("          </LobSystemInstance>");
            this.builder.Fg("        </LobSystemInstances>");
            this.builder.Fg("        <Entities>");
            StringAppender entityWriter = this.builder;
            string[] parts = new string[7];
            parts[0] = "          <Entity Name=\"";
            parts[1] = entityName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = entityName;
            parts[4] = "\" Namespace=\"";
            parts[5] = appName;
            parts[6] = " OData Schema\" Version=\"1.0.0.0\" EstimatedInstanceCount=\"2000\">";
            entityWriter.Fg(string.Concat(parts));
            this.builder.Fg("            <Properties>");
            this.builder.Fg("              <Property Name=\"ExcludeFromOfflineClientForList\" Type=\"System.String\">False</Property>");
            this.builder.Fg("            </Properties>");
            this.builder.Fg("            <AccessControlList>");
            this.builder.Fg("              <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("              </AccessControlEntry>");
            this.builder.Fg("            </AccessControlList>");
        }
        public void Process(ExecutionContext context, ResultRow row)
        {
            try
            {
                bool present = !StringHelper.Df(row.GetValue("odata:cprimaryKey"));
                if (!present)
                {
                    throw new DateException("GetSharePointSchema", "The table must have a key column.");
                }
                keyColumn = row.GetValue("odata:cprimaryKey");
                present = !StringHelper.Df(row.GetValue("odata:table"));
                if (!present)
                {
                    throw new DateException("GetSharePointSchema", "The table must have a table name.");
                }
                this.tableName = row.GetValue("odata:table").ToLower();
                WriteCreateMethod(row);
                WriteReadSpecificMethod(row);
                this.WriteReadAllMethod(row);
                WriteUpdateMethod(row);
                this.WriteDeleteMethod(row);
                this.WriteResponse(context);
            }
            catch (DateException error)
            {
                WriteError(context, error);
            }
        }
        private void WriteReadAllMethod(ResultRow row)
        {
            string collectionName = this.tableName + "s";
            string limitName = "Limit" + collectionName;
            string entityUrl = this.tableName + "?$top=@Limit" + collectionName;
            this.builder.Fg("              <Method Name=\"ReadAll").Fg(this.tableName).Fg("\"  DefaultDisplayName=\"Read All ").Fg(this.tableName).Fg("\" IsStatic=\"false\">");
            this.builder.Fg("                <Properties>");
            this.builder.Fg("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Fg(entityUrl).Fg("</Property>");
            this.builder.Fg("                </Properties>");
            this.builder.Fg("                <AccessControlList>");
            this.builder.Fg("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                  </AccessControlEntry>");
            this.builder.Fg("                </AccessControlList>");
            this.builder.Fg("                <FilterDescriptors>");
            this.builder.Fg("                  <FilterDescriptor Name=\"LimitFilter\" DefaultDisplayName=\"LimitFilter\" Type=\"Limit\"/>");
            this.builder.Fg("                </FilterDescriptors>");
            this.builder.Fg("                <Parameters>");
            this.builder.Fg("                  <Parameter Name=\"@" + limitName + "\" Direction=\"In\">");
            StringAppender limitWriter = this.builder;
            string[] parts = new string[5];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = limitName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = limitName;
            parts[4] = "\" TypeName=\"System.Int32\" AssociatedFilter=\"LimitFilter\">";
            limitWriter.Fg(string.Concat(parts));
            this.builder.Fg("                      <Properties>");
            this.builder.Fg("                        <Property Name=\"LogicalOperatorWithPrevious\" Type=\"System.String\">None</Property>>");
            this.builder.Fg("                        <Property Name=\"Order\" Type=\"System.String\">0</Property>");
            this.builder.Fg("                      </Properties>");
            this.builder.Fg("                     <DefaultValues>");
            this.builder.Fg("                       <DefaultValue MethodInstanceName=\"ReadAll" + this.tableName + "\" Type=\"System.Int32\">500</DefaultValue>");
            this.builder.Fg("                     </DefaultValues>");
            this.builder.Fg("                    </TypeDescriptor>");
            this.builder.Fg("                  </Parameter>");
            this.builder.Fg("                  <Parameter Name=\"@" + collectionName + "\" Direction=\"Return\">");
            StringAppender collectionWriter = this.builder;
            parts = new string[5];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = collectionName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = collectionName;
            parts[4] = "\" TypeName=\"Microsoft.BusinessData.Runtime.IDynamicTypeEnumerator\"  IsCollection=\"true\">";
            collectionWriter.Fg(string.Concat(parts));
            this.builder.Fg("                      <TypeDescriptors>");
            StringAppender itemWriter = this.builder;
            parts = new string[5];
            parts[0] = "                        <TypeDescriptor Name=\"";
            parts[1] = this.tableName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = this.tableName;
            parts[4] = "\" TypeName=\"Microsoft.BusinessData.Runtime.DynamicType\">";
            itemWriter.Fg(string.Concat(parts));
            this.builder.Fg("                          <TypeDescriptors>");
            WriteTypeDescriptors(row);
            this.builder.Fg("                          </TypeDescriptors>");
            this.builder.Fg("                       </TypeDescriptor>");
            this.builder.Fg("                          </TypeDescriptors>");
            this.builder.Fg("                        </TypeDescriptor>");
            this.builder.Fg("                  </Parameter>");
            this.builder.Fg("                </Parameters>");
            this.builder.Fg("                <MethodInstances>");
            StringAppender instanceWriter = this.builder;
            parts = new string[7];
            parts[0] = "                  <MethodInstance Name=\"ReadAll";
            parts[1] = this.tableName;
            parts[2] = "\" Type=\"Finder\" Default=\"true\" ReturnParameterName=\"@";
            parts[3] = collectionName;
            parts[4] = "\" ReturnTypeDescriptorPath=\"";
            parts[5] = this.tableName;
            parts[6] = "\">";
            instanceWriter.Fg(string.Concat(parts));
            this.builder.Fg("                  <AccessControlList>");
            this.builder.Fg("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                     </AccessControlEntry>");
            this.builder.Fg("                   </AccessControlList>");
            this.builder.Fg("                 </MethodInstance>");
            this.builder.Fg("                </MethodInstances>");
            this.builder.Fg("               </Method>");
        }
        private void WriteDeleteMethod(ResultRow row)
        {
            this.builder.Fg("              <Method Name=\"Delete").Fg(this.tableName).Fg("\"  DefaultDisplayName=\"Delete ").Fg(this.tableName).Fg("\" IsStatic=\"false\">");
            this.builder.Fg("                <Properties>");
            StringAppender urlWriter = this.builder.Fg("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Fg(this.tableName);
            string[] parts = new string[5];
            parts[0] = "(";
            parts[1] = keyColumn;
            parts[2] = "='@";
            parts[3] = keyColumn;
            parts[4] = "')</Property>";
            urlWriter.Fg(string.Concat(parts));
            this.builder.Fg("                </Properties>");
            this.builder.Fg("                <AccessControlList>");
            this.builder.Fg("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                  </AccessControlEntry>");
            this.builder.Fg("                </AccessControlList>");
            this.builder.Fg("                <Parameters>");
            this.builder.Fg("                  <Parameter Name=\"@" + keyColumn + "\" Direction=\"In\">");
            StringAppender keyWriter = this.builder;
            parts = new string[7];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = keyColumn;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = keyColumn;
            parts[4] = "\" TypeName=\"System.String\" IdentifierName=\"";
            parts[5] = keyColumn;
            parts[6] = "\"/>";
            keyWriter.Fg(string.Concat(parts));
            this.builder.Fg("                  </Parameter>");
            this.builder.Fg("                </Parameters>");
            this.builder.Fg("                <MethodInstances>");
            this.builder.Fg("                  <MethodInstance Name=\"Delete" + this.tableName + "\" Type=\"Deleter\">");
            this.builder.Fg("                  <AccessControlList>");
            this.builder.Fg("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                     </AccessControlEntry>");
            this.builder.Fg("                   </AccessControlList>");
            this.builder.Fg("                 </MethodInstance>");
            this.builder.Fg("                </MethodInstances>");
            this.builder.Fg("               </Method>");
            this.builder.Fg("              </Methods>");
            this.builder.Fg("             </Entity>");
            this.builder.Fg("            </Entities>");
            this.builder.Fg("           </LobSystem>");
            this.builder.Fg("          </LobSystems>");
            this.builder.Fg("        </Model>");
        }
        private void WriteUpdateMethod(ResultRow row)
        {
            string fieldAttribute = "UpdaterField";
            this.builder.Fg("              <Method Name=\"Update").Fg(this.tableName).Fg("\"  DefaultDisplayName=\"Update ").Fg(this.tableName).Fg("\" IsStatic=\"false\">");
            this.builder.Fg("                <Properties>");
            StringAppender urlWriter = this.builder.Fg("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Fg(this.tableName);
            string[] parts = new string[5];
            parts[0] = "(";
            parts[1] = keyColumn;
            parts[2] = "='@";
            parts[3] = keyColumn;
            parts[4] = "')</Property>";
            urlWriter.Fg(string.Concat(parts));
            this.builder.Fg("                </Properties>");
            this.builder.Fg("                <AccessControlList>");
            this.builder.Fg("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                  </AccessControlEntry>");
            this.builder.Fg("                </AccessControlList>");
            this.builder.Fg("                <Parameters>");
            WriteParameters(row, fieldAttribute);
            this.builder.Fg("                </Parameters>");
            this.builder.Fg("                <MethodInstances>");
            this.builder.Fg("                  <MethodInstance Name=\"Update" + this.tableName + "\" Type=\"Updater\">");
            this.builder.Fg("                  <AccessControlList>");
            this.builder.Fg("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                     </AccessControlEntry>");
            this.builder.Fg("                   </AccessControlList>");
            this.builder.Fg("                 </MethodInstance>");
            this.builder.Fg("                </MethodInstances>");
            this.builder.Fg("               </Method>");
        }
        private void WriteReadSpecificMethod(ResultRow row)
        {
            this.builder.Fg("              <Method Name=\"ReadSpecific").Fg(this.tableName).Fg("\"  DefaultDisplayName=\"Read Specific ").Fg(this.tableName).Fg("\" IsStatic=\"false\">");
            this.builder.Fg("                <Properties>");
            StringAppender urlWriter = this.builder.Fg("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Fg(this.tableName);
            string[] parts = new string[5];
            parts[0] = "(";
            parts[1] = keyColumn;
            parts[2] = "='@";
            parts[3] = keyColumn;
            parts[4] = "')</Property>";
            urlWriter.Fg(string.Concat(parts));
            this.builder.Fg("                </Properties>");
            this.builder.Fg("                <AccessControlList>");
            this.builder.Fg("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                  </AccessControlEntry>");
            this.builder.Fg("                </AccessControlList>");
            this.builder.Fg("                <Parameters>");
            this.builder.Fg("                  <Parameter Name=\"@" + keyColumn + "\" Direction=\"In\">");
            StringAppender keyWriter = this.builder;
            parts = new string[7];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = keyColumn;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = keyColumn;
            parts[4] = "\" TypeName=\"System.String\" IdentifierName=\"";
            parts[5] = keyColumn;
            parts[6] = "\"/>";
            keyWriter.Fg(string.Concat(parts));
            this.builder.Fg("                  </Parameter>");
            this.builder.Fg("                  <Parameter Name=\"@" + this.tableName + "\" Direction=\"Return\">");
            StringAppender returnWriter = this.builder;
            parts = new string[5];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = this.tableName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = this.tableName;
            parts[4] = "\" TypeName=\"Microsoft.BusinessData.Runtime.DynamicType\">";
            returnWriter.Fg(string.Concat(parts));
            this.builder.Fg("                      <TypeDescriptors>");
            WriteTypeDescriptors(row);
            this.builder.Fg("                      </TypeDescriptors>");
            this.builder.Fg("                    </TypeDescriptor>");
            this.builder.Fg("                  </Parameter>");
            this.builder.Fg("                </Parameters>");
            this.builder.Fg("                <MethodInstances>");
            StringAppender instanceWriter = this.builder;
            parts = new string[7];
            parts[0] = "                  <MethodInstance Name=\"ReadSpecific";
            parts[1] = this.tableName;
            parts[2] = "\" Type=\"SpecificFinder\" Default=\"true\" ReturnParameterName=\"@";
            parts[3] = this.tableName;
            parts[4] = "\" ReturnTypeDescriptorPath=\"";
            parts[5] = this.tableName;
            parts[6] = "\">";
            instanceWriter.Fg(string.Concat(parts));
            this.builder.Fg("                  <AccessControlList>");
            this.builder.Fg("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                     </AccessControlEntry>");
            this.builder.Fg("                   </AccessControlList>");
            this.builder.Fg("                 </MethodInstance>");
            this.builder.Fg("                </MethodInstances>");
            this.builder.Fg("               </Method>");
        }
        private void WriteCreateMethod(ResultRow row)
        {
            string methodName = "Create" + this.tableName;
            string fieldAttribute = "CreatorField";
            this.builder.Fg("            <Identifiers>");
            this.builder.Fg("              <Identifier Name=\"" + keyColumn + "\" TypeName=\"System.String\"/>");
            this.builder.Fg("            </Identifiers>");
            this.builder.Fg("            <Methods>");
            this.builder.Fg("              <Method Name=\"Create").Fg(this.tableName).Fg("\"  DefaultDisplayName=\"Create ").Fg(this.tableName).Fg("\" IsStatic=\"false\">");
            this.builder.Fg("                <Properties>");
            this.builder.Fg("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Fg(this.tableName).Fg("</Property>");
            this.builder.Fg("                </Properties>");
            this.builder.Fg("                <AccessControlList>");
            this.builder.Fg("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                  </AccessControlEntry>");
            this.builder.Fg("                </AccessControlList>");
            this.builder.Fg("                <Parameters>");
            WriteParameters(row, fieldAttribute);
            this.builder.Fg("                  <Parameter Name=\"@").Fg(methodName).Fg("\" Direction=\"Return\">");
            this.builder.Fg("                    <TypeDescriptor Name=\"").Fg(methodName).Fg("\" DefaultDisplayName=\"").Fg(methodName).Fg("\" TypeName=\"Microsoft.BusinessData.Runtime.DynamicType\">");
            this.builder.Fg("                      <TypeDescriptors>");
            WriteTypeDescriptors(row);
            this.builder.Fg("                      </TypeDescriptors>");
            this.builder.Fg("                    </TypeDescriptor>");
            this.builder.Fg("                  </Parameter>");
            this.builder.Fg("                </Parameters>");
            this.builder.Fg("                <MethodInstances>");
            this.builder.Fg("                  <MethodInstance Name=\"").Fg(methodName).Fg("\"  Type=\"Creator\" ReturnParameterName=\"@").Fg(methodName).Fg("\" ReturnTypeDescriptorPath=\"").Fg(methodName).Fg("\">");
            this.builder.Fg("                  <AccessControlList>");
            this.builder.Fg("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Fg("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Fg("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Fg("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Fg("                     </AccessControlEntry>");
            this.builder.Fg("                   </AccessControlList>");
            this.builder.Fg("                 </MethodInstance>");
            this.builder.Fg("                </MethodInstances>");
            this.builder.Fg("               </Method>");
        }
        private void WriteParameters(ResultRow row, string fieldAttribute)
        {
            ElementList names = row.Br("odata:cname", false);
            ElementList dataTypes = row.Br("odata:cdatatype", false);
            for (int i = 0; i < names.y(); i++)
            {
                string name = (string)names.X(i);
                string dataType = (string)dataTypes.X(i);
                string typeName = MapTypeName(dataType);
                this.builder.Fg("<Parameter Name=\"@").Fg(name).Fg("\" Direction=\"In\">");
                bool notDate = !dataType.Equals("datetime") && !dataType.Equals("data");
                if (!notDate)
                {
                    this.builder.Fg("<TypeDescriptor Name=\"").Fg(name).Fg("\" DefaultDisplayName=\"").Fg(name).Fg("\" TypeName=\"").Fg(typeName).Fg("\" ").Fg(fieldAttribute).Fg("=\"true\">");
                    this.builder.Fg("  <Interpretation>");
                    this.builder.Fg("    <NormalizeDateTime LobDateTimeMode=\"UTC\"/>");
                    this.builder.Fg("  </Interpretation>");
                    this.builder.Fg("</TypeDescriptor>");
                }
                else
                {
                    this.builder.Fg("<TypeDescriptor Name=\"").Fg(name).Fg("\" DefaultDisplayName=\"").Fg(name).Fg("\" TypeName=\"").Fg(typeName).Fg("\" ").Fg(fieldAttribute).Fg("=\"true\">");
                    this.builder.Fg("</TypeDescriptor>");
                }
                this.builder.Fg("</Parameter>");
            }
        }
        private void WriteTypeDescriptors(ResultRow row)
        {
            ElementList names = row.Br("odata:cname", false);
            ElementList dataTypes = row.Br("odata:cdatatype", false);
            for (int i = 0; i < names.y(); i++)
            {
                string name = (string)names.X(i);
                string dataType = (string)dataTypes.X(i);
                string typeName = MapTypeName(dataType);
                bool notDate = !dataType.Equals("datetime") && !dataType.Equals("data");
                if (!notDate)
                {
                    this.builder.Fg("<TypeDescriptor Name=\"").Fg(name).Fg("\" DefaultDisplayName=\"").Fg(name).Fg("\" TypeName=\"").Fg(typeName).Fg("\">");
                    this.builder.Fg("  <Interpretation>");
                    this.builder.Fg("    <NormalizeDateTime LobDateTimeMode=\"UTC\"/>");
                    this.builder.Fg("  </Interpretation>");
                    this.builder.Fg("</TypeDescriptor>");
                }
                else
                {
                    this.builder.Fg("<TypeDescriptor Name=\"").Fg(name).Fg("\" DefaultDisplayName=\"").Fg(name).Fg("\" TypeName=\"").Fg(typeName).Fg("\"></TypeDescriptor>");
                }
            }
        }
        private void WriteResponse(ExecutionContext context)
        {
            try
            {
                string fileName = "EvdeFen.ect";
                byte[] content;
                bool skip = StringHelper.Df(this.tableName);
                if (!skip)
                {
                    fileName = this.tableName + ".ect";
                }
                skip = context.p("") == null;
                if (!skip)
                {
                    context.p("").Set("Content-Disposition", "attachment; filename=" + fileName);
                }
                content = BytesUtil.Utf8Bytes(this.builder.ToString());
                skip = context.aqn == null;
                if (!skip)
                {
                    context.aqn.Bv(content);
                    context.aqn.FY();
                }
                this.builder = new StringAppender();
            }
            catch (System.Exception ex)
            {
                throw new DateException("mirorel:console_repsonse", "Unable to write ect to the response.The write failed because of the following error." + ErrorUtil.MessageOf(ex));
            }
        }
        private string MapTypeName(string dataType)
        {
            string result;
            bool skip = StringHelper.Df(dataType);
            if (!skip)
            {
                dataType = dataType.ToLower();
                skip = !dataType.Equals("int") && !dataType.Equals("integer");
                if (!skip)
                {
                    dataType = "System.Nullable'1[System.Int32]";
                }
                else
                {
                    skip = !dataType.Equals("boolean");
                    if (!skip)
                    {
                        dataType = "System.Nullable'1[System.Boolean]";
                    }
                    else
                    {
                        skip = !dataType.Equals("double");
                        if (!skip)
                        {
                            dataType = "System.Nullable'1[System.Double]";
                        }
                        else
                        {
                            skip = !dataType.Equals("datetime") && !dataType.Equals("data");
                            if (!skip)
                            {
                                dataType = "System.Nullable'1[System.DateTime]";
                            }
                            else
                            {
                                dataType = "System.String";
                            }
                        }
                    }
                }
            }
            result = dataType;
            return result;
        }
        private StringAppender builder = new StringAppender();
        private string keyColumn = "";
        private string tableName = "";
    }
}
