/*
 * Lists the contacts of a Google Talk account. Execute throws when ErrorContext.s() returns true
 * and appends '@gmail.com' to an email without '@'. It configures a new TalkSession through
 * TalkOperationBase.ApplyConnectionSettings, passes the email and password to session.s and calls
 * session.abn(). It then loops index from 0 up to session.A(), writing five outputs per pass. The
 * class declares ITalkCallback and IResultSink and passes itself to the TalkSession constructor.
 * Every member it defines for those interfaces has an empty body.
 */
using System;
using GoogleSheets;

namespace GoogleSheets
{
	internal class GetContactsOperation : TalkOperationBase, IApiMethod, ITalkCallback, IResultSink
    {
        
        public void Execute(IRequestContext context)
        {
            TalkSession session;
            string email;
            int index;
            bool flag;

            // The Tasks operations pass the context to ErrorContext.OU in this case. This
            // operation instead throws ParameterMissingException outright, so none of the session
            // work below runs.
            flag = !ErrorContext.s();
            if (!flag)
            {
                throw new ParameterMissingException("Oops! This operation doesn't work in GAE platform.");
            }
            
            this.agt = context;

            // The session receives this instance at construction, so the empty interface members
            // further down belong to the object the session holds.
            session = new TalkSession(this);
            email = context.GetInput("email");
            
            flag = !(email.IndexOf('@') == -1);
            if (!flag) {
              email += "@gmail.com";
            }

            // The shared helper sets server, port, timeout, domain, firewall and recording options
            // before s and abn are called. Both Talk operations therefore configure their sessions
            // the same way.
            TalkOperationBase.ApplyConnectionSettings(context, session);
            session.s(email, context.GetInput("password"));
            session.abn();

            // Each pass adds exactly one value under each of group, id, name, nickname and
            // subscription, so the i-th value of every output describes the same contact. this.j()
            // is called after each contact's five outputs. Subscription is turned into text by
            // concatenating it with an empty string. GetDescription documents its values as the
            // codes 0 to 4.
            for (index = 0; index < session.A(); index++)
            {
              context.AddOutput("group", session.n(index));
              context.AddOutput("id", session.k(index));
              context.AddOutput("name", session.s(index));
              context.AddOutput("nickname", session.W(index));
              context.AddOutput("subscription", "" + session.d(index));
              this.j();
            }

            // session.b() is reached only on the normal path, after every contact has been written
            // out.
            session.b();
        }
        /// <summary>
        /// This description declares email, password, domain, timeout (default 60), firewall and
        /// SSL inputs inline. It uses none of the GoogleServiceBase auth-token or API-key fragments
        /// that the Tasks operations use.
        /// </summary>
        public string GetDescription()
        {
            TextBuilder builder = new TextBuilder();
            
            builder.Append("<mirorel:info desc='Get a list of Google Talk contacts.'>");

            builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
            builder.Append("<input name=email           source=google_email desc='Your Google Talk email address (ie, myaccount@gmail.com).'  required=true />");
            builder.Append("<input name=password        source=google_password desc='Your account password.'  required=true />");
            builder.Append("<input name=domain          desc='The domain under which the user will be authenticated. When using a Google Apps account specify the account&apos;s domain.' />");

            builder.Append("<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
            builder.Append("<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
            builder.Append("<input name=showsslstatus       desc='Whether to return the list of SSL status messages.' values='FALSE,TRUE' default='FALSE'/>");
            builder.Append("<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>");

            builder.Append("<output name=group          desc='The group your contact belongs to.' />");
            builder.Append("<output name=id             desc='Username of your contact.' />");
            builder.Append("<output name=name           desc='The real name of the buddy.' />");
            builder.Append("<output name=nickname       desc='The nickname of the buddy, if one exists.' />");
            builder.Append("<output name=subscription   desc='The subscription status of your contact (0=none, 1=to, 2=from, 3=both, 4=remove).' />");

            builder.Append("<output name=error#              desc='List of any nonfatal errors encountered during the operation.'/>");
            builder.Append("<output name=ssl:issuer          desc='The issuer of the SSL certificate.' /><output name=ssl:subject         desc='The subject of the SSL certificate.' /><output name=ssl:effectivedate    desc='A date before which the certificate is not valid.'/><output name=ssl:expirationdate   desc='A date after which the certificate is not valid.'/><output name=ssl:issuer           desc='The issuer of the SSL certificate.' /><output name=ssl:publickey        desc='The public key of the certificate.'/><output name=ssl:serialnum        desc='The serial number of the certificate encoded as a String.'/><output name=ssl:status#          desc='Shows the progress of the secure connection. Only returned if &apos;showsslstatus&apos; is TRUE.'/><output name=ssl:subject          desc='The subject of the SSL certificate.' />");

            builder.Append("</mirorel:info>");
            
            string getDescriptionXMLRetVal = builder.ToString();
             
            return getDescriptionXMLRetVal;
        }
        
        /// <summary>
        /// This member and the other ITalkCallback/IResultSink members below have empty bodies, so
        /// any call made to them on this instance does nothing.
        /// </summary>
        public void BeginRecord(int index)
        {
        }

        public void SetFieldName(int index, string name)
        {
        }

        public void SetFieldValue(int index, string value)
        {
        }

        public void AddField(int index, string name, string value, bool flag)
        {
        }

        public void AddArrayField(string name, string type, string value, string description, bool[] flags)
        {
        }

        public void AddRecord(string first, string second, string third, string fourth, int number, string fifth, string sixth, string seventh, string eighth, string ninth)
        {
        }
        
        public void AddIntField(string name, string type, string value, int number, string description)
        {
        }

        public void Flush()
        {
        }

        public void AddRecord(int index, string first, string second, string third, string fourth, string[] values, string fifth, long size, bool[] flags)
        {
        }

        public void AddBinaryField(string name, string value, bool[] flags)
        {
        }

        public void Reset()
        {
        }

        public void AddRecord(int index, string first, string second, long size, int number, byte[] data, bool[] flags)
        {
        }

        /// <summary>
        /// Nothing is set up here. agt is assigned only when Execute runs.
        /// </summary>
        public GetContactsOperation()
        {
        }
	}
}
