/*
 * Holds the Talk server name and port shared by the Talk operations, and copies connection inputs
 * from a request context onto a TalkSession. ApplyConnectionSettings always passes the server to
 * F, the port to r, 0 to t, and the converted timeout input to v. It then applies the domain,
 * firewall and record-to-file options only when fY returns false for their inputs.
 */
using System;
using GoogleSheets;

namespace GoogleSheets
{
	internal class TalkOperationBase : GoogleServiceBase
	{
		public static string TalkServer = "talk.google.com";
		
		public static int TalkPort = 5222;

		internal static void ApplyConnectionSettings(IRequestContext context, TalkSession session)
		{
            string recordFile;
            bool flag;

            session.F(TalkOperationBase.TalkServer);
            session.r(TalkOperationBase.TalkPort);
            session.t(0);
            // ToInt receives 60 as its second argument, matching the default='60' that
            // GetDescription declares for timeout. A timeout of '30' passes 30 to v.
            session.v(ErrorContext.ToInt(context.GetInput("timeout"), 60));

            flag = ErrorContext.fY(context.GetInput("domain"));
            if (!flag) {
              session.H(context.GetInput("domain"));
            }
            
            flag = ErrorContext.fY(context.GetInput("firewall_server"));
            if (! flag) {
              session.F();
              session.I(context.GetInput("firewall_server"));
              // firewall_type is lowercased before each comparison, so 'SOCKS5' and 'socks5' both
              // lead to e(3). The mapping is none to 0, tunnel to 1, socks4 to 2 and socks5 to 3,
              // and any other value leaves e uncalled.
              flag = ! context.GetInput("firewall_type").ToLower().Equals("none");
              if (! flag) {
                session.e(0);
              }
              else {
                flag = ! context.GetInput("firewall_type").ToLower().Equals("tunnel");
                if (! flag) {
                  session.e(1);
                }
                else {
                  flag = ! context.GetInput("firewall_type").ToLower().Equals("socks4");
                  if (! flag) {
                    session.e(2);
                  }
                  else {
                    flag = ! context.GetInput("firewall_type").ToLower().Equals("socks5");
                    if (! flag) {
                      session.e(3);
                    }
                  }
                }
              }
              flag = ErrorContext.fY(context.GetInput("firewall_port"));
              if (! flag) {
                // firewall_port is parsed by BoolParser.ToLong and cast to int; no range check is made
                // here.
                session.B((int) BoolParser.ToLong(context.GetInput("firewall_port")));
              }
              flag = ErrorContext.fY(context.GetInput("firewall_user"));
              if (! flag) {
                session.G(context.GetInput("firewall_user"));
              }
              flag = ErrorContext.fY(context.GetInput("firewall_password"));
              if (! flag) {
                session.J(context.GetInput("firewall_password"));
              }
            }
              
            recordFile = context.GetInput("recordtofile");
            flag = ErrorContext.fY(recordFile);
            if (! flag) {
               // The path is quoted inside the option string, so 'log.txt' gives
               // RecordToFile="log.txt".
               session.O("RecordToFile=\"" + recordFile + "\"");
            }
		}
		
		public TalkOperationBase()
        {
            
        }
	}
}
