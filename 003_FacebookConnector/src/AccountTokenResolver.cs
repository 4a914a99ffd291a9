/*
 * Caches access tokens for the accounts returned by an accounts query, keyed by lower-cased
 * username and by id, and copies the matching token into a request's parameter bag as AccessToken.
 * ResolveAccessToken calls LoadAccounts first, and LoadAccounts reloads only when GetCacheState
 * reports the shared cacheExpiry as old. A reload temporarily turns the caller's bag into an
 * accounts query for target me and pages through the results. Afterwards it restores the caller's
 * values. ClearCaches and a failed load both zero cacheExpiry, which forces the next call to
 * reload.
 */
using System;
using EvdeFen.Sql;

namespace FacebookConnector
{
    internal class AccountTokenResolver : IClearableCache
    {
        /// <summary>
        /// Expiry in whole minutes since the Unix epoch; 0 means nothing is loaded, and
        /// GetCacheState reports 0 as old.
        /// </summary>
        private long cacheExpiry = 0;
        /// <summary>
        /// Keys are lower-cased usernames; accounts without a username are stored only in
        /// tokensById.
        /// </summary>
        private CountingMap<string, string> tokensByUserName = new CountingMap<string, string>();
        private CountingMap<string, string> tokensById = new CountingMap<string, string>();

        public AccountTokenResolver()
        {

        }

        /// <summary>
        /// Looks up by the target parameter, falling back to id; a username match wins over an id
        /// match. If both inputs are empty or nothing matches, AccessToken is left as it was.
        /// </summary>
        public void ResolveAccessToken(IRequestContext model, IParameterBag folderInfo)
        {
            LoadAccounts(model, folderInfo);

            string target = folderInfo.GetValue("target");

            if(Strings.IsNullOrEmpty(target))
            {
                target = folderInfo.GetValue("id");
            }

            if(!Strings.IsNullOrEmpty(target))
            {
                // Lower-casing happens for this lookup only; the id lookup below uses the target's
                // original casing.
                if (tokensByUserName.ContainsKey(target.ToLower()))
                {
                    folderInfo.Set("AccessToken", tokensByUserName.H(target.ToLower()));
                }
                else
                {
                    // A target containing '_' is reworked with StringHelper.u, bounded by the
                    // index of the first underscore, before the id lookup.
                    if(target.IndexOf('_') > -1)
                    {
                        target = StringHelper.u(target, 0, target.IndexOf('_'));
                    }

                    if(tokensById.ContainsKey(target))
                    {
                        folderInfo.Set("AccessToken", tokensById.H(target));
                    }
                }

            }
        }
        
        private void LoadAccounts(IRequestContext model, IParameterBag metadataFolderInfo)
        {
            // Reloading is skipped while the expiry is more than 5 minutes away.
            if (!GetCacheState(cacheExpiry).Equals("old"))
            {
                return;
            }

            // These five values are saved so that the finally block can restore them even when a
            // request throws.
            string relationType = metadataFolderInfo.GetValue("RelationType");
            string target = metadataFolderInfo.GetValue("Target");
            string url = metadataFolderInfo.GetValue("URL");
            string fields = metadataFolderInfo.GetValue("Fields");
            string limit = metadataFolderInfo.GetValue("Limit");

            metadataFolderInfo.Set("Fields", "username,id,access_token");
            metadataFolderInfo.Set("RelationType", "accounts");
            metadataFolderInfo.Set("Target", "me");
            metadataFolderInfo.Set("Limit", "50");
            // The expiry is set to now plus one hour, in epoch minutes, before loading starts. For
            // example, a load at minute 1000 stores 1060, and GetCacheState reports new through
            // minute 1054 (1060 - 1054 = 6 > 5).
            cacheExpiry = (long)TimeSpan.FromTicks(DateTime.UtcNow.AddHours(1.0).Ticks - new DateTime(1970, 1, 1).Ticks).TotalMinutes;

            bool hasMore = true;
            try
            {
                // Each pass fetches one page. The last non-empty Nextpage seen becomes the URL for
                // the next pass. An empty one ends the loop, including when a page returns no
                // accounts.
                while (hasMore)
                {
                    IParameterBag[] accounts = ((CommandRunner)model).RunOperation(new RelationSearch(), metadataFolderInfo);
                    string nextPage = "";
                    for (int i = 0; i < accounts.Length; i++)
                    {
                        IParameterBag account = accounts[i];
                        string userName = account.GetValue("username");
                        string accessToken = account.GetValue("access_token");
                        string id = account.GetValue("id");

                        if(!Strings.IsNullOrEmpty(userName))
                        {
                            userName = userName.ToLower();
                            tokensByUserName.k(userName, accessToken);
                        }

                        tokensById.k(id, accessToken);

                        if(!Strings.IsNullOrEmpty(account.GetValue("Nextpage")))
                        {
                            nextPage = account.GetValue("Nextpage");
                        }
                    }

                    if (nextPage.Equals(""))
                    {
                        hasMore = false;
                    }
                    else
                    {
                        metadataFolderInfo.Set("URL", nextPage);
                    }

                }
            }
            catch
            {
                // Zeroing makes the next call retry the load instead of keeping this expiry.
                cacheExpiry = 0;
                throw;
            }
            finally
            {
                metadataFolderInfo.Set("Fields", fields);
                metadataFolderInfo.Set("Target", target);
                metadataFolderInfo.Set("RelationType", relationType);
                metadataFolderInfo.Set("URL", url);
                metadataFolderInfo.Set("Limit", limit);
            }
        }

        /// <summary>
        /// Returns "old" when minutesOffset is 0 or at most 5 minutes ahead of now, including times
        /// already past; otherwise it returns "new".
        /// </summary>
        public static string GetCacheState(long minutesOffset)
        {
            string state = "old";
            if (minutesOffset != 0)
            {
                long nowMinutes = (long)TimeSpan.FromTicks(DateTime.UtcNow.Ticks - new DateTime(1970, 1, 1).Ticks).TotalMinutes;

                if (minutesOffset - nowMinutes > 5)
                {
                    state = "new";
                }
                else
                {
                    state = "old";
                }
                
            }

            return state;
        }
        /// <summary>
        /// Zeroing the expiry makes the next ResolveAccessToken reload every account.
        /// </summary>
        public void ClearCaches()
        {
            tokensById.Clear();
            tokensByUserName.Clear();
            cacheExpiry = 0;
        }
    }
}
