/*
 * Extends the batch JSON writer so it notices next-page links as tokens are parsed. f keeps a link
 * found at the top level in NextPageLink and joins links found deeper into skipLinks.
 * WritePagingInfo, called once input ends, stores them as meta:nextpage and records Position.
 */
using System;
using System.Data.Common;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Security.Permissions;
using System.Net.Mail;
using System.Net.NetworkInformation;
using System.Transactions;
using System.Windows.Forms;



namespace ODataProvider {
internal class JsonPagingHandler : BatchWriter, IEventHandler {
  private CamlStringBuilder skipLinks = new CamlStringBuilder();
  public String NextPageLink = null;
  public int Position = 0;
  private bool reachedObjectEnd = false;

  public JsonPagingHandler(CommandArguments args) : base(args) {
  }

  public void WritePagingInfo() {
    if ((skipLinks.X() > 0 || NextPageLink != null) && ahg.F() > 0) {
      // If both kinds exist, the top-level link follows the nested ones after a '|'. For example,
      // nested link a and top link b give 'rabbithole=a|b', and b alone gives 'b'.
      skipLinks.vQ(skipLinks.X() > 0 && NextPageLink != null ? "|" + NextPageLink : NextPageLink != null ? NextPageLink : "");
      for (int i = ((EventQueue) ahg.b()).F(); i < I.e(); i++) {
        ((EventQueue) ahg.b()).Add(null);
      }
      I.s("meta:nextpage", I.e());
      ((EventQueue) ahg.b()).Add(skipLinks.ToString());
    }
    Position = ahg.F();
    e();
  }

  public override void f(String token) {
    if (token.Equals("__next") || token.Equals("odata.nextLink") || token.Equals("@odata.nextLink")) {
      String path = ahm.ToString();
      if (path.Equals("/json/d/__next") || path.Equals("/json/odata.nextLink") || path.Equals("/json/@odata.nextLink")) {
        NextPageLink = ahk.ToString() + "";
      } else {
        skipLinks.vQ(skipLinks.X() > 0 ? "|" : "rabbithole=").vQ(ahk.ToString());
      }
    }
    // Only a closing brace seen while ahx is set marks the page end, and the flag is never cleared
    // once set.
    if (ahx && "}".Equals(token)) {
      reachedObjectEnd = true;
    }
    base.f(token);
  }

  public bool IsPageEnd() {
    return reachedObjectEnd;
  }
}
}
