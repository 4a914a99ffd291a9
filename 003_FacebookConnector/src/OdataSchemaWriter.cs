/*
 * Builds a SharePoint Business Data Connectivity model as XML that describes one OData entity and
 * its create, read, list, update and delete methods, then sends it as a .ect file attachment.
 * WriteSchema uses the context's row to write the model head, up to an open Entity element.
 * Process then checks the key and table columns and appends Identifiers and Methods in a fixed
 * order, with WriteDeleteMethod closing every element still open. All steps share the builder,
 * keyColumn and tableName fields, so WriteSchema must run before Process on the same instance.
 * WriteResponse sends the text and resets the builder; failures are sent in its place as error
 * text.
 */
using System;
using System.Linq;

namespace FacebookConnector
{
    internal sealed class OdataSchemaWriter : ResponseWriterBase, IResponseWriter
    {
        /// <summary>
        /// Required by IResponseWriter. Nothing is prepared here, because the builder field already
        /// exists from construction.
        /// </summary>
        public void Begin(ExecutionContext context)
        {
        }
        /// <summary>
        /// Drops whatever XML the builder holds by replacing it, then writes a two-part error line
        /// of the form mirorel:ecode::&lt;code&gt;,mirorel:emessage::&lt;text from k()&gt;. It
        /// sends that line through WriteResponse, so the attachment name still follows the current
        /// tableName. A failure inside WriteResponse surfaces from this call as a new
        /// DateException.
        /// </summary>
        public void WriteError(ExecutionContext context, DateException error)
        {
            this.builder = new StringAppender();
            this.builder.Append("mirorel:ecode::" + error.GetCode()).Append(",");
            this.builder.Append("mirorel:emessage::" + error.k());
            this.WriteResponse(context);
        }
        /// <summary>
        /// Reads the row from context.f(). When the row is null, the app name, service URL and
        /// entity name all stay empty and the XML is still written with blank values. Only the
        /// opening part of the model is appended: Model, LobSystems, LobSystem, Entities and Entity
        /// are left open for Process to fill and close.
        /// </summary>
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
                // The link is used only when StringHelper.Df(link) is false. Otherwise serviceUrl
                // stays empty and the metadata URL below becomes just $metadata.
                skip = StringHelper.Df(row.GetValue("odata:link"));
                if (!skip)
                {
                    serviceUrl = row.GetValue("odata:link");
                    // Cuts the link right after its last "api.rsc/" so anything after it is
                    // dropped; for example, x/api.rsc/posts(1) becomes x/api.rsc/. A link without
                    // that marker is kept whole.
                    index = serviceUrl.LastIndexOf("api.rsc/");
                    skip = index <= -1;
                    if (!skip)
                    {
                        serviceUrl = StringOps.Substring(serviceUrl, 0, index) + "api.rsc/";
                    }
                }
                // The app name and table name are read even when the link was skipped. They feed
                // the model name, the LobSystem and instance names, and the Entity element.
                appName = row.GetValue("odata:appname");
                entityName = row.GetValue("odata:table");
            }
            this.builder.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
            // The model's Name embeds appName, so an empty app name yields a name of just " OData
            // Schema", and the LobSystem Name below is then empty.
            this.builder.Append("<Model xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" Name=\"" + appName + " OData Schema\" xmlns=\"http://schemas.microsoft.com/windows/2007/BusinessDataCatalog\">");
            this.builder.Append("  <LobSystems>");
            this.builder.Append("    <LobSystem Name=\"").Append(appName).Append("\" Type=\"OData\">");
            this.builder.Append("      <Properties>");
            // The metadata URL is the service URL with $metadata appended, so x/api.rsc/ gives
            // x/api.rsc/$metadata. The same serviceUrl becomes the ODataServiceUrl of the instance
            // below.
            this.builder.Append("        <Property Name=\"ODataServiceMetadataUrl\" Type=\"System.String\">").Append(serviceUrl + "$metadata").Append("</Property>");
            this.builder.Append("        <Property Name=\"ODataServiceMetadataAuthenticationMode\" Type=\"System.String\">PassThrough</Property>");
            this.builder.Append("        <Property Name=\"ODataServicesVersion\" Type=\"System.String\">2.0</Property>");
            this.builder.Append("        <Property Name=\"AllowInsecureTokenExchange\" Type=\"System.Boolean\">true</Property>");
            this.builder.Append("      </Properties>");
            this.builder.Append("      <AccessControlList>");
            this.builder.Append("        <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("          <Right BdcRight=\"Edit\" />");
            this.builder.Append("          <Right BdcRight=\"Execute\" />");
            this.builder.Append("          <Right BdcRight=\"SelectableInClients\" />");
            this.builder.Append("          <Right BdcRight=\"SetPermissions\" />");
            this.builder.Append("        </AccessControlEntry>");
            this.builder.Append("      </AccessControlList>");
            this.builder.Append("        <LobSystemInstances>");
            // The single instance is named "<app> account" and its OData format is fixed to
            // application/atom+xml.
            this.builder.Append("          <LobSystemInstance Name=\"" + appName + " account\">\n ");
            this.builder.Append("            <Properties>");
            this.builder.Append("              <Property Name=\"ODataServiceUrl\" Type=\"System.String\">" + serviceUrl + "</Property>");
            this.builder.Append("              <Property Name=\"ODataServiceAuthenticationMode\" Type=\"System.String\">PassThrough</Property>");
            this.builder.Append("              <Property Name=\"ODataFormat\" Type=\"System.String\">application/atom+xml</Property>");
            this.builder.Append("              <Property Name=\"HttpHeaderSetAcceptLanguage\" Type=\"System.Boolean\">true</Property>");
            this.builder.Append("              <Property Name=\"AllowInsecureTokenExchange\" Type=\"System.Boolean\">true</Property>");
            this.builder.Append("            </Properties>");
            this.builder.Append("          </LobSystemInstance>");
            this.builder.Append("        </LobSystemInstances>");
            // Entities and the single Entity element opened here stay open; WriteDeleteMethod
            // appends their closing tags.
            this.builder.Append("        <Entities>");
            // string.Concat joins the seven pieces into one Entity start tag. Both its name and
            // display name are the raw table name from the row, not the lowercased name that
            // Process uses for methods.
            StringAppender entityWriter = this.builder;
            string[] parts = new string[7];
            parts[0] = "          <Entity Name=\"";
            parts[1] = entityName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = entityName;
            parts[4] = "\" Namespace=\"";
            parts[5] = appName;
            parts[6] = " OData Schema\" Version=\"1.0.0.0\" EstimatedInstanceCount=\"2000\">";
            entityWriter.Append(string.Concat(parts));
            this.builder.Append("            <Properties>");
            this.builder.Append("              <Property Name=\"ExcludeFromOfflineClientForList\" Type=\"System.String\">False</Property>");
            this.builder.Append("            </Properties>");
            this.builder.Append("            <AccessControlList>");
            this.builder.Append("              <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("              </AccessControlEntry>");
            this.builder.Append("            </AccessControlList>");
        }
        /// <summary>
        /// Emits the rest of the entity for one row and sends the finished file. The key-column and
        /// table-name checks throw a DateException with code GetSharePointSchema, which the catch
        /// turns into an error response that replaces the partial XML. The five method writers must
        /// run in this order: WriteCreateMethod writes Identifiers and opens Methods, and
        /// WriteDeleteMethod closes every element up through Model.
        /// </summary>
        public void Process(ExecutionContext context, ResultRow row)
        {
            try
            {
                // Both required values are tested with StringHelper.Df before use. When a check
                // throws, tableName keeps whatever value an earlier call left, and that value then
                // names the error attachment.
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
                // The table name is lowercased once here and reused in every method name, URL and
                // descriptor. For example, Posts yields Createposts, /posts and ReadAllposts,
                // while keyColumn keeps its original case.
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
            // The plural is formed by appending s with no other rule, so a table name already
            // ending in s gets a second one.
            string collectionName = this.tableName + "s";
            string limitName = "Limit" + collectionName;
            string entityUrl = this.tableName + "?$top=@Limit" + collectionName;
            this.builder.Append("              <Method Name=\"ReadAll").Append(this.tableName).Append("\"  DefaultDisplayName=\"Read All ").Append(this.tableName).Append("\" IsStatic=\"false\">");
            this.builder.Append("                <Properties>");
            this.builder.Append("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Append(entityUrl).Append("</Property>");
            this.builder.Append("                </Properties>");
            this.builder.Append("                <AccessControlList>");
            this.builder.Append("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                  </AccessControlEntry>");
            this.builder.Append("                </AccessControlList>");
            this.builder.Append("                <FilterDescriptors>");
            // The LimitFilter named here is tied to the limit parameter's descriptor through that
            // descriptor's AssociatedFilter attribute below.
            this.builder.Append("                  <FilterDescriptor Name=\"LimitFilter\" DefaultDisplayName=\"LimitFilter\" Type=\"Limit\"/>");
            this.builder.Append("                </FilterDescriptors>");
            this.builder.Append("                <Parameters>");
            // The parameter name @Limit<plural> must match the placeholder in the entity URL's
            // $top, since both are built from limitName and collectionName.
            this.builder.Append("                  <Parameter Name=\"@" + limitName + "\" Direction=\"In\">");
            StringAppender limitWriter = this.builder;
            string[] parts = new string[5];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = limitName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = limitName;
            parts[4] = "\" TypeName=\"System.Int32\" AssociatedFilter=\"LimitFilter\">";
            limitWriter.Append(string.Concat(parts));
            this.builder.Append("                      <Properties>");
            this.builder.Append("                        <Property Name=\"LogicalOperatorWithPrevious\" Type=\"System.String\">None</Property>>");
            this.builder.Append("                        <Property Name=\"Order\" Type=\"System.String\">0</Property>");
            this.builder.Append("                      </Properties>");
            this.builder.Append("                     <DefaultValues>");
            // The 500-row default is bound to the ReadAll method instance by name, so it must
            // match the MethodInstance Name written further down.
            this.builder.Append("                       <DefaultValue MethodInstanceName=\"ReadAll" + this.tableName + "\" Type=\"System.Int32\">500</DefaultValue>");
            this.builder.Append("                     </DefaultValues>");
            this.builder.Append("                    </TypeDescriptor>");
            this.builder.Append("                  </Parameter>");
            this.builder.Append("                  <Parameter Name=\"@" + collectionName + "\" Direction=\"Return\">");
            StringAppender collectionWriter = this.builder;
            parts = new string[5];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = collectionName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = collectionName;
            parts[4] = "\" TypeName=\"Microsoft.BusinessData.Runtime.IDynamicTypeEnumerator\"  IsCollection=\"true\">";
            collectionWriter.Append(string.Concat(parts));
            this.builder.Append("                      <TypeDescriptors>");
            StringAppender itemWriter = this.builder;
            parts = new string[5];
            parts[0] = "                        <TypeDescriptor Name=\"";
            parts[1] = this.tableName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = this.tableName;
            parts[4] = "\" TypeName=\"Microsoft.BusinessData.Runtime.DynamicType\">";
            itemWriter.Append(string.Concat(parts));
            this.builder.Append("                          <TypeDescriptors>");
            // Column descriptors go inside the item descriptor, which in turn sits inside the
            // collection descriptor; the closing tags below unwind both levels.
            WriteTypeDescriptors(row);
            this.builder.Append("                          </TypeDescriptors>");
            this.builder.Append("                       </TypeDescriptor>");
            this.builder.Append("                          </TypeDescriptors>");
            this.builder.Append("                        </TypeDescriptor>");
            this.builder.Append("                  </Parameter>");
            this.builder.Append("                </Parameters>");
            this.builder.Append("                <MethodInstances>");
            StringAppender instanceWriter = this.builder;
            parts = new string[7];
            parts[0] = "                  <MethodInstance Name=\"ReadAll";
            parts[1] = this.tableName;
            parts[2] = "\" Type=\"Finder\" Default=\"true\" ReturnParameterName=\"@";
            parts[3] = collectionName;
            parts[4] = "\" ReturnTypeDescriptorPath=\"";
            parts[5] = this.tableName;
            parts[6] = "\">";
            // ReturnParameterName points at the @<plural> parameter and ReturnTypeDescriptorPath
            // points at the item descriptor named after the table. Default is set to true for this
            // instance.
            instanceWriter.Append(string.Concat(parts));
            this.builder.Append("                  <AccessControlList>");
            this.builder.Append("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                     </AccessControlEntry>");
            this.builder.Append("                   </AccessControlList>");
            this.builder.Append("                 </MethodInstance>");
            this.builder.Append("                </MethodInstances>");
            this.builder.Append("               </Method>");
        }
        private void WriteDeleteMethod(ResultRow row)
        {
            this.builder.Append("              <Method Name=\"Delete").Append(this.tableName).Append("\"  DefaultDisplayName=\"Delete ").Append(this.tableName).Append("\" IsStatic=\"false\">");
            this.builder.Append("                <Properties>");
            StringAppender urlWriter = this.builder.Append("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Append(this.tableName);
            string[] parts = new string[5];
            parts[0] = "(";
            parts[1] = keyColumn;
            parts[2] = "='@";
            parts[3] = keyColumn;
            parts[4] = "')</Property>";
            urlWriter.Append(string.Concat(parts));
            this.builder.Append("                </Properties>");
            this.builder.Append("                <AccessControlList>");
            this.builder.Append("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                  </AccessControlEntry>");
            this.builder.Append("                </AccessControlList>");
            this.builder.Append("                <Parameters>");
            // The key parameter's descriptor is typed System.String and names itself through
            // IdentifierName. This matches the single Identifier written by WriteCreateMethod.
            this.builder.Append("                  <Parameter Name=\"@" + keyColumn + "\" Direction=\"In\">");
            StringAppender keyWriter = this.builder;
            parts = new string[7];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = keyColumn;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = keyColumn;
            parts[4] = "\" TypeName=\"System.String\" IdentifierName=\"";
            parts[5] = keyColumn;
            parts[6] = "\"/>";
            keyWriter.Append(string.Concat(parts));
            this.builder.Append("                  </Parameter>");
            this.builder.Append("                </Parameters>");
            this.builder.Append("                <MethodInstances>");
            this.builder.Append("                  <MethodInstance Name=\"Delete" + this.tableName + "\" Type=\"Deleter\">");
            this.builder.Append("                  <AccessControlList>");
            this.builder.Append("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                     </AccessControlEntry>");
            this.builder.Append("                   </AccessControlList>");
            this.builder.Append("                 </MethodInstance>");
            this.builder.Append("                </MethodInstances>");
            this.builder.Append("               </Method>");
            // These closing tags pair with the Methods element opened in WriteCreateMethod and
            // with the Entity, Entities, LobSystem, LobSystems and Model elements opened in
            // WriteSchema.
            this.builder.Append("              </Methods>");
            this.builder.Append("             </Entity>");
            this.builder.Append("            </Entities>");
            this.builder.Append("           </LobSystem>");
            this.builder.Append("          </LobSystems>");
            this.builder.Append("        </Model>");
        }
        /// <summary>
        /// Writes the Updater method. It uses the same key-addressed entity URL as Delete and
        /// ReadSpecific, takes one input parameter per column flagged with UpdaterField, and
        /// declares no return parameter.
        /// </summary>
        private void WriteUpdateMethod(ResultRow row)
        {
            string fieldAttribute = "UpdaterField";
            this.builder.Append("              <Method Name=\"Update").Append(this.tableName).Append("\"  DefaultDisplayName=\"Update ").Append(this.tableName).Append("\" IsStatic=\"false\">");
            this.builder.Append("                <Properties>");
            StringAppender urlWriter = this.builder.Append("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Append(this.tableName);
            string[] parts = new string[5];
            parts[0] = "(";
            parts[1] = keyColumn;
            parts[2] = "='@";
            parts[3] = keyColumn;
            parts[4] = "')</Property>";
            urlWriter.Append(string.Concat(parts));
            this.builder.Append("                </Properties>");
            this.builder.Append("                <AccessControlList>");
            this.builder.Append("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                  </AccessControlEntry>");
            this.builder.Append("                </AccessControlList>");
            this.builder.Append("                <Parameters>");
            // Each column listed in the row becomes an input. Unlike Delete and ReadSpecific, no
            // separate key parameter is added here.
            WriteParameters(row, fieldAttribute);
            this.builder.Append("                </Parameters>");
            this.builder.Append("                <MethodInstances>");
            this.builder.Append("                  <MethodInstance Name=\"Update" + this.tableName + "\" Type=\"Updater\">");
            this.builder.Append("                  <AccessControlList>");
            this.builder.Append("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                     </AccessControlEntry>");
            this.builder.Append("                   </AccessControlList>");
            this.builder.Append("                 </MethodInstance>");
            this.builder.Append("                </MethodInstances>");
            this.builder.Append("               </Method>");
        }
        /// <summary>
        /// Writes the SpecificFinder method that fetches one row. The key is the input, and the
        /// return parameter @&lt;table&gt; carries a DynamicType with one descriptor per column.
        /// Its entity URL has the same /&lt;table&gt;(&lt;key&gt;='@&lt;key&gt;') form as Update
        /// and Delete.
        /// </summary>
        private void WriteReadSpecificMethod(ResultRow row)
        {
            this.builder.Append("              <Method Name=\"ReadSpecific").Append(this.tableName).Append("\"  DefaultDisplayName=\"Read Specific ").Append(this.tableName).Append("\" IsStatic=\"false\">");
            this.builder.Append("                <Properties>");
            StringAppender urlWriter = this.builder.Append("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Append(this.tableName);
            string[] parts = new string[5];
            parts[0] = "(";
            parts[1] = keyColumn;
            parts[2] = "='@";
            parts[3] = keyColumn;
            parts[4] = "')</Property>";
            urlWriter.Append(string.Concat(parts));
            this.builder.Append("                </Properties>");
            this.builder.Append("                <AccessControlList>");
            this.builder.Append("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                  </AccessControlEntry>");
            this.builder.Append("                </AccessControlList>");
            this.builder.Append("                <Parameters>");
            this.builder.Append("                  <Parameter Name=\"@" + keyColumn + "\" Direction=\"In\">");
            StringAppender keyWriter = this.builder;
            parts = new string[7];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = keyColumn;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = keyColumn;
            parts[4] = "\" TypeName=\"System.String\" IdentifierName=\"";
            parts[5] = keyColumn;
            parts[6] = "\"/>";
            keyWriter.Append(string.Concat(parts));
            this.builder.Append("                  </Parameter>");
            // The return parameter is named after the table itself, and the MethodInstance below
            // refers to it by that name through ReturnParameterName and ReturnTypeDescriptorPath.
            this.builder.Append("                  <Parameter Name=\"@" + this.tableName + "\" Direction=\"Return\">");
            StringAppender returnWriter = this.builder;
            parts = new string[5];
            parts[0] = "                    <TypeDescriptor Name=\"";
            parts[1] = this.tableName;
            parts[2] = "\" DefaultDisplayName=\"";
            parts[3] = this.tableName;
            parts[4] = "\" TypeName=\"Microsoft.BusinessData.Runtime.DynamicType\">";
            returnWriter.Append(string.Concat(parts));
            this.builder.Append("                      <TypeDescriptors>");
            WriteTypeDescriptors(row);
            this.builder.Append("                      </TypeDescriptors>");
            this.builder.Append("                    </TypeDescriptor>");
            this.builder.Append("                  </Parameter>");
            this.builder.Append("                </Parameters>");
            this.builder.Append("                <MethodInstances>");
            StringAppender instanceWriter = this.builder;
            parts = new string[7];
            parts[0] = "                  <MethodInstance Name=\"ReadSpecific";
            parts[1] = this.tableName;
            parts[2] = "\" Type=\"SpecificFinder\" Default=\"true\" ReturnParameterName=\"@";
            parts[3] = this.tableName;
            parts[4] = "\" ReturnTypeDescriptorPath=\"";
            parts[5] = this.tableName;
            parts[6] = "\">";
            instanceWriter.Append(string.Concat(parts));
            this.builder.Append("                  <AccessControlList>");
            this.builder.Append("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                     </AccessControlEntry>");
            this.builder.Append("                   </AccessControlList>");
            this.builder.Append("                 </MethodInstance>");
            this.builder.Append("                </MethodInstances>");
            this.builder.Append("               </Method>");
        }
        /// <summary>
        /// Writes the Identifiers block, with the key column as its only System.String identifier,
        /// then opens the Methods element that WriteDeleteMethod closes, so this must run first
        /// among the method writers. The Creator method's inputs are all columns, flagged
        /// CreatorField. Its return parameter and descriptor are both named Create&lt;table&gt;,
        /// e.g. Createpost, and hold the column descriptors.
        /// </summary>
        private void WriteCreateMethod(ResultRow row)
        {
            string methodName = "Create" + this.tableName;
            string fieldAttribute = "CreatorField";
            this.builder.Append("            <Identifiers>");
            this.builder.Append("              <Identifier Name=\"" + keyColumn + "\" TypeName=\"System.String\"/>");
            this.builder.Append("            </Identifiers>");
            this.builder.Append("            <Methods>");
            this.builder.Append("              <Method Name=\"Create").Append(this.tableName).Append("\"  DefaultDisplayName=\"Create ").Append(this.tableName).Append("\" IsStatic=\"false\">");
            this.builder.Append("                <Properties>");
            // Create targets the bare collection URL with no key, e.g. /post, unlike the
            // key-addressed URLs of the other single-row methods.
            this.builder.Append("                  <Property Name=\"ODataEntityUrl\" Type=\"System.String\">/").Append(this.tableName).Append("</Property>");
            this.builder.Append("                </Properties>");
            this.builder.Append("                <AccessControlList>");
            this.builder.Append("                  <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                    <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                    <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                    <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                    <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                  </AccessControlEntry>");
            this.builder.Append("                </AccessControlList>");
            this.builder.Append("                <Parameters>");
            WriteParameters(row, fieldAttribute);
            // The return parameter is declared after all the input parameters, inside the same
            // Parameters block.
            this.builder.Append("                  <Parameter Name=\"@").Append(methodName).Append("\" Direction=\"Return\">");
            this.builder.Append("                    <TypeDescriptor Name=\"").Append(methodName).Append("\" DefaultDisplayName=\"").Append(methodName).Append("\" TypeName=\"Microsoft.BusinessData.Runtime.DynamicType\">");
            this.builder.Append("                      <TypeDescriptors>");
            WriteTypeDescriptors(row);
            this.builder.Append("                      </TypeDescriptors>");
            this.builder.Append("                    </TypeDescriptor>");
            this.builder.Append("                  </Parameter>");
            this.builder.Append("                </Parameters>");
            this.builder.Append("                <MethodInstances>");
            this.builder.Append("                  <MethodInstance Name=\"").Append(methodName).Append("\"  Type=\"Creator\" ReturnParameterName=\"@").Append(methodName).Append("\" ReturnTypeDescriptorPath=\"").Append(methodName).Append("\">");
            this.builder.Append("                  <AccessControlList>");
            this.builder.Append("                    <AccessControlEntry Principal=\"STS|SecurityTokenService|http://sharepoint.microsoft.com/claims/2009/08/isauthenticated|true|http://www.w3.org/2001/XMLSchema#string\">");
            this.builder.Append("                      <Right BdcRight=\"Edit\"/>");
            this.builder.Append("                      <Right BdcRight=\"Execute\"/>");
            this.builder.Append("                      <Right BdcRight=\"SelectableInClients\"/>");
            this.builder.Append("                      <Right BdcRight=\"SetPermissions\"/>");
            this.builder.Append("                     </AccessControlEntry>");
            this.builder.Append("                   </AccessControlList>");
            this.builder.Append("                 </MethodInstance>");
            this.builder.Append("                </MethodInstances>");
            this.builder.Append("               </Method>");
        }
        /// <summary>
        /// Emits one input Parameter per column, and each descriptor carries the given attribute
        /// name set to true (CreatorField or UpdaterField). Column names and types come from the
        /// two lists row.Br returns for odata:cname and odata:cdatatype. Entries at the same index
        /// are paired, so the lists must line up; the loop bound comes from the names list only.
        /// </summary>
        private void WriteParameters(ResultRow row, string fieldAttribute)
        {
            ElementList names = row.Br("odata:cname", false);
            ElementList dataTypes = row.Br("odata:cdatatype", false);
            for (int i = 0; i < names.y(); i++)
            {
                // The casts to string throw InvalidCastException if an entry holds some other
                // type.
                string name = (string)names.X(i);
                string dataType = (string)dataTypes.X(i);
                string typeName = MapTypeName(dataType);
                this.builder.Append("<Parameter Name=\"@").Append(name).Append("\" Direction=\"In\">");
                // Only types spelled exactly datetime or data, in lowercase, get the
                // NormalizeDateTime block with UTC mode. MapTypeName lowercases before matching,
                // so its choice of type name does not depend on case.
                bool notDate = !dataType.Equals("datetime") && !dataType.Equals("data");
                if (!notDate)
                {
                    this.builder.Append("<TypeDescriptor Name=\"").Append(name).Append("\" DefaultDisplayName=\"").Append(name).Append("\" TypeName=\"").Append(typeName).Append("\" ").Append(fieldAttribute).Append("=\"true\">");
                    this.builder.Append("  <Interpretation>");
                    this.builder.Append("    <NormalizeDateTime LobDateTimeMode=\"UTC\"/>");
                    this.builder.Append("  </Interpretation>");
                    this.builder.Append("</TypeDescriptor>");
                }
                else
                {
                    this.builder.Append("<TypeDescriptor Name=\"").Append(name).Append("\" DefaultDisplayName=\"").Append(name).Append("\" TypeName=\"").Append(typeName).Append("\" ").Append(fieldAttribute).Append("=\"true\">");
                    this.builder.Append("</TypeDescriptor>");
                }
                this.builder.Append("</Parameter>");
            }
        }
        /// <summary>
        /// Writes the column descriptors without a field attribute, for return shapes.
        /// ReadSpecific, ReadAll's item and Create's return all call it, so a change here alters
        /// all three. Date handling and type mapping are the same as in WriteParameters.
        /// </summary>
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
                    this.builder.Append("<TypeDescriptor Name=\"").Append(name).Append("\" DefaultDisplayName=\"").Append(name).Append("\" TypeName=\"").Append(typeName).Append("\">");
                    this.builder.Append("  <Interpretation>");
                    this.builder.Append("    <NormalizeDateTime LobDateTimeMode=\"UTC\"/>");
                    this.builder.Append("  </Interpretation>");
                    this.builder.Append("</TypeDescriptor>");
                }
                else
                {
                    this.builder.Append("<TypeDescriptor Name=\"").Append(name).Append("\" DefaultDisplayName=\"").Append(name).Append("\" TypeName=\"").Append(typeName).Append("\"></TypeDescriptor>");
                }
            }
        }
        /// <summary>
        /// Sends the builder's text as bytes, then replaces the builder with an empty one so the
        /// next response starts clean. The attachment is named &lt;table&gt;.ect, falling back to
        /// EvdeFen.ect when StringHelper.Df(tableName) is true. The header step runs only when
        /// context.p("") is not null, and the body step only when context.aqn is not null. The
        /// content is passed to Bv before FY is called.
        /// </summary>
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
                // context.p("") is called twice, once for the null test and once to set the
                // header.
                skip = context.p("") == null;
                if (!skip)
                {
                    context.p("").Set("Content-Disposition", "attachment; filename=" + fileName);
                }
                // The whole accumulated text is converted at once by BytesUtil.Utf8Bytes.
                content = BytesUtil.Utf8Bytes(this.builder.ToString());
                skip = context.aqn == null;
                if (!skip)
                {
                    context.aqn.Bv(content);
                    context.aqn.FY();
                }
                // Reached only if no step above threw. On failure the old builder is left in place
                // while the exception is wrapped below.
                this.builder = new StringAppender();
            }
            catch (System.Exception ex)
            {
                // Any failure, including one from the header or body calls, is rethrown as a
                // DateException with code mirorel:console_repsonse, with ErrorUtil.MessageOf's
                // text appended to a fixed message.
                throw new DateException("mirorel:console_repsonse", "Unable to write ect to the response.The write failed because of the following error." + ErrorUtil.MessageOf(ex));
            }
        }
        /// <summary>
        /// Maps a column's data type, after lowercasing, to the .NET type name used in descriptors.
        /// int or integer, boolean, double, and datetime or data become System.Nullable`1[...] of
        /// Int32, Boolean, Double and DateTime, in the runtime's generic type notation; anything
        /// else becomes System.String. Example: Integer gives System.Nullable`1[System.Int32] and
        /// varchar gives System.String. When StringHelper.Df(dataType) is true, the input is
        /// returned unchanged.
        /// </summary>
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
                    dataType = "System.Nullable`1[System.Int32]";
                }
                else
                {
                    skip = !dataType.Equals("boolean");
                    if (!skip)
                    {
                        dataType = "System.Nullable`1[System.Boolean]";
                    }
                    else
                    {
                        skip = !dataType.Equals("double");
                        if (!skip)
                        {
                            dataType = "System.Nullable`1[System.Double]";
                        }
                        else
                        {
                            skip = !dataType.Equals("datetime") && !dataType.Equals("data");
                            if (!skip)
                            {
                                dataType = "System.Nullable`1[System.DateTime]";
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
        /// <summary>
        /// Shared output buffer. WriteSchema and the method writers append to it, WriteError
        /// replaces it, and WriteResponse sends it and then resets it.
        /// </summary>
        private StringAppender builder = new StringAppender();
        /// <summary>
        /// Key column name stored by Process. It is used in the identifier, the key parameters and
        /// the key-addressed URLs, and it is not lowercased.
        /// </summary>
        private string keyColumn = "";
        /// <summary>
        /// Lowercased table name set by Process. It names the methods, URLs and the attachment, and
        /// it keeps its value across calls until Process sets it again.
        /// </summary>
        private string tableName = "";
    }
}
