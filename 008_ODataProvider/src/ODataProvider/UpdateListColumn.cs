/*
 * Changes one column of a SharePoint list. Execute uses callbacks from the request builder to
 * check that the list exists and that the named column is on it. It then applies each non-empty
 * column setting to index 0 and submits through nE and Gs. WriteBulk marks the list as found,
 * WriteRowBulk marks the column as found, and WriteBulkFlagged passes server data to the
 * certificate filter. Errors from the builder propagate unwrapped, and a missing list or column
 * throws a 500 error.
 */
using System;

namespace ODataProvider
{
	class UpdateListColumn : ConnectionCommandBase, IJsonBulkWriter
	{
		/// <summary>
		/// Both flags are reset at the start of Execute, so results from an earlier run on the same
		/// instance are not carried over.
		/// </summary>
		private bool columnFound = false;
		private bool listFound = false;
		private string columnName = "";
		private string listName = "";
		internal IOptionWriterGc requestBuilder = null;
		private CommandArguments context;
		public void Execute(CommandArguments args)
		{
			listFound = false; columnFound = false;
			context = args; requestBuilder = new IOptionWriterGc((IJsonBulkWriter)this);
			SharePointConnectionBuilder.WriteOptionsGc(args, requestBuilder);

			listName = args.GetVariable("list");
			columnName = args.GetVariable("ColumnName");
			requestBuilder.u();
			// listFound only becomes true in WriteBulk, so this check relies on that callback
			// arriving while u() runs.
			if (!listFound)
			{
				throw ErrorMessages.CreateError("500", "The list {0} was not found.", new string[] { listName });
			}
			requestBuilder.Gx(listName);
			// columnFound is likewise set only in WriteRowBulk, during or before Gx.
			if (!columnFound)
			{
				throw ErrorMessages.CreateError("500", "The {0} column is not found.", new string[] { columnName });
			}
			if (!StringHelper.IsNullOrEmpty(args.GetVariable("DisplayName")))
			{
				requestBuilder.V(0, args.GetVariable("DisplayName"));
			}
			if (!StringHelper.IsNullOrEmpty(args.GetVariable("DefaultValue")))
			{
				requestBuilder.Y(0, args.GetVariable("DefaultValue"));
			}
			if (!StringHelper.IsNullOrEmpty(args.GetVariable("ColumnType")))
			{
				requestBuilder.a(0, SharePointConnectionBuilder.MapColumnType(args.GetVariable("ColumnType")));
			}
			if (!StringHelper.IsNullOrEmpty(args.GetVariable("MaxLength")))
			{
				// 2000 is passed to ToInt as the fallback for MaxLength.
				int maxLength = StringHelper.ToInt(args.GetVariable("MaxLength"), 2000);
				requestBuilder.q(0, maxLength);
			}
			if (!StringHelper.IsNullOrEmpty(args.GetVariable("PrimaryKey")))
			{
				bool primaryKey = StringHelper.ToBool(args.GetVariable("PrimaryKey"), false);
				requestBuilder.u(0, primaryKey);
			}
			if (!StringHelper.IsNullOrEmpty(args.GetVariable("ReadOnly")))
			{
				bool readOnly = StringHelper.ToBool(args.GetVariable("ReadOnly"), false);
				requestBuilder.W(0, readOnly);
			}
			if (!StringHelper.IsNullOrEmpty(args.GetVariable("Required")))
			{
				bool required = StringHelper.ToBool(args.GetVariable("Required"), false);
				requestBuilder.G(0, required);
			}
			// Submission happens only after every optional setting has been applied.
			requestBuilder.nE(0, 2);
			requestBuilder.Gs(listName);
			args.SetProperty("Result", "Success");
			args.PushResult();
		}
		public string GetDescription()
		{
			string info = null;

			return info;
		}
		/// <summary>
		/// Column names match case-insensitively. Each row other than the match calls b with 0
		/// before the match and 1 after it. For columns A, Target, C and ColumnName target, A gives
		/// b(0), Target sets columnFound and C gives b(1).
		/// </summary>
		public void WriteRowBulk(string first, string second, string third, bool flag, string fourth)
		{
			if (StringHelper.EqualsIgnoreCase(second, columnName))
			{
				columnFound = true;
			}
			else
			{
				requestBuilder.b(columnFound ? 1 : 0);
			}
		}
		public void WriteRowSet(string first, string second, string third, string fourth, string fifth)
		{
		}
		public void WriteRowCounted(string first, string second, string third, string fourth, int count)
		{
		}
		public void WriteNumberedBulk(int index, string text)
		{

		}
		/// <summary>
		/// List titles match listName case-insensitively; other arguments are ignored.
		/// </summary>
		public void WriteBulk(string name, int first, int second, string title, string text1, string text2, string text3, int third, string text4)
		{
			if (StringHelper.EqualsIgnoreCase(listName, title))
			{
				listFound = true;
			}
		}
		/// <summary>
		/// The filter's verdict replaces accepted[0]; a throwing filter rejects the certificate.
		/// </summary>
		public void WriteBulkFlagged(byte[] data, string first, string second, string third, bool[] accepted)
		{
			try
			{
				accepted[0] = CertificateFilter.AcceptsCertificate(context, data, accepted[0]);
			}
			catch (Exception)
			{
				accepted[0] = false;
			}
		}
		public void WriteBulkLabel(string text)
		{

		}
		public void WriteBulkPair(string first, string second)
		{

		}
		public void WriteBulkQuad(string first, string second, string third, string fourth)
		{

		}
	}

}
