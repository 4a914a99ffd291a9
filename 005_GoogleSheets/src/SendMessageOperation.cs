using System;
using GoogleSheets;

namespace GoogleSheets
{
	internal class SendMessageOperation : TalkOperationBase, IApiMethod, ITalkCallback, IResultSink
    {
        
        public void Execute(IRequestContext context)
        {
            string buddyId;
            string email;
            TalkSession session;
            bool flag;

            // This check throws ParameterMissingException instead of handing off to
            // ErrorContext.OU, so nothing else runs when ErrorContext.s() returns true.
            flag = !ErrorContext.s();
            if (!flag)
            {
                throw new ParameterMissingException("Oops! This operation doesn't work in GAE platform.");
            }
            
            this.agt = context;

            buddyId = context.GetInput("buddyid");
            email = context.GetInput("email");
            
            flag = !(email.IndexOf("@") == -1);
            if (!flag) {
              email += "@gmail.com";
            }
            // The session is created only after the inputs are read, and it receives this
            // instance, whose interface members below do nothing.
            session = new TalkSession(this);

            // Shared settings go on first. The calls after this line add only this operation's own
            // options.
            TalkOperationBase.ApplyConnectionSettings(context, session);
            session.M(1);
            session.O("ParseHTML=true");
            // With message 'hi', abn receives '<html><body>hi</body></html>'. The ParseHTML=true
            // option is passed to O just before it.
            session.abn("<html><body>" + context.GetInput("message") + "</body></html>");

            context.AddOutput("sender", email);
            context.AddOutput("recipient", buddyId);

            flag = ErrorContext.fY(context.GetInput("domain"));
            if (!flag) {
              session.H(context.GetInput("domain"));
            }

            // session.s gets the normalized email and the password only after all options are set,
            // and z then gets the buddy id.
            session.s(email, context.GetInput("password"));
            session.z(buddyId);

            context.AddOutput("recipient", buddyId);
            context.AddOutput("sender", email);
            // success is written as the literal 'true', so it is set only when none of the session
            // calls above threw.
            context.AddOutput("success", "true");
            this.I("Google Talk message sent to " + buddyId, null);
            session.b();
        }
        /// <summary>
        /// Declares email, password, domain, buddyid and message inputs, plus timeout, firewall and
        /// SSL options inline. Outputs are recipient, sender and success, with error and ssl
        /// entries.
        /// </summary>
        public string GetDescription()
        {
            TextBuilder builder = new TextBuilder();
            
            builder.Append("<mirorel:info desc='Send an instant message using Google Talk.'>");

            builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
            builder.Append("<input name=email       source=google_email desc='Your Google Talk email address (i.e. myaccount@gmail.com).'  required=true />");
            builder.Append("<input name=password    source=google_password desc='Your account password.'  required=true />");
            builder.Append("<input name=domain      desc='The domain under which the user will be authenticated. When using a Google Apps account specify the account&apos;s domain.' />");
            
            builder.Append("<input name=buddyid     desc='Username of your buddy to send to, including the domain (ie, buddy@chat.example).' required=true />");
            builder.Append("<input name=message     desc='The message to send.' required=true />");

            builder.Append("<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
            builder.Append("<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");            
            builder.Append("<input name=showsslstatus       desc='Whether to return the list of SSL status messages.' values='FALSE,TRUE' default='FALSE'/>");
            builder.Append("<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>");
            
            builder.Append("<output name=recipient  desc='The recipient of the instant message.' />");
            builder.Append("<output name=sender     desc='The sender of the instant message.' />");            
            builder.Append("<output name=success    desc='A boolean value indicating if the message was sent successfully.' />");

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
        /// Nothing is set up here. agt is assigned in Execute.
        /// </summary>
        public SendMessageOperation()
        {
        }
	}
}
