/*
 * Finds the access token for a page given by id or name. When AccessTokenHelper.P reports "new",
 * it reuses the token stored on the bag from the service provider's iR("_connection"). Otherwise
 * it searches the current account's pages batch by batch. A match stores its token and an expiry
 * on that bag, so a later call can take the cached path.
 */
using System;
namespace FacebookConnector
{
    internal class PageTokenResolver {
    public PageTokenResolver()
    {
    }
    public string ResolvePageAccessToken(IRequestContext context, IParameterBag parameters, string str) {
        ConnectionSession fvVar = (ConnectionSession)context.GetItem("connection");
        ServiceProvider hcb = (ServiceProvider)context.GetItem("language.service");
        IParameterBag hqR = hcb.iR("_connection");
        // The stored token is used only when it is non-empty and AccessTokenHelper.P of the
        // connection equals "new" exactly; otherwise a fresh search runs even if a token is
        // stored.
        bool flag = Strings.IsNullOrEmpty(hqR.GetValue("_persist_page_access_token")) || !AccessTokenHelper.P((EvdeFen.Sql.IDataConnection)fvVar).Equals("new");
        string str5;
        if (!flag) {
            str5 = hqR.GetValue("_persist_page_access_token");
        } else {
            string str2 = "";
            string str3 = parameters.GetValue("RelationType");
            string str4 = parameters.GetValue("Target");
            string str5_uri = parameters.GetValue("URL");
            // RelationType, Target and URL are overwritten for the page search here and put back
            // before returning or throwing, so the caller's parameters come out unchanged.
            parameters.Set("RelationType", "accounts");
            parameters.Set("Target", "me");
            IParameterBag[] apiHfRList = ((CommandRunner)context).RunOperation(new RelationSearch(), parameters);
            // The lower-cased input is compared with each row's id as returned and with the row's
            // lower-cased name, so a name matches regardless of case while an id must already be
            // lower case to match.
            string toLower = str.ToLower();
            bool flag2 = true;
            while (flag2) {
                string str6 = "";
                int num = 0;
                while (num < apiHfRList.Length)
                {
                    IParameterBag hqR2 = apiHfRList[num];
                    string str7 = hqR2.GetValue("name");
                    flag = Strings.IsNullOrEmpty(str7);
                    if (!flag) {
                        str7 = str7.ToLower();
                    }
                    string str8 = hqR2.GetValue("id");
                    flag = !toLower.Equals(str8) && !toLower.Equals(str7);
                    if (!flag) {
                        // The stored expiry is the whole number of minutes from the Unix epoch to
                        // two hours after the current UTC time. A later matching row in the same
                        // batch overwrites both token and expiry.
                        DateTime now = DateTime.UtcNow;
                        now = now.AddHours(2.0);
                        long ticks = now.Ticks;
                        now = new DateTime(1970, 1, 1);
                        long num2 = (long)TimeSpan.FromTicks(ticks - now.Ticks).TotalMinutes;
                        str2 = hqR2.GetValue("access_token");
                        hqR.Set("_persist_page_access_token_expires", num2 + "");
                        hqR.Set("_persist_page_access_token", str2);
                    }
                    // Only the last non-empty Nextpage in a batch is kept. Another batch is
                    // fetched through that URL only while no token has been found, and a batch
                    // with no Nextpage ends the search.
                    flag = Strings.IsNullOrEmpty(hqR2.GetValue("Nextpage"));
                    if (!flag) {
                        str6 = hqR2.GetValue("Nextpage");
                    }
                    num++;
                }
                flag = !str6.Equals("") && Strings.IsNullOrEmpty(str2);
                if (!flag)
                {
                    flag2 = false;
                }
                else {
                    parameters.Set("URL", str6);
                    apiHfRList = ((CommandRunner)context).RunOperation(new RelationSearch(), parameters);
                }
            }
            parameters.Set("Target", str4);
            parameters.Set("RelationType", str3);
            parameters.Set("URL", str5_uri);
            flag = !Strings.IsNullOrEmpty(str2);
            // No page matched on any fetched page; the caller's parameters are already put back.
            if (!flag) {
                string str9 = "ExtraActionsException";
                string str10 = "Unable to authenticate as {0}. It is not authorized for use by the current account or Facebook app.";
                object[] objArray = new object[1];
                objArray[0] = str;
                throw MessageLocalizer.CreateException(str9, str10, objArray);
            }
            return str2;
        }
        return str5;
    }
}
}
