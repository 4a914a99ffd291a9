/*
 * Holds one statement or procedure parameter: its name, direction code, type code and value text.
 * ResolveSql and CallStatement read these when writing literal SQL.
 */
namespace SshTransport
{
	///
	/// <summary>
	/// This class represetns a MySQL procedure parameter.
	/// </summary>
	///
	internal class StatementParameter
	{
		private int direction;
		private bool isNull;
		private string characterSet;
		private string collation;
		private string options;
		private int dataType;
		private string typeName;
		private bool nullable;
		private string name;
		private string value;

		/// <summary>
		/// A null nullString marks the parameter as null, so GetValueText returns NULL and
		/// NeedsQuoting returns false. This form always sets the type name to VARCHAR.
		/// </summary>
		public StatementParameter(string name, int kind, int typeId, string nullString)
		{
			this.name = name;
			direction = kind;
			dataType = typeId;
			typeName = "VARCHAR";
			nullable = false;
			characterSet = null;
			collation = null;
			options = null;
			value = nullString;

			if (nullString == null)
			{
				isNull = true;
			}
		}

        /// <summary>
        /// This form sets no value, so GetValueText returns null rather than NULL, and ResolveSql
        /// then writes NULL for it.
        /// </summary>
        public StatementParameter(string name, int kind, string typeName, bool isNullable, string characterSet, string collation, string options)
        {
            this.name = name;
            direction = kind;
            dataType = ProtocolHelper.GetColumnTypeCode(typeName, isNullable);
            this.typeName = typeName;
            nullable = isNullable;
            this.characterSet = characterSet;
            this.collation = collation;
            this.options = options;
        }

        public string GetName()
		{
			return name;
		}

		public int GetDirection()
		{
			return direction;
		}

		public int GetDataType()
		{
			return dataType;
		}

		public string GetTypeName()
		{
			return typeName;
		}

		public string GetCharacterSet()
		{
			return characterSet;
		}

		public string GetCollation()
		{
			return collation;
		}

		public string GetOptions()
		{
			return options;
		}

		public string GetValueText()
		{
			if (isNull)
			{
				return "NULL";
			}
			else
			{
				return value;
			}
		}

		/// <summary>
		/// ParseDirection produces 2 for OUT and 3 for INOUT.
		/// </summary>
		public bool IsOutput()
		{
			return direction == 2 || direction == 3;
		}

		public bool NeedsQuoting()
		{
			return isNull ? false : dataType == 11 || dataType == 15 || dataType == 19 || dataType == 247 || dataType == 248 || dataType == 253 || dataType == 254;
		}

		/// <summary>
		/// Matches case-sensitively. Any other text, lower case included, gives 1 as IN does, and a
		/// null name throws NullReferenceException.
		/// </summary>
		public static int ParseDirection(string _name)
		{
			if (_name.Equals("IN"))
			{
				return 1;
			}
			else if (_name.Equals("OUT"))
			{
				return 2;
			}
			else if (_name.Equals("INOUT"))
			{
				return 3;
			}

			return 1;
		}
	}
}
