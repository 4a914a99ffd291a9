using System;
using System.Collections.Generic;
using System.Text;
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// The output parameters of a procedure result: IndexOf finds one by name (-1 when
	/// missing).
	/// </summary>
	internal sealed partial class ParameterCollection : List<SpParameterInfo>
	{

		public int IndexOf(string name)
		{
			for (int i = 0; i < Count; i++)
			{
				if (string.Equals(this[i].GetParameterName(), name, StringComparison.OrdinalIgnoreCase)) return i;
			}
			return -1;
		}
	}

	/// <summary>The foreign keys read for a table.</summary>
	internal sealed class ForeignKeyCollector : List<ForeignKeyInfo>
	{
	}

	/// <summary>
	/// Reads a possibly qualified name ("proc", "db.proc", "cat.db.proc", parts may be quoted)
	/// from a tokenizer into three slots: catalog, schema, name. Missing leading parts are null.
	/// </summary>
	internal static class SqlTableParser
	{
		/// <summary>Whether an expression is a parameter placeholder.</summary>
		public static bool E(SqlExpression expression) { return SqlValueExpression.IsParameter(expression); }

		public static string[] y(SqlTokenizer tokenizer)
		{
			List<string> parts = new List<string>();
			while (!tokenizer.EOF())
			{
				SqlToken token = tokenizer.NextToken();
				parts.Add(token.Value);
				if (tokenizer.EOF() || !tokenizer.LookaheadToken2().Equals(".")) break;
				tokenizer.NextToken();
			}
			string[] names = new string[3];
			for (int i = 0; i < parts.Count && i < 3; i++)
			{
				names[3 - Math.Min(parts.Count, 3) + i] = parts[parts.Count - Math.Min(parts.Count, 3) + i];
			}
			return names;
		}
	}

	internal partial class PacketParser
	{
		/// <summary>
		/// Payload of COM_STMT_EXECUTE (0x17) for a prepared statement: no cursor, one iteration,
		/// the NULL bitmap, then every parameter sent as a string (type 253) with its text.
		/// </summary>
		public static void WriteExecute(BinaryWriterBase writer, int statementId, QueryParameterCollection parameters, Encoding encoding)
		{
			int count = parameters == null ? 0 : parameters.Size();
			writer.WriteByte(0x17);
			writer.WriteUInt32(statementId);
			writer.WriteByte(0);
			writer.WriteUInt32(1);
			if (count == 0) return;
			byte[] nulls = new byte[(count + 7) / 8];
			for (int i = 0; i < count; i++)
			{
				if (parameters.Get(i).GetValueAsString() == null) nulls[i / 8] |= (byte)(1 << (i % 8));
			}
			writer.WriteBytes(nulls);
			writer.WriteByte(1);
			for (int i = 0; i < count; i++)
			{
				writer.WriteUInt16(253);
			}
			for (int i = 0; i < count; i++)
			{
				string value = parameters.Get(i).GetValueAsString();
				if (value == null) continue;
				byte[] bytes = encoding.GetBytes(value);
				WriteLength(writer, bytes.Length);
				writer.WriteBytes(bytes);
			}
		}

		private static void WriteLength(BinaryWriterBase writer, long value)
		{
			if (value < 251) { writer.WriteByte((int)value); }
			else if (value < 65536) { writer.WriteByte(252); writer.WriteUInt16((int)value); }
			else if (value < 16777216) { writer.WriteByte(253); writer.WriteUInt24((int)value); }
			else { writer.WriteByte(254); writer.WriteInt64(value); }
		}
	}
}

namespace SshTransport
{
	/// <summary>
	/// The SQL the MySQL server evaluates itself, given to the engine as
	/// DbOptions.SQLCapabilityCriteria: "*", every clause, so statements are handed on whole.
	/// </summary>
	internal static class CapabilityCatalog
	{
		public static readonly string aya = "*";
	}
}

namespace SshTransport
{
	internal static class SqlTableQuoting
	{
		/// <summary>
		/// The table's full name with each part quoted: catalog, schema and name joined by '.',
		/// parts that are not set left out, a quote inside a part doubled ("db.proc" gives `db`.`proc`).
		/// </summary>
		public static string GetFullName(this EvdeFen.Sql.SqlTable table, char quote)
		{
			System.Text.StringBuilder text = new System.Text.StringBuilder();
			foreach (string part in new string[] { table.GetCatalog(), table.GetSchema(), table.GetName() })
			{
				if (string.IsNullOrEmpty(part)) continue;
				if (text.Length > 0) text.Append('.');
				string q = quote.ToString();
				text.Append(q).Append(part.Replace(q, q + q)).Append(q);
			}
			return text.ToString();
		}
	}
}

namespace SshTransport
{
	internal static class SqlTokenKinds
	{
		/// <summary>True for a parameter token ('?' or '@name').</summary>
		public static bool IsParameter(this EvdeFen.Sql.SqlToken token)
		{
			return token.Kind == EvdeFen.Sql.TokenKind.Parameter;
		}
	}
}
