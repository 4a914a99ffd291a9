/*
 * Downloads a file addressed relative to a site by building a GetFileByServerRelativeUrl REST
 * address for FileDownloadOperation. PrepareRequest requires file and remotefile and trims url. It
 * then joins the site path taken from url with the relative path taken from remotefile before the
 * final Gm call.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider{
	internal class SiteFileDownloadOperation : FileDownloadOperation
	{
		public override void PrepareRequest(){
			string[] n = RequiredInputs;
			
			for (int i = 0; i < n.Length; i++)
			{
				string text = n[i];
				bool flag = StringHelper.IsNullOrEmpty(request.GetVariable(text));
				if (flag)
				{
					throw ErrorMessages.CreateError("500", "The input, '{0}' must be specified.", new object[]
					{
						text
					});
				}
			}

			fileName = request.GetVariable("file");
			string b = TrimTrailingSlash(request.GetVariable("url"));
			this.remoteUrl = StringHelper.Format(UrlFormat, new string[]
			{
				b,
				StringHelper.Gm(this.GetSitePath(b) + this.GetRelativePath(request.GetVariable("remotefile"), b))
			});
		}

		private static readonly string UrlFormat = "{0}/_api/web/GetFileByServerRelativeUrl('{1}')/$value";

		public static string[] RequiredInputs = new string[]
		{
			"file",
			"remotefile"
		};

		private string GetSitePath(string a)
		{
			bool flag = StringHelper.jW(a, "/sites/", true);
			string result;
			if (flag)
			{
				// When the jW check passes, everything after the first /sites/ is kept in its
				// original case, so a url ending in /Sites/Team gives /sites/Team.
				string text = a.Substring(a.ToLower().IndexOf("/sites/") + "/sites/".Length);
				result = "/sites/" + text;
			}
			else
			{
				result = "";
			}

			return result;
		}

		private string GetRelativePath(string a, string b)
		{
			string text = a;
			bool flag = !StringHelper.StartsWith(a, PathConstants.Separators.Slash, true) && !StringHelper.StartsWith(a, "\\", true);
			string result;
			if (!flag)
			{
				// Rooted paths are lowercased. When the jW check for /Lists passes, the path is
				// kept from the first /lists onward; otherwise, when the check against url passes,
				// the lowercased url is removed; in any other case the input is rejected.
				flag = StringHelper.jW(a, "/Lists", true);
				if (flag)
				{
					text = a.ToLower().Substring(a.ToLower().IndexOf("/lists"));
				}
				else
				{
					flag = StringHelper.jW(a, b, true);
					if (flag)
					{
						text = StringHelper.Replace(a.ToLower(), b.ToLower(), "");
					}
					else
					{
						throw ErrorMessages.CreateError("DownloadAttachment", "Please provide correct input for {0}.", new object[]
						{
							"RemoteFile"
						});
					}
				}
			}
			else
			{
				// Relative paths get forward slashes and a leading slash, so Shared
				// Documents\a.txt becomes /Shared Documents/a.txt before the site path is put in
				// front.
				text = StringHelper.Replace(text, "\\", "/");
				flag = StringHelper.StartsWith(text, "/", false);
				if (!flag)
				{
					text = "/" + text;
				}
			}

			result = text;
			return result;
		}
	}
}
