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
