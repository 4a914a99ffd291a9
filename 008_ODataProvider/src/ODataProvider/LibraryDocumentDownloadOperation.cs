/*
 * Downloads a document from a library by building a GetFileByServerRelativeUrl REST address for
 * FileDownloadOperation to fetch. PrepareRequest checks that file, library and remotefile are all
 * set and trims url. It resolves the library to its entity type name through the connection's
 * table list, then joins the library and remotefile into a server-relative path.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider{
	internal class LibraryDocumentDownloadOperation : FileDownloadOperation
	{
		public override void PrepareRequest()
		{
			// The first empty required input stops the download before any request is built, and
			// the error names that input.
			string[] c = RequiredInputs;
			
			for (int i = 0; i < c.Length; i++)
			{
				string text = c[i];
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
			string b2 = request.GetVariable("remotefile");
			string d = ResolveLibraryName(request.GetVariable("library"));
			string d2 = BuildServerRelativePath(d, b2);
			remoteUrl = StringHelper.Format(UrlFormat, new string[]
			{
				b,
				d2
			});
		}

		private static readonly string UrlFormat = "{0}/_api/web/GetFileByServerRelativeUrl('{1}')/$value";

		public static string[] RequiredInputs = new string[]
		{
			"file",
			"library",
			"remotefile"
		};

		private string BuildServerRelativePath(string a, string b)
		{
			// Paths that start with the slash constant or a backslash are treated as rooted and
			// must pass the jW check against the library; all other paths are placed under the
			// library.
			bool flag = !StringHelper.StartsWith(b, PathConstants.Separators.Slash, true) && !StringHelper.StartsWith(b, "\\", true);
			string a2;
			if (!flag)
			{
				flag = StringHelper.jW(b, a, true);
				if (flag)
				{
					// The rooted path is lowercased and cut at the first case-insensitive match of
					// the library name, so /Site/Docs/A.txt with library Docs gives /docs/a.txt.
					a2 = "/" + b.ToLower().Substring(b.ToLower().IndexOf(a.ToLower()));
				}
				else
				{
					throw ErrorMessages.CreateError("DownloadDocument", "The input '{0}' must be consistent with the input '{1}'.", new string[]
					{
						"Library",
						"RemoteFile"
					});
				}
			}
			else
			{
				// Relative paths get forward slashes and a leading slash, so folder\a.txt in
				// library Docs becomes /Docs/folder/a.txt.
				b = StringHelper.Replace(b, "\\", "/");
				flag = StringHelper.StartsWith(b, "/", false);
				if (!flag)
				{
					b = "/" + b;
				}

				a2 = "/" + a + b;
			}

			return StringHelper.Gm(a2);
		}

		private string ResolveLibraryName(string a)
		{
			string b = a;
			// Relies on the command context holding a SharePointConnection2 under the key
			// connection.
			SharePointConnection2 connection = (SharePointConnection2)this.request.GetContextProperty("connection");
			TableInfoList tables;
			try
			{
				tables = new TableInfoList(connection.GetTables(null, null, null));
			}
			catch (Exception ex)
			{
				throw ErrorMessages.CreateError("DownloadDocument", StringHelper.GetMessage(ex), new object[0]);
			}

			// When the table list matches the lowercased name and holds a non-empty entity type
			// name, the decoded name replaces the input; otherwise the input is returned
			// unchanged.
			bool flag = tables.e(a.ToLower());
			if (flag)
			{
				string findLibrary = tables.GetExtraInfo6(a.ToLower(), "other:entitytypename");
				flag = !StringHelper.IsNullOrEmpty(findLibrary);
				if (flag)
				{
					b = FieldTypeNames.DecodeFieldName(findLibrary);
				}
			}

			return b;
		}
	}
}
