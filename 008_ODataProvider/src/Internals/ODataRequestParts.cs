using System;
using System.Globalization;
using System.IO;
using EvdeFen.Sql;

namespace ODataProvider
{
	internal static partial class ColumnProvider
	{
		/// <summary>The table of the connection the arguments run on; null (or, strict, an error) when it has none of the name.</summary>
		public static TableInfo Y(CommandArguments args, string table, bool strict)
		{
			IDataConnection connection = (IDataConnection)args.GetContextProperty("connection");
			TableInfo[] tables = connection.GetTables(null, null, table);
			if (tables != null && tables.Length > 0) return tables[0];
			TableInfo[] views = connection.GetViews(null, null, table);
			if (views != null && views.Length > 0) return views[0];
			if (strict) throw new CompileException("SQL Exception", "The table " + table + " does not exist.");
			return null;
		}

		/// <summary>The table of the connection (also among its views when asked); null (or, strict, an error) when it has none of the name.</summary>
		public static TableInfo t(IDataConnection connection, string catalog, string schema, string table, bool strict, bool includeViews)
		{
			TableInfo[] tables = connection.GetTables(catalog, schema, table);
			if ((tables == null || tables.Length == 0) && includeViews) tables = connection.GetViews(catalog, schema, table);
			if (tables != null && tables.Length > 0) return tables[0];
			if (strict) throw new CompileException("SQL Exception", "The table " + table + " does not exist.");
			return null;
		}

		/// <summary>The columns of the table, found by name.</summary>
		public static ColumnResolver Y(IDataConnection connection, string catalog, string schema, string table) { return new ColumnResolver(connection.GetColumns(catalog, schema, table)); }

		/// <summary>The columns of the table of the connection the arguments run on.</summary>
		public static ColumnInfo[] W(CommandArguments args, string catalog, string schema, string table) { return ((IDataConnection)args.GetContextProperty("connection")).GetColumns(catalog, schema, table); }

		/// <summary>The columns of the table of the connection the arguments run on, found by name.</summary>
		public static ColumnResolver B(CommandArguments args, string catalog, string schema, string table) { return new ColumnResolver(W(args, catalog, schema, table)); }

		/// <summary>The columns of the table.</summary>
		public static ColumnInfo[] O(IDataConnection connection, string table) { return connection.GetColumns(null, null, table); }

		/// <summary>The columns of the table, found by name.</summary>
		public static ColumnResolver V(SharePointConnection2 connection, string table) { return new ColumnResolver(connection.GetColumns(null, null, table)); }

		/// <summary>The column of the name; a SQL error when the table has none (the translator then filters here).</summary>
		public static ColumnInfo Z(string name, ColumnResolver columns)
		{
			ColumnInfo column = columns == null ? null : columns.h(name);
			if (column == null) throw new CompileException("SQL Exception", "The column " + name + " does not exist.");
			return column;
		}

		/// <summary>The value the WHERE sets the column to (column = value, through ANDs), or null.</summary>
		public static string te(SqlExpression criteria, string column)
		{
			SqlCondition condition = criteria as SqlCondition;
			if (condition != null)
			{
				if (condition.GetLogicOp() != SqlLogicalOperator.And) return null;
				return te(condition.GetLeft(), column) ?? te(condition.GetRight(), column);
			}
			SqlCriteria comparison = criteria as SqlCriteria;
			if (comparison == null || comparison.GetOperator() != ComparisonType.EQUAL) return null;
			SqlColumn left = comparison.GetLeft() as SqlColumn;
			SqlColumn right = comparison.GetRight() as SqlColumn;
			SqlValueExpression leftValue = comparison.GetLeft() as SqlValueExpression;
			SqlValueExpression rightValue = comparison.GetRight() as SqlValueExpression;
			if (left != null && rightValue != null && string.Equals(left.GetColumnName(), column, StringComparison.OrdinalIgnoreCase)) return rightValue.Evaluate().GetValueAsString();
			if (right != null && leftValue != null && string.Equals(right.GetColumnName(), column, StringComparison.OrdinalIgnoreCase)) return leftValue.Evaluate().GetValueAsString();
			return null;
		}

		/// <summary>The connection's request settings (timeout, proxy) for a connection handed as the engine's.</summary>
		public static void c(BuilderState properties, IDataConnection connection) { c(properties, (SharePointConnection2)connection); }

		/// <summary>Sends the cookie with the request.</summary>
		public static void m(BuilderState requestData, string name, string value) { m(name + "=" + value, requestData); }

		/// <summary>Sends the session cookies with the request.</summary>
		public static void m(string cookies, BuilderState requestData)
		{
			requestData.AddValue("header:name", "Cookie");
			requestData.AddValue("header:value", cookies);
		}
	}

	internal static partial class StringHelper
	{
		/// <summary>Where the request's error message and code stand in a failed response (read by the HTTP operation).</summary>
		public static void jM(BuilderState requestData, string[] messagePaths, string[] codePaths)
		{
			foreach (string path in messagePaths) requestData.AddValue("errormessagepath", path);
			foreach (string path in codePaths) requestData.AddValue("errorcodepath", path);
		}

		/// <summary>The version number of the text; the current one when it is empty or not a number.</summary>
		public static double K(string version, double current)
		{
			double value;
			return double.TryParse(version, NumberStyles.Float, CultureInfo.InvariantCulture, out value) ? value : current;
		}

		/// <summary>The MD5 hash of the bytes (the guid of a response's content).</summary>
		public static byte[] bI(byte[] data) { using (System.Security.Cryptography.MD5 md5 = System.Security.Cryptography.MD5.Create()) return md5.ComputeHash(data); }

		/// <summary>The extension of the file path (".txt"; "" when it has none).</summary>
		public static string h(string path) { return IsNullOrEmpty(path) ? "" : Path.GetExtension(path); }

		/// <summary>Whether the text is a whole number.</summary>
		public static bool Gk(string text)
		{
			long value;
			return long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out value);
		}
	}

	internal static partial class ColumnInfoFactory
	{
		/// <summary>The name of the data type (string, int, datetime ...).</summary>
		public static string K(int dataType) { return TypeNameMapper.P(dataType); }
	}

	internal partial class HttpRequest
	{
		/// <summary>The file the response body is written to (HttpGetCommand's localfile), or null.</summary>
		internal ByteStream ResponseFile;

		public void lW(ByteStream file) { this.ResponseFile = file; }

		/// <summary>How form fields are sent (URL, MULTIPARTFORMDATA, QUERYSTRING).</summary>
		public void lt(string formEncoding) { this.item.PutValue("formencoding", formEncoding); }
	}

	internal partial class CommandArguments
	{
		/// <summary>A stream that writes the file (created or truncated).</summary>
		public ByteStream DC(string path) { return new FileWriteStream(path); }
	}

	internal static partial class ConnectionExtensions2
	{
		/// <summary>The connection's helper (GetConnectionHelper) under the name the OData operations call it.</summary>
		public static ConnectionInfo u(this SharePointConnection2 connection) { return connection.GetConnectionHelper(); }
	}

	internal static class ODataRequestExtensions
	{
		/// <summary>Whether the column at the index is a key.</summary>
		public static bool gi(this ColumnResolver columns, int index) { return columns.e(index).GetIsKey(); }

		/// <summary>An extra property of the column at the index, or null.</summary>
		public static string UC(this ColumnResolver columns, int index, string name) { return columns.e(index).GetExtraInfo(name); }

		/// <summary>The name of the column at the index.</summary>
		public static string i(this ColumnResolver columns, int index) { return columns.e(index).GetColumnName(); }

		/// <summary>The last index of the text, -1 when it does not stand there.</summary>
		public static int u(this CamlStringBuilder builder, string text) { return builder.ToString().LastIndexOf(text, StringComparison.Ordinal); }

		/// <summary>Puts the entry at the index.</summary>
		public static void e<T>(this ValueList<T> list, int index, T item) { list.Insert(index, item); }

		/// <summary>Puts the value under the key (a key read from a key enumerator).</summary>
		public static void s(this NameValueStore store, object key, object value) { store[key.ToString()] = value; }

		/// <summary>Reads up to count bytes; the number read, -1 at the end.</summary>
		public static int Ux(this BinaryStream stream, byte[] buffer, int offset, int count) { return stream.gC(buffer, offset, count); }
	}

	/// <summary>A stream a value is read from (a file or upload handed as a parameter): a() gives all its bytes.</summary>
	internal class SourceStream : ByteStream
	{
		public SourceStream(Stream stream) : base(stream) { }

		public byte[] a()
		{
			MemoryStream copy = new MemoryStream();
			this.stream.CopyTo(copy);
			return copy.ToArray();
		}
	}

	/// <summary>
	/// The temporary tables (name#TEMP) a navigation value may name: this connection keeps none
	/// (no cache database here), so reading one is refused and dropping one does nothing.
	/// </summary>
	internal static class QueryExecutor2
	{
		public static BuilderState[] q(ConnectionInfo connection, string table, string column, string internalColumn, bool all, bool strict)
		{
			throw new ClientException("The temporary table " + table + " is not kept by this connection.");
		}

		public static void r(ConnectionInfo connection, string table) { }
	}
}
