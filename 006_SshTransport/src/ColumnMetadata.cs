/*
 * Holds one result column's descriptive fields and a flags word, and derives from them the type
 * code returned by GetMySqlType. Charset settings are attached separately after construction
 * through SetCharsetSettings.
 */
namespace SshTransport
{
	internal class ColumnMetadata : FieldHeaderBase
	{
		public readonly string columnName;

		public readonly string tableName;

		public readonly string columnAlias;

		public readonly string originalTableName;

		public readonly string schemaName;

		public readonly string catalogName;

		public readonly short characterSet;

		public readonly int columnLength;

		public readonly int columnType;

		public readonly short flags;

		public readonly byte decimals;

		public readonly string defaultValue;

		private CharsetSettings charsetSettings;

		public ColumnMetadata(int vhostSize, int packLen, string Schema, string table, string org_table, string name, string org_name, string info, short charsetNumber, int length, int type, short flags, byte decimals, string defaultValue)
		{
			columnName = Schema;
			tableName = table;
			columnAlias = org_table;
			originalTableName = name;
			schemaName = org_name;
			catalogName = info;
			characterSet = charsetNumber;
			columnLength = length;
			columnType = type;
			this.flags = flags;
			this.decimals = decimals;
			this.defaultValue = defaultValue;
		}

		public CharsetSettings GetCharsetSettings()
		{
			CharsetSettings result = charsetSettings;
			return result;
		}

		public void SetCharsetSettings(CharsetSettings cs)
		{
			charsetSettings = cs;
		}

		/// <summary>
		/// Unsigned takes priority only for types 1, 2, 3, 8 and 9, which are shifted by 500, so
		/// unsigned 3 gives 503. Otherwise a binary column maps 254 to 600 and 253 to 601 and keeps
		/// any other type. A non-binary 252 becomes 752, and everything else is returned unchanged,
		/// so a binary 252 stays 252.
		/// </summary>
		public int GetMySqlType()
		{
			int result;
			if (IsUnsigned())
			{
				switch (columnType)
				{
				case 1:
				case 2:
				case 3:
				case 8:
				case 9:
					result = 500 + columnType;
					return result;
				}
			}
			if (IsBinary())
			{
				switch (columnType)
				{
				case 254:
					result = 600;
					return result;
				case 253:
					result = 601;
					return result;
				default:
					result = columnType;
					return result;
				}
			}
			result = ((columnType == 252) ? (500 + columnType) : columnType);
			return result;
		}

		/// <summary>
		/// IsNotNull, IsUnsigned, IsPrimaryKey, IsAutoIncrement and IsBlob each test a single bit
		/// of flags and are true when that bit is set.
		/// </summary>
		public bool IsNotNull()
		{
			bool result = ((int)flags & 1) > 0;
			return result;
		}

		public bool IsUnsigned()
		{
			bool result = ((int)flags & 32) > 0;
			return result;
		}

		public bool IsPrimaryKey()
		{
			bool result = ((int)flags & 2) > 0;
			return result;
		}

		public bool IsAutoIncrement()
		{
			bool result = ((int)flags & 512) > 0;
			return result;
		}

		public bool IsBinary()
		{
			// Needs both the binary flag bit and charset id 63, which is the binary entry in
			// CharsetInfo.Charsets.
			bool result = (int)characterSet == 63 && ((int)flags & 128) > 0;
			return result;
		}

		public bool IsBlob()
		{
			bool result = ((int)flags & 16) > 0;
			return result;
		}
	}
}
