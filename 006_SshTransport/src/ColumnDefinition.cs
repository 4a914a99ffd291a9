namespace SshTransport
{
	internal class ColumnDefinition : FieldHeaderBase
	{
		private short columnType;

		private string charset;

		private string tableName;

		private string columnName;

		/// <summary>
		/// Always returns 0.
		/// </summary>
		public int Initialize(short cl, string cs, string tb, string na)
		{
			columnType = cl;
			charset = cs;
			tableName = tb;
			columnName = na;
			int result = 0;
			return result;
		}

		public short GetColumnType()
		{
			short result = columnType;
			return result;
		}

		public string GetTableName()
		{
			string result = tableName;
			return result;
		}

		public string GetColumnName()
		{
			string result = columnName;
			return result;
		}

		/// <summary>
		/// Builds "[table] column (type)"; each part is skipped when its name is null, so both null
		/// gives an empty string.
		/// </summary>
		public string ToDisplayString()
		{
			TextBuffer sb = new TextBuffer();
			if (GetTableName() != null)
			{
				sb.Ld("[").Ld(GetTableName()).Ld("] ");
			}
			if (GetColumnName() != null)
			{
				sb.Ld(GetColumnName()).Ld(" (").Ld((object)GetColumnType()).Ld(")");
			}
			string result = sb.ToString();
			return result;
		}

		/// <summary>
		/// Upper bound on name length in bytes.
		/// </summary>
		public static int MaxNameLength = 255;
	}
}
