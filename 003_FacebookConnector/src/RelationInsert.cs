/*
 * Creates an object on a Facebook Graph edge by posting form data built from parallel field name,
 * value and type inputs. Execute checks that these inputs line up, forms the edge URL from
 * Version, Target and RelationType, and encodes each field into an ampersand-separated body,
 * passing date and datetime values through ReadIdFrom. It hands that body to SetObjectId before
 * ExecuteFormPost sends the request. GetDescription overrides the base metadata with the inputs
 * and the single id output.
 */
using System;
using System.Xml.XPath;


namespace FacebookConnector
{
    /// <summary>
    ///  inserts an object with the specified fields.
    /// </summary>
    internal class RelationInsert : FormPostOperationBase, IRequestHandler {

        public void Execute(IRequestContext context) {
            // Assigned first so the inherited field holds this request's context before
            // SetResultRoot, SetObjectId and ExecuteFormPost run.
            requestContext = context;
            string relationType = context.GetInput("RelationType");
            // The likes relation is accepted with no fields at all; every other relation needs iZ
            // to give the same value, at least 1, for FieldName, Fieldvalue and FieldType, since
            // && binds tighter than ||. For example values 2, 2 and 1 fail, and so do 0, 0 and 0.
            bool isValid = relationType.Equals("likes") || context.iZ("FieldName") == context.iZ("Fieldvalue") && context.iZ("Fieldvalue") == context.iZ("FieldType") && !(context.iZ("FieldName") < 1);
            if (!isValid) {
                throw MessageLocalizer.CreateException("InsertEntityException", "An invalid insert was attempted. Make sure that at least one writable field is specified in the insert.", new object[0]);
            }
            SetResultRoot("/json");
            string url = "";
            string target = context.GetInput("Target");
            // With Version 2.5, Target 123 and RelationType feed the URL ends in v2.5/123/feed/?,
            // and no query parameters are added to it here.
            url = string.Format("https://graph.facebook.com/v{0}/", (object)context.GetInput("Version")) + target + "/" + relationType + "/?";
            // A single ProviderDateTime instance is shared by all date and datetime fields of this
            // insert.
            ProviderDateTime dateTime = new ProviderDateTime();
            {
                try {
                    string formData = "";
                    int index = 0;
                    // The loop bound is read from iZ on each pass; for likes with no fields it
                    // never runs and the body stays empty.
                    while (index < context.iZ("FieldName")) {
                        {
                            string fieldName = context.ew("FieldName", index);
                            string fieldType = context.ew("FieldType", index);
                            string fieldValue = context.ew("Fieldvalue", index);
                            // Only the exact lowercase types date and datetime go through
                            // ReadIdFrom with the shared ProviderDateTime; string, double,
                            // integer, boolean and any other value are sent as given.
                            bool isPlainValue = !fieldType.Equals("date") && !fieldType.Equals("datetime");
                            if (!isPlainValue) {
                                fieldValue = ReadIdFrom(dateTime, fieldValue);
                            }
                            // Every pair except the first is preceded by an ampersand.
                            bool isFirst = index <= 0;
                            if (!isFirst) {
                                formData = formData + "&";
                            }
                            // Field names are lowercased before Strings.vR, so fields Message=hi
                            // and Link=x give message=hi&link=x wherever vR leaves the text
                            // unchanged.
                            formData = formData + Strings.vR(fieldName.ToLower()) + "=" + Strings.vR(fieldValue);
                            index = index + 1;
                        }
                    }
                    SetObjectId(formData);
                } catch (Exception ex) {
                    throw new ConnectorException(ex);
                }
            }
            // The form post runs only after the body has been handed to SetObjectId, and only if
            // building it succeeded.
            ExecuteFormPost(context, url);
        }

        /// <summary>
        /// The metadata is concatenated in a fixed order; its FieldName#, Fieldvalue# and
        /// FieldType# entries describe the parallel inputs that Execute requires to line up.
        /// </summary>
        public override string GetDescription() {
            TextBuilder builder = new TextBuilder();
            builder.Append("<mirorel:info\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Posts\x20a\x20message\x20to\x20the\x20wall\x20of\x20an\x20object.\'>");
            builder.Append(OperationBase.CommonInputs);
            builder.Append("<input\x20name=\'Target\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20id\x20or\x20username\x20of\x20the\x20object\x20the\x20status\x20update\x20is\x20being\x20posted\x20to.\x20Possible\x20id\'s\x20include\x20an\x20event,\x20group,\x20or\x20user.\'\x20required=\'true\'/>");
            builder.Append("<input\x20name=\'RelationType\'\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20relationship\x20being\x20used\x20for\x20the\x20insert.\'/>");
            builder.Append("<input\x20name=\'FieldName#\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20name\x20of\x20the\x20field\x20used\x20when\x20inserting.\'/>");
            builder.Append("<input\x20name=\'Fieldvalue#\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20value\x20to\x20specify\x20for\x20the\x20field\x20when\x20inserting.\'/>");
            // Of the listed types only date and datetime change how Execute handles a value.
            builder.Append("<input\x20name=\'FieldType#\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20type\x20of\x20field\x20being\x20inserted.\'\x20values=\'string,double,integer,boolean,date,datetime\'/>");
            builder.Append("<input\x20name=\'timeout\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20timeout,\x20in\x20seconds,\x20for\x20the\x20operation\x20to\x20complete.\x20Zero\x20(0)\x20means\x20no\x20timeout.\'\x20default=\'60\'\x20/>");
            builder.Append("<input\x20name=\'proxy_server\'\x20\x20\x20\x20\x20\x20desc=\'The\x20IP\x20address\x20or\x20host\x20name\x20of\x20the\x20proxy\x20server\x20used\x20for\x20the\x20request.\'\x20source=\'proxy_server\'\x20/><input\x20name=\'proxy_auto\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Whether\x20or\x20not\x20the\x20proxy\x20should\x20be\x20detected\x20from\x20Windows\x20system\x20settings.\x20This\x20takes\x20precedence\x20over\x20other\x20proxy\x20settings\x20and\x20is\x20not\x20available\x20in\x20Java.\'\x20source=\'proxy_auto\'\x20value=\'TRUE,FALSE\'\x20default=\'FALSE\'\x20/><input\x20name=\'proxy_port\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20port\x20number\x20of\x20the\x20proxy\x20server.\'\x20source=\'proxy_port\'\x20/><input\x20name=\'proxy_user\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20user\x20Id\x20used\x20to\x20authenticate\x20with\x20the\x20proxy\x20server.\'\x20source=\'proxy_user\'\x20/><input\x20name=\'proxy_password\'\x20\x20\x20\x20desc=\'The\x20password\x20used\x20to\x20authenticate\x20with\x20the\x20proxy\x20server.\'\x20source=\'proxy_password\'\x20/><input\x20name=\'proxy_authscheme\'\x20\x20desc=\'The\x20authentication\x20scheme\x20of\x20the\x20proxy\x20server.\'\x20\x20values=\'BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE\'\x20def=\'BASIC\'\x20/><input\x20name=\'proxy_authtoken\'\x20\x20\x20desc=\'The\x20proxy\x20authentication\x20token.\'\x20/><input\x20name=\'proxy_ssltype\'\x20\x20\x20\x20\x20desc=\'The\x20SSL\x20type\x20of\x20the\x20proxy\x20server.\'\x20\x20values=\'AUTO,\x20ALWAYS,\x20NEVER,\x20TUNNEL\'\x20def=\'AUTO\'/>");
            builder.Append("<input\x20name=\'firewall_server\'\x20\x20\x20desc=\'The\x20IP\x20address\x20or\x20host\x20name\x20of\x20the\x20firewall.\'\x20source=\'firewall_host\'\x20/><input\x20name=\'firewall_port\'\x20\x20\x20\x20\x20desc=\'The\x20port\x20number\x20of\x20the\x20firewall.\'\x20source=\'firewall_port\'\x20/><input\x20name=\'firewall_user\'\x20\x20\x20\x20\x20desc=\'The\x20user\x20Id\x20used\x20to\x20authenticate\x20with\x20the\x20firewall.\'\x20source=\'firewall_user\'\x20/><input\x20name=\'firewall_password\'\x20desc=\'The\x20password\x20used\x20to\x20authenticate\x20with\x20the\x20firewall.\'\x20source=\'firewall_password\'\x20/><input\x20name=\'firewall_type\'\x20\x20\x20\x20\x20desc=\'The\x20type\x20of\x20the\x20firewall.\'\x20values=\'NONE,TUNNEL,SOCKS4,SOCKS5\'\x20source=\'firewall_type\'\x20default=\'NONE\'/>");
            builder.Append("<input\x20name=\'logfile\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20file\x20where\x20exchanged/transferred\x20data\x20is\x20logged.\'/>");
            builder.Append("<input\x20name=sslcert\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20SSL\x20certificate\x20to\x20be\x20accepted\x20from\x20the\x20server.\x20Any\x20other\x20certificate\x20will\x20be\x20rejected.\x20This\x20can\x20take\x20the\x20form\x20of\x20a\x20full\x20PEM\x20certificate,\x20the\x20path\x20to\x20a\x20file\x20containing\x20the\x20certificate,\x20the\x20public\x20key,\x20the\x20MD5\x20thumbprint,\x20or\x20the\x20SHA-1\x20thumbprint.\x20If\x20not\x20specified\x20any\x20valid\x20certificate\x20will\x20be\x20accepted.\'\x20def=\'TRUSTED\'/>");
            builder.Append("<input\x20name=internalconfig#\x20\x20\x20\x20\x20desc=\'Sets\x20an\x20internal\x20configuration\x20setting.\'/>");
            builder.Append("");
            // A single id output is declared, unlike the wildcard outputs of the search
            // operations.
            builder.Append("<output\x20name=\'facebook:id\'\x20\x20\x20\x20\x20desc=\'The\x20id\x20of\x20the\x20status\x20update.\'\x20/>");
            builder.Append("</mirorel:info>");
            string description = builder.ToString();
            return description;
        }

    }

}
