using System;
using System.Data;

namespace ODataProvider
{
	internal static partial class ColumnProvider
	{
		/// <summary>The command behaviour as the statement takes it (the CommandBehavior flags).</summary>
		public static int ConvertBehavior(CommandBehavior behavior)
		{
			return (int)behavior;
		}

		/// <summary>The DbType of a .NET type (a parameter's value or a procedure parameter's DATA_TYPE); String when unknown.</summary>
		public static DbType ToDbType(Type type)
		{
			if (type == null) return DbType.String;
			switch (Type.GetTypeCode(type))
			{
				case TypeCode.Boolean: return DbType.Boolean;
				case TypeCode.Byte: return DbType.Byte;
				case TypeCode.SByte: return DbType.SByte;
				case TypeCode.Int16: return DbType.Int16;
				case TypeCode.UInt16: return DbType.UInt16;
				case TypeCode.Int32: return DbType.Int32;
				case TypeCode.UInt32: return DbType.UInt32;
				case TypeCode.Int64: return DbType.Int64;
				case TypeCode.UInt64: return DbType.UInt64;
				case TypeCode.Single: return DbType.Single;
				case TypeCode.Double: return DbType.Double;
				case TypeCode.Decimal: return DbType.Decimal;
				case TypeCode.DateTime: return DbType.DateTime;
			}
			if (type == typeof(byte[])) return DbType.Binary;
			if (type == typeof(Guid)) return DbType.Guid;
			if (type == typeof(TimeSpan)) return DbType.Time;
			if (type == typeof(DateTimeOffset)) return DbType.DateTimeOffset;
			return DbType.String;
		}
	}

	/// <summary>Names the data reader's schema table takes.</summary>
	internal static class TypeMapper
	{
		/// <summary>The schema table's name when the statement reads no table.</summary>
		public const string DefaultAlias = "SchemaTable";
	}

	internal static partial class ConnectionExtensions2
	{
		/// <summary>Takes the public connection's option table into the data connection's settings.</summary>
		public static void a(this SharePointConnection2 connection, StringDictionary<string, object> options)
		{
			foreach (System.Collections.Generic.KeyValuePair<string, object> option in options)
			{
				connection.SetConnectionValue(option.Key, option.Value);
			}
		}
	}
}

namespace ODataProvider
{
	internal static partial class ConnectionExtensions2
	{
		/// <summary>IsProviderCapability under the name the statement operations call it.</summary>
		public static bool NF(this SharePointConnection2 connection, ProviderCapability capability) { return connection.IsProviderCapability(capability); }

		/// <summary>GetDbOptionString under the name the statement operations call it.</summary>
		public static string NU(this SharePointConnection2 connection, EvdeFen.Sql.DbOptions option) { return connection.GetDbOptionString(option); }

		/// <summary>GetBatchKeywords under the name the statement operations call it.</summary>
		public static string[] Nc(this SharePointConnection2 connection, EvdeFen.Sql.SqlStatement statement) { return connection.GetBatchKeywords(statement); }
	}
}

namespace ODataProvider
{
	internal static partial class ColumnProvider
	{
		/// <summary>The parameter a parameter marker of the statement is bound to, by its name; null when none is given.</summary>
		public static EvdeFen.Sql.QueryParameter i(EvdeFen.Sql.QueryParameterCollection parameters, EvdeFen.Sql.SqlValueExpression marker)
		{
			if (parameters == null || marker == null) return null;
			string name = marker.GetParameterName();
			return name != null && parameters.ContainsKey(name) ? parameters.Get(name) : null;
		}

		/// <summary>The parameter of that name, or null.</summary>
		public static EvdeFen.Sql.QueryParameter u(EvdeFen.Sql.QueryParameterCollection parameters, string name)
		{
			return parameters != null && name != null && parameters.ContainsKey(name) ? parameters.Get(name) : null;
		}

		/// <summary>Writes the date and time values of the parameters as text in the source datetime format.</summary>
		public static void b(EvdeFen.Sql.SqlParser statement, EvdeFen.Sql.QueryParameterCollection parameters, string dateTimeFormat)
		{
			if (parameters == null || StringHelper.IsNullOrEmpty(dateTimeFormat)) return;
			foreach (EvdeFen.Sql.QueryParameter parameter in parameters)
				if (parameter.GetOriginalValue() is System.DateTime)
					parameter.SetValue(((System.DateTime)parameter.GetOriginalValue()).ToString(dateTimeFormat, System.Globalization.CultureInfo.InvariantCulture));
		}
	}
}

namespace ODataProvider
{
	internal static partial class ConnectionExtensions2
	{
		/// <summary>The value formats under the connection culture (GetPrimaryCache, as the formula code calls it).</summary>
		public static EvaluationOptions GetPrimaryOptions(this ConnectionBase connection) { return connection.GetPrimaryCache(); }

		/// <summary>The value formats under the invariant culture (GetSecondaryCache, as the formula code calls it).</summary>
		public static EvaluationOptions GetSecondaryOptions(this ConnectionBase connection) { return connection.GetSecondaryCache(); }

		/// <summary>What function resolution is given besides the resolver: the connection.</summary>
		public static object GetFunctionContext(this ConnectionBase connection) { return connection; }
	}

	/// <summary>A function evaluated on the client that is given the formula node and the row before its arguments.</summary>
	internal abstract class ClientSideFunction : EvdeFen.Sql.IFunction
	{
		public abstract string GetName();
		public abstract int GetReturnDataType();
		public abstract int GetMinArgs();
		public abstract int GetMaxArgs();
		public virtual bool IsAggregateFunction() { return false; }
		public virtual bool IsServerSideFunction() { return false; }
		public virtual bool IsEvaluatedOnServer() { return false; }
		public virtual EvdeFen.Sql.IFunctionArg Prepare(EvdeFen.Sql.IFunctionArg[] args) { return null; }
		public abstract object Evaluate(object[] values);
	}

	internal static class ValueListSizeExtensions
	{
		/// <summary>The number of entries.</summary>
		public static int Size<T>(this ValueList<T> list) { return list.Count; }
	}
}
