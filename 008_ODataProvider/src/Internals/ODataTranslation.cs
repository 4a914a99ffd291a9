using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>How far a WHERE condition goes into the OData request.</summary>
	internal enum TranslationResult
	{
		/// <summary>Sent as $filter.</summary>
		Translated,
		/// <summary>Sent, and also checked on the rows (the service's answer may be wider).</summary>
		ClientSide,
		/// <summary>Not sent: the rows are filtered here.</summary>
		Unsupported
	}

	/// <summary>How the query asks the service for the row count ($inlinecount / $count).</summary>
	internal enum CountMode2
	{
		None,
		InlineCount,
		CountOnly
	}

	/// <summary>One side of a WHERE comparison as the translator sends it.</summary>
	internal class OperandBase
	{
		/// <summary>What the side is (a column, a value of a type, a formula).</summary>
		public ColumnProvider.ColumnKind g = ColumnProvider.ColumnKind.String;
		/// <summary>Its text: the column path, the value (null for NULL), the formula.</summary>
		public string C = "";
		/// <summary>The column, when it is one.</summary>
		public ColumnInfo bbs;
		/// <summary>The values of an IN list.</summary>
		public ValueList<string> E;
	}

	internal static partial class ColumnProvider
	{
		/// <summary>What one side of a comparison is.</summary>
		public enum ColumnKind
		{
			Column,
			PseudoColumn,
			Formula,
			String,
			Number,
			Date,
			Guid,
			Boolean
		}

		/// <summary>The operand of a literal: its kind from its type, its text (null for NULL).</summary>
		public static OperandBase tc(SqlValueExpression value, OperandBase operand)
		{
			operand.g = KindOf(value.GetValueType());
			operand.C = value.GetValueType() == SqlValueType.NULL ? null : value.GetValueAsString();
			return operand;
		}

		/// <summary>The operand of an IN list: its values, its kind from the first.</summary>
		public static OperandBase tt(SqlExpressionList list, OperandBase operand)
		{
			operand.E = new ValueList<string>();
			foreach (SqlExpression item in list.GetExprList())
			{
				SqlValueExpression value = item as SqlValueExpression;
				if (value == null) throw new CompileException("SQL Exception", "An IN list can only hold values here.");
				if (operand.E.Count == 0) operand.g = KindOf(value.GetValueType());
				operand.E.Add(value.GetValueAsString());
			}
			return operand;
		}

		private static ColumnKind KindOf(SqlValueType type)
		{
			switch (type)
			{
				case SqlValueType.NUMBER: return ColumnKind.Number;
				case SqlValueType.DATETIME: return ColumnKind.Date;
				case SqlValueType.BOOLEAN: return ColumnKind.Boolean;
				default: return ColumnKind.String;
			}
		}
	}
}

namespace ODataProvider
{
	/// <summary>The pages of a query's rows, read one after another (QueryChain runs several in a row).</summary>
	internal interface IPageProvider
	{
		ValueList<BuilderState> ReadPage();
		string GetNextToken();
		ValueList<BuilderState> GetRows();
		ColumnResolver GetRowValues();
		bool HasMorePages();
		void Close();
		void AddNextToken(string token);
	}

	/// <summary>The page provider the OData query hands the next page's link to.</summary>
	internal abstract class ILinkSink
	{
		/// <summary>Takes the link (or paging token) of the next page.</summary>
		public abstract void Ln(string link);
	}

	/// <summary>
	/// A page provider that pages by offset: the query hands it the page size, whether one page
	/// is all, and the next offset token ("cdataoffset=N"). None is part of this provider, so
	/// nothing is one and a continuation token of one cannot be read.
	/// </summary>
	internal abstract class ITokenReceiver : ILinkSink
	{
		/// <summary>Whether a single page is read.</summary>
		public abstract void m(bool singlePage);

		/// <summary>The page size.</summary>
		public abstract void u(int pageSize);

		/// <summary>The skip offset of a continuation token (the page size goes to size[0]): refused, as no offset-paging provider is here.</summary>
		public static int a(string token, int[] size)
		{
			throw new ClientException("The continuation token " + token + " needs an offset-paging provider, which is not here.");
		}
	}

	internal static partial class ColumnProvider
	{
		/// <summary>The count of a count-only answer under the SELECT's COUNT column (its alias, else its name).</summary>
		public static void tu(BuilderState result, SqlCollection<SqlColumn> columns)
		{
			string count = result.GetValue("count");
			if (StringHelper.IsNullOrEmpty(count) || columns == null) return;
			foreach (SqlColumn column in columns)
			{
				if (column is SqlFormulaColumn && string.Equals(column.GetColumnName(), "COUNT", StringComparison.OrdinalIgnoreCase))
					result.PutValue(StringHelper.IsNullOrEmpty(column.GetAlias()) ? column.GetColumnName() : column.GetAlias(), count);
			}
		}
	}

	internal static partial class ConnectionExtensions2
	{
		/// <summary>GetIntProperty under the name the OData query calls it.</summary>
		public static int O(this SharePointConnection2 connection, string name, int defaultValue) { return connection.GetIntProperty(name, defaultValue); }

		/// <summary>Replaces the text from start to end (exclusive) with the text.</summary>
		public static CamlStringBuilder a(this CamlStringBuilder builder, int start, int end, string text)
		{
			string value = builder.ToString();
			value = value.Substring(0, start) + text + value.Substring(Math.Min(end, value.Length));
			builder.V(0);
			builder.vQ(value);
			return builder;
		}
	}
}
