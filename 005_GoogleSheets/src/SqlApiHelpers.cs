/*
 * Static helpers that sit between a parsed SQL statement and an HTTP-backed data connection. They
 * map type names, .NET types, DbType values and numeric data-type codes onto one another, and copy
 * connection properties into an outgoing request Item. They also walk WHERE-clause trees for
 * column criteria and IN lists, bind query parameters to parsed placeholders, look up table and
 * column metadata, and render a table's metadata as an api:script XML document. The only shared
 * state is the static typeMap, filled once by the static constructor; every other method works
 * only on its arguments. Filtering runs through ApplyCriteria, which hands the column side to
 * ApplyColumnInfo and the value side to ApplyValueFilter or ApplyListFilter, calling
 * InvertComparison when the operands are reversed. Metadata lookups all go through GetColumnInfos
 * or ListTableInfo, which throw when nothing matches.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading;

using EvdeFen.Sql;
using StatementType = EvdeFen.Sql.StatementType;

namespace GoogleSheets
{
	internal partial class SqlApiHelpers
	{
		/// <summary>
		/// Maps lower-case type names, both bare and with an "xs:" prefix, to .NET types. Several
		/// aliases share one target: "integer", "int32" and "xs:int" all resolve to int, and "date"
		/// and "datetime" both resolve to DateTime. The map is written only in the static
		/// constructor.
		/// </summary>
		private static Dictionary<string, Type> typeMap;
		/// <summary>
		/// Runs once before the class is first used. The dictionary uses the default ordinal
		/// comparer, so lookups are case-sensitive: "Int" or "XS:INT" would not be found.
		/// </summary>
		static SqlApiHelpers()
		{
			typeMap = new Dictionary<string, Type>();
			typeMap["string"] = typeof(string);
			typeMap["int"] = typeof(int);
			typeMap["int16"] = typeof(int);
			typeMap["xs:int"] = typeof(int);
			typeMap["integer"] = typeof(int);
			typeMap["xs:integer"] = typeof(int);
			typeMap["int32"] = typeof(int);
			typeMap["long"] = typeof(long);
			typeMap["xs:long"] = typeof(long);
			typeMap["int64"] = typeof(long);
			typeMap["bool"] = typeof(bool);
			typeMap["xs:bool"] = typeof(bool);
			typeMap["boolean"] = typeof(bool);
			typeMap["xs:boolean"] = typeof(bool);
			typeMap["datetime"] = typeof(DateTime);
			typeMap["xs:datetime"] = typeof(DateTime);
			typeMap["date"] = typeof(DateTime);
			typeMap["xs:date"] = typeof(DateTime);
			typeMap["decimal"] = typeof(decimal);
			typeMap["xs:decimal"] = typeof(decimal);
			typeMap["numeric"] = typeof(decimal);
			typeMap["xs:numeric"] = typeof(decimal);
			typeMap["time"] = typeof(TimeSpan);
			typeMap["xs:time"] = typeof(TimeSpan);
			typeMap["double"] = typeof(double);
			typeMap["xs:double"] = typeof(double);
			typeMap["object"] = typeof(object);
			typeMap["type"] = typeof(Type);
		}
		/// <summary>
		/// Maps a .NET type to a DbType through its TypeCode. Enums resolve through their
		/// underlying type, so an int-backed enum gives Int32. Nullable&lt;int&gt; and other
		/// structs report TypeCode.Object and give DbType.Object. A null type reports
		/// TypeCode.Empty, and char reports TypeCode.Char; both reach the default branch and throw
		/// SystemException.
		/// </summary>
		public static DbType ToDbType(Type type)
		{
			DbType dbType;
			// TimeSpan has to be tested before the switch. Type.GetTypeCode returns
			// TypeCode.Object for it, so without this check it would come out as DbType.Object
			// instead of DbType.Time.
			bool flag = !(type == typeof(TimeSpan));
			if (!flag)
			{
				dbType = DbType.Time;
			}
			else
			{
				switch (Type.GetTypeCode(type))
				{
					case TypeCode.SByte:
						dbType = DbType.SByte;
						break;
					case TypeCode.UInt16:
						dbType = DbType.UInt16;
						break;
					case TypeCode.UInt32:
						dbType = DbType.UInt32;
						break;
					case TypeCode.UInt64:
						dbType = DbType.UInt64;
						break;
					case TypeCode.Object:
						dbType = DbType.Object;
						break;
					case TypeCode.DBNull:
						dbType = DbType.Object;
						break;
					case TypeCode.Boolean:
						dbType = DbType.Boolean;
						break;
					case TypeCode.Byte:
						dbType = DbType.Byte;
						break;
					case TypeCode.Int16:
						dbType = DbType.Int16;
						break;
					case TypeCode.Int32:
						dbType = DbType.Int32;
						break;
					case TypeCode.Int64:
						dbType = DbType.Int64;
						break;
					case TypeCode.Single:
						dbType = DbType.Single;
						break;
					case TypeCode.Double:
						dbType = DbType.Double;
						break;
					case TypeCode.Decimal:
						dbType = DbType.Decimal;
						break;
					case TypeCode.DateTime:
						dbType = DbType.DateTime;
						break;
					case TypeCode.String:
						dbType = DbType.String;
						break;
					default:
						throw new SystemException(MessageFormatter.Format("Invalid data type", new object[0]));
				}
			}
			return dbType;
		}
		/// <summary>
		/// Turns a DbType back into a short type name. The mapping is lossy: SByte, Int16 and Int32
		/// all give "int", and Byte, UInt16 and UInt32 all give "uint". Every DbType not listed,
		/// including String, Date, Guid and Object, falls through to "string".
		/// </summary>
		public static string DbTypeToName(DbType dbType)
		{
			string name;
			switch (dbType)
			{
				case DbType.SByte:
					name = "int";
					break;
				case DbType.UInt16:
					name = "uint";
					break;
				case DbType.UInt32:
					name = "uint";
					break;
				case DbType.UInt64:
					name = "ulong";
					break;
				case DbType.Boolean:
					name = "boolean";
					break;
				case DbType.Byte:
					name = "uint";
					break;
				case DbType.Int16:
					name = "int";
					break;
				case DbType.Int32:
					name = "int";
					break;
				case DbType.Int64:
					name = "long";
					break;
				case DbType.Single:
					name = "float";
					break;
				case DbType.Double:
					name = "double";
					break;
				case DbType.Decimal:
					name = "decimal";
					break;
				case DbType.DateTime:
					name = "datetime";
					break;
				case DbType.Time:
					name = "time";
					break;
				default:
					name = "string";
					break;
			}
			return name;
		}
		/// <summary>
		/// Returns the enum's underlying integer, so combined flags keep their bits: SingleRow (8)
		/// | CloseConnection (32) gives 40.
		/// </summary>
		public static int CommandBehaviorToInt(CommandBehavior behavior)
		{
			int value = (int)behavior;
			return value;
		}
		/// <summary>
		/// Only "1", "y", "yes" and "true" count as true, compared after trimming and lower-casing,
		/// so " YES " gives true. Null, empty, "0", "no" and any unrecognised text all give false.
		/// </summary>
		public static bool IsTruthy(string value)
		{
			bool c;
			bool flag = value != null && value.Length > 0;
			if (!flag)
			{
				c = false;
			}
			else
			{
				value = value.Trim().ToLower();
				// The flag is false when the value matched one of the true spellings. The next
				// test separates the false spellings, but both of its branches return false.
				flag = (!value.Equals("1") && !value.Equals("y") && !value.Equals("yes") && !value.Equals("true"));
				if (!flag)
				{
					c = true;
				}
				else
				{
					flag = (!value.Equals("0") && !value.Equals("n") && !value.Equals("no") && !value.Equals("false"));
					if (!flag)
					{
						c = false;
					}
					else
					{
						c = false;
					}
				}
			}
			return c;
		}
		/// <summary>
		/// Builds an ObjectMap from the records that ConnectionInfoParser yields for the input. A
		/// record whose N is null is skipped. The first record for a given N wins and later
		/// duplicates are ignored. A null m is stored as "", so every stored value is non-null.
		/// </summary>
		public static ObjectMap ParseKeyValues(string input)
		{
			ObjectMap map = new ObjectMap();
			ConnectionInfoParser parser = new ConnectionInfoParser(input);
			LicenseRecord row;
			while ((row = parser.F()) != null)
			{
				bool flag = row.N == null || map.ContainsKey(row.N);
				if (!flag)
				{
					map.p(row.N, (row.m == null) ? "" : row.m);
				}
			}
			return map;
		}
		/// <summary>
		/// Copies the connection's settings into a request Item, mostly renaming keys along the
		/// way; for example FirewallServer becomes firewall_server and Timeout becomes timeout.
		/// Each optional property is guarded by ErrorContext.fY on its value and is copied only
		/// when that test is false. The order matters in two places: "usehttpkeepalive" is written
		/// first as "true" and written again near the end when UseHTTPKeepAlive is set, and
		/// SSLServerCert is written under the same "SSLCert" key right after SSLCert.
		/// </summary>
		public static void CopyConnectionSettings(Item request, IDataConnection connection)
		{
			request.AddEntry("usehttpkeepalive", "true");
			request.AddEntry("connectionid", connection.GetConnectionProperty("_userconnection"));
			bool flag = connection is ConnectionHandle;
			if (flag)
			{
				// Only a ConnectionHandle supplies a pool key; other IDataConnection
				// implementations get no connectionpoolkey entry.
				request.AddEntry("connectionpoolkey", ((ConnectionHandle)connection).qq());
			}
			flag = (connection.GetDbOption(DbOptions.HttpInBufferSize) != null);
			if (flag)
			{
				// The option is cast to int, so it must hold a boxed int. The cast throws
				// InvalidCastException if it holds any other type.
				request.AddEntry("HttpInBufferSize", string.Concat((int)connection.GetDbOption(DbOptions.HttpInBufferSize)));
			}
			// PageSize is copied from the connection only when the request's own PageSize fails
			// the fY test, so a page size already placed on the request takes precedence over the
			// connection setting.
			flag = (ErrorContext.fY(request.GetEntry("PageSize")) && !ErrorContext.fY(connection.GetConnectionProperty("PageSize")));
			if (flag)
			{
				request.AddEntry("PageSize", connection.GetConnectionProperty("PageSize"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("SSLCert")));
			if (flag)
			{
				request.AddEntry("SSLCert", connection.GetConnectionProperty("SSLCert"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("SSLServerCert")));
			if (flag)
			{
				request.AddEntry("SSLCert", connection.GetConnectionProperty("SSLServerCert"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("Logfile")));
			if (flag)
			{
				request.AddEntry("Logfile", connection.GetConnectionProperty("Logfile"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("Verbosity")));
			if (flag)
			{
				request.AddEntry("Verbosity", connection.GetConnectionProperty("Verbosity"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("FirewallServer")));
			if (flag)
			{
				request.AddEntry("firewall_server", connection.GetConnectionProperty("FirewallServer"));
			}
			string connectionProperty = connection.GetConnectionProperty("FirewallType");
			// The firewall type is upper-cased before it is stored, and a value of "none" in any
			// case is left out entirely.
			flag = (!ErrorContext.fY(connectionProperty) && !connectionProperty.ToUpper().Equals("NONE"));
			if (flag)
			{
				request.AddEntry("firewall_type", connectionProperty.ToUpper());
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("FirewallUser")));
			if (flag)
			{
				request.AddEntry("firewall_user", connection.GetConnectionProperty("FirewallUser"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("FirewallPassword")));
			if (flag)
			{
				request.AddEntry("firewall_password", connection.GetConnectionProperty("FirewallPassword"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("FirewallPort")));
			if (flag)
			{
				request.AddEntry("firewall_port", connection.GetConnectionProperty("FirewallPort"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ProxyAutoDetect")));
			if (flag)
			{
				// ProxyAutoDetect and ProxyAuthScheme are upper-cased before they are stored. The
				// other proxy values pass through as given.
				request.AddEntry("proxy_auto", connection.GetConnectionProperty("ProxyAutoDetect").ToUpper());
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ProxyAuthScheme")));
			if (flag)
			{
				request.AddEntry("proxy_authscheme", connection.GetConnectionProperty("ProxyAuthScheme").ToUpper());
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ProxySSLType")));
			if (flag)
			{
				request.AddEntry("proxy_ssltype", connection.GetConnectionProperty("ProxySSLType"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ProxyServer")));
			if (flag)
			{
				request.AddEntry("proxy_server", connection.GetConnectionProperty("ProxyServer"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ProxyUser")));
			if (flag)
			{
				request.AddEntry("proxy_user", connection.GetConnectionProperty("ProxyUser"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ProxyPassword")));
			if (flag)
			{
				request.AddEntry("proxy_password", connection.GetConnectionProperty("ProxyPassword"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ProxyPort")));
			if (flag)
			{
				request.AddEntry("proxy_port", connection.GetConnectionProperty("ProxyPort"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ProxyExceptions")));
			if (flag)
			{
				request.AddEntry("proxy_exceptions", connection.GetConnectionProperty("ProxyExceptions"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("Timeout")));
			if (flag)
			{
				request.AddEntry("timeout", connection.GetConnectionProperty("Timeout"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("HTTPTestFile")));
			if (flag)
			{
				request.AddEntry("__httptestfile", connection.GetConnectionProperty("HTTPTestFile"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("GenerateHTTPTestFile")));
			if (flag)
			{
				request.AddEntry("__genhttptestfile", connection.GetConnectionProperty("GenerateHTTPTestFile"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("GenerateHTTPTestFileParams")));
			if (flag)
			{
				request.AddEntry("__genhttptestfileparams", connection.GetConnectionProperty("GenerateHTTPTestFileParams"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("UseHTTPLight")));
			if (flag)
			{
				request.AddEntry("UsePlatformHTTP", connection.GetConnectionProperty("UseHTTPLight"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("UseManagedSecurityAPI")));
			if (flag)
			{
				request.AddEntry("usemanagedsecurityapi", connection.GetConnectionProperty("UseManagedSecurityAPI"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("UseInternalSecurityAPI")));
			if (flag)
			{
				request.AddEntry("useinternalsecurityapi", connection.GetConnectionProperty("UseInternalSecurityAPI"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("UseHTTPKeepAlive")));
			if (flag)
			{
				request.AddEntry("usehttpkeepalive", connection.GetConnectionProperty("UseHTTPKeepAlive"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("RecordToFile")));
			if (flag)
			{
				request.AddEntry("recordtofile", connection.GetConnectionProperty("RecordToFile"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("kerberosspn")));
			if (flag)
			{
				request.AddEntry("kerberosspn", connection.GetConnectionProperty("kerberosspn"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("kerberostoken")));
			if (flag)
			{
				request.AddEntry("kerberostoken", connection.GetConnectionProperty("kerberostoken"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("kerberoskeytabfile")));
			if (flag)
			{
				request.AddEntry("kerberoskeytabfile", connection.GetConnectionProperty("kerberoskeytabfile"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("KerberosKDC")));
			if (flag)
			{
				request.AddEntry("KerberosKDC", connection.GetConnectionProperty("KerberosKDC"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("KerberosRealm")));
			if (flag)
			{
				request.AddEntry("KerberosRealm", connection.GetConnectionProperty("KerberosRealm"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("OAuthTokenLeaseTime")));
			if (flag)
			{
				request.AddEntry("OAuthTokenLeaseTime", connection.GetConnectionProperty("OAuthTokenLeaseTime"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("webservertimeout")));
			if (flag)
			{
				request.AddEntry("webservertimeout", connection.GetConnectionProperty("webservertimeout"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("SSLClientCertType")));
			if (flag)
			{
				request.AddEntry("SSLClientCertType", connection.GetConnectionProperty("SSLClientCertType"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("SSLClientCert")));
			if (flag)
			{
				request.AddEntry("SSLClientCert", connection.GetConnectionProperty("SSLClientCert"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("SSLClientCertPassword")));
			if (flag)
			{
				request.AddEntry("SSLClientCertPassword", connection.GetConnectionProperty("SSLClientCertPassword"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("SSLClientCertSubject")));
			if (flag)
			{
				request.AddEntry("SSLClientCertSubject", connection.GetConnectionProperty("SSLClientCertSubject"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("SupportEnhancedSQL")));
			if (flag)
			{
				request.AddEntry("SupportEnhancedSQL", connection.GetConnectionProperty("SupportEnhancedSQL"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ReturnCatalog")));
			if (flag)
			{
				request.AddEntry("ReturnCatalog", connection.GetConnectionProperty("ReturnCatalog"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("ReturnSchema")));
			if (flag)
			{
				request.AddEntry("ReturnSchema", connection.GetConnectionProperty("ReturnSchema"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("cookies")));
			if (flag)
			{
				// Cookies are not copied as one entry. ApplyCookies splits them into indexed
				// cookiename and cookievalue list entries on the same request.
				SqlApiHelpers.ApplyCookies(connection.GetConnectionProperty("cookies"), request);
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("OEMOAuthSuccess")));
			if (flag)
			{
				request.AddEntry("OEMOAuthSuccess", connection.GetConnectionProperty("OEMOAuthSuccess"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("OEMOAuthFailure")));
			if (flag)
			{
				request.AddEntry("OEMOAuthFailure", connection.GetConnectionProperty("OEMOAuthFailure"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("UserAgent")));
			if (flag)
			{
				request.AddEntry("UserAgent", connection.GetConnectionProperty("UserAgent"));
			}
			ExpressionList<string> propertyNames = connection.ListConnectionPropertyNames();
			// Scans every connection property name for ones beginning with lower-case "intconfig".
			// StartsWith is culture-sensitive and case-sensitive here, so "IntConfigX" does not
			// match.
			using (ItemEnumerator<string> enumerator = propertyNames.CreateEnumerator())
			{
				string text;
				while (enumerator.MoveNext())
				{
					text = enumerator.Current;
					flag = text.StartsWith("intconfig");
					if (flag)
					{
						// The prefix removed has the same nine-character length as "intconfig". A
						// property "intconfigfoo" with value "1" therefore becomes an
						// "internalconfig#" entry holding "foo=1".
						string propertyName = StringHelper.SubstringFrom(text, "IntConfig".Length);
						string connectionProperty2 = connection.GetConnectionProperty(text);
						flag = (!ErrorContext.fY(propertyName) && !ErrorContext.fY(connectionProperty2));
						if (flag)
						{
							request.AddEntry("internalconfig#", propertyName + "=" + connectionProperty2);
						}
						else
						{
							// An internal config property with an empty suffix or an empty value
							// stops the whole copy with ApiException. Entries already written to
							// the request stay there.
							throw new ApiException("Connection Exception", "Internal config name and value cannot be empty.");
						}
					}
				}
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("RetryStatusCodes")));
			if (flag)
			{
				request.AddEntry("RetryStatusCodes", connection.GetConnectionProperty("RetryStatusCodes"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("PlatformErrors")));
			if (flag)
			{
				request.AddEntry("PlatformErrors", connection.GetConnectionProperty("PlatformErrors"));
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("customheaders")));
			if (flag)
			{
				// The header text first passes through ErrorContext.aS with the four-character
				// text \r\n and a newline, and the result is split by ErrorContext.KK on '\n'.
				// Each piece is then treated as one "Name: value" header.
				string[] array = ErrorContext.KK(ErrorContext.aS(connection.GetConnectionProperty("customheaders"), "\\r\\n", "\n"), '\n');
				int num;
				for (int i = 0; i < array.Length; i = num + 1)
				{
					array[i] = array[i].Replace("\r", "");
					int num2 = array[i].IndexOf(':');
					// A header needs a colon after at least one character and at least one
					// character after the colon. ":x", "X-A:" and lines without a colon are
					// skipped silently.
					flag = (num2 > 0 && array[i].Length > num2 + 1);
					if (flag)
					{
						request.AddEntry("header:name#", array[i].Substring(0, num2));
						flag = (array[i][num2 + 1] == ' ');
						if (flag)
						{
							// One space directly after the colon is skipped, so "X-A: b" gives the
							// value "b". A second space would be kept as part of the value.
							num2++;
						}
						request.AddEntry("header:value#", array[i].Substring(num2 + 1));
					}
					num = i;
				}
			}
			flag = (!ErrorContext.fY(connection.GetConnectionProperty("customurlparams")));
			if (flag)
			{
				request.AddEntry("customurlparams", connection.GetConnectionProperty("customurlparams"));
			}
			TextBuilder builder = new TextBuilder();
			// The names from ProviderSettings.GetSecretPropertyNames are joined with commas, using
			// builder.K() to decide whether a separator is needed. The sensitiveurlparams entry is
			// added even when no names are returned.
			string[] array2 = ProviderSettings.GetSecretPropertyNames();
			for (int j = 0; j < array2.Length; j++)
			{
				string text;
				text = array2[j];
				flag = (builder.K() > 0);
				if (flag)
				{
					builder.Append(",");
				}
				builder.Append(text);
			}
			request.AddEntry("sensitiveurlparams", builder.ToString());
		}
		/// <summary>
		/// Parses a cookie string into indexed request entries. Each piece from ErrorContext.KK on
		/// ';' is trimmed, and a piece without '=' is skipped. For the pieces "a=1", "b=" and "c",
		/// this gives a with "1" at position 0 and b with "" at position 1, and c is dropped.
		/// Because the piece index is passed through, a skipped piece leaves an unused position.
		/// </summary>
		public static void ApplyCookies(string cookies, Item request)
		{
			string[] array = ErrorContext.KK(cookies, ';');
			for (int i = 0; i < array.Length; i++)
			{
				string text = array[i].Trim();
				bool flag = text.IndexOf('=') > -1;
				if (flag)
				{
					// The name is taken up to the first '=', so "k=a=b" gives the name "k" and the
					// value "a=b".
					string propertyName = StringHelper.Substring(text, 0, text.IndexOf('='));
					string propertyValue = "";
					flag = (text.IndexOf('=') < text.Length - 1);
					if (flag)
					{
						propertyValue = StringHelper.SubstringFrom(text, text.IndexOf('=') + 1);
					}
					SqlApiHelpers.SetCookie(request, propertyName, propertyValue, i);
				}
			}
		}
		/// <summary>
		/// A non-negative index writes into a fixed list position through SetListEntry. A negative
		/// index appends through the "#"-suffixed keys instead. ApplyCookies always passes the loop
		/// index, which is never negative, so from there only the first branch runs.
		/// </summary>
		private static void SetCookie(Item request, string name, string value, int index)
		{
			bool flag = index > -1;
			if (flag)
			{
				request.SetListEntry("cookiename", name, index);
				request.SetListEntry("cookievalue", value, index);
			}
			else
			{
				request.AddEntry("cookiename#", name);
				request.AddEntry("cookievalue#", value);
			}
		}
		/// <summary>
		/// Returns every right-hand side compared against columnName anywhere in the condition
		/// tree. It returns null for a null condition and a possibly empty array otherwise.
		/// Starting from the condition, the loop draws expressions from the pending list with y(0).
		/// An SqlCondition adds both its children to the list, an SqlCriteria whose left side is a
		/// SqlGeneralColumn equal to columnName contributes its right side, and any other
		/// expression is dropped.
		/// </summary>
		internal static SqlExpression[] CollectMatchingValues(SqlConditionNode condition, string columnName)
		{
			if (condition == null)
			{
				return null;
			}
			GrowableList<SqlExpression> pending = new GrowableList<SqlExpression>();
			pending.Add(condition);
			ExpressionList<SqlExpression> values = new ExpressionList<SqlExpression>();
			while (pending.m() > 0)
			{
				SqlExpression sqlExpression = pending.y(0);
				bool flag = sqlExpression is SqlCriteria;
				if (flag)
				{
					SqlCriteria sqlCriteria = (SqlCriteria)sqlExpression;
					// Only criteria with the column on the left are matched. "5 = col" is not
					// collected, and neither is a criterion whose left side is any other kind of
					// SqlColumn.
					flag = (sqlCriteria.GetLeft() is SqlGeneralColumn && ((SqlColumn)sqlCriteria.GetLeft()).Equals(columnName));
					if (flag)
					{
						values.Add(sqlCriteria.GetRight());
					}
				}
				else
				{
					flag = (sqlExpression is SqlCondition);
					if (flag)
					{
						SqlCondition sqlCondition = (SqlCondition)sqlExpression;
						pending.Add(sqlCondition.GetLeft());
						pending.Add(sqlCondition.GetRight());
					}
				}
			}
			return values.ToArray();
		}
		/// <summary>
		/// Uses the same tree walk as CollectMatchingValues but stops at the first match and
		/// returns its right-hand side, or null when there is none. With likeOnly set, only
		/// criteria whose operator is LIKE count, so "name = 'x'" is passed over while "name LIKE
		/// 'x%'" is returned.
		/// </summary>
		public static SqlExpression FindMatchingCriteriaValue(SqlConditionNode condition, string columnName, bool likeOnly)
		{
			if (condition == null)
			{
				return null;
			}
			GrowableList<SqlExpression> pending = new GrowableList<SqlExpression>();
			pending.Add(condition);
			while (pending.m() > 0)
			{
				SqlExpression sqlExpression = pending.y(0);
				bool flag = sqlExpression is SqlCriteria;
				if (flag)
				{
					SqlCriteria sqlCriteria = (SqlCriteria)sqlExpression;
					flag = (sqlCriteria.GetLeft() is SqlGeneralColumn && ((SqlColumn)sqlCriteria.GetLeft()).Equals(columnName) && (!likeOnly || sqlCriteria.GetOperator() == ComparisonType.LIKE));
					if (flag)
					{
						return sqlCriteria.GetRight();
					}
				}
				else
				{
					flag = (sqlExpression is SqlCondition);
					if (flag)
					{
						SqlCondition sqlCondition = (SqlCondition)sqlExpression;
						pending.Add(sqlCondition.GetLeft());
						pending.Add(sqlCondition.GetRight());
					}
				}
			}
			return null;
		}
		/// <summary>
		/// Finds the parameter whose name matches the placeholder's name, ignoring a leading '@' on
		/// the placeholder only. The '@' is dropped only when the name has more than one character,
		/// so a bare "@" is compared as is. The comparison is done by ErrorContext.u, starting at
		/// offset 1 or 0 in the placeholder name and at offset 0 in the parameter name. Returns
		/// null when nothing matches.
		/// </summary>
		public static QueryParameter FindParameter(QueryParameterCollection parameters, SqlValueExpression expression)
		{
			int num = parameters.Size();
			for (int i = 0; i < num; i++)
			{
				QueryParameter queryParameter = parameters.Get(i);
				string parameterName = expression.GetParameterName();
				bool flag = parameterName.Length > 1 && '@' == parameterName[0];
				QueryParameter result;
				if (flag)
				{
					flag = ErrorContext.u(parameterName, 1, queryParameter.GetName(), 0);
					if (flag)
					{
						result = queryParameter;
						return result;
					}
				}
				else
				{
					flag = ErrorContext.u(parameterName, 0, queryParameter.GetName(), 0);
					if (flag)
					{
						result = queryParameter;
						return result;
					}
				}
			}
			return null;
		}
		/// <summary>
		/// Gives each placeholder in the parsed statement its value, wrapped as a SqlValue built
		/// from the parameter's data type, its original value and valueFormat. Nothing happens when
		/// the parser, its statement or the statement's parameter list is null. Any placeholder
		/// without a matching parameter stops binding with ApiException "Unable to bind the
		/// parameter", and placeholders bound before it keep their new values.
		/// </summary>
		public static void BindStatementParameters(SqlParser parser, QueryParameterCollection parameters, string valueFormat)
		{
			bool flag = parser != null && parser.GetStatement() != null;
			if (flag)
			{
				SqlCollection<SqlValueExpression> parameterList = parser.GetStatement().GetParameterList();
				flag = (parameterList != null);
				if (flag)
				{
					// CALL and EXEC statements bind by position. The nth placeholder takes the nth
					// parameter, so three placeholders with two parameters throw on the third, and
					// surplus parameters are ignored. Every other statement binds by name below.
					flag = (parser.GetCallable() != null || parser.GetExec() != null);
					if (flag)
					{
						int num = 0;
						using (SqlCollectionEnum<SqlValueExpression> enumerator = parameterList.GetEnumerator())
						{
							while (enumerator.MoveNext())
							{
								SqlValueExpression current = enumerator.Current;
								QueryParameter queryParameter = SqlApiHelpers.GetParameterAt(parameters, num);
								flag = (queryParameter == null);
								if (flag)
								{
									string source = "EvdeFenStatement";
									string format = "Unable to bind the parameter: {0}.";
									object[] array = new object[1];
									array[0] = current.GetParameterName();
									throw new ApiException(source, MessageFormatter.Format(format, array));
								}
								current.UpdateValue(new SqlValue(queryParameter.GetDataType(), queryParameter.GetOriginalValue(), valueFormat));
								num++;
							}
							// The return keeps the positional path from falling through into the
							// by-name binding loop that follows.
							return;
						}
					}
					using (SqlCollectionEnum<SqlValueExpression> enumerator = parameterList.GetEnumerator())
					{
						while (enumerator.MoveNext())
						{
							SqlValueExpression current = enumerator.Current;
							// FindParameterByName tolerates a leading '@' on either side, so a
							// placeholder "@id" binds to a parameter named "id" and a placeholder
							// "id" binds to a parameter named "@id".
							QueryParameter queryParameter = SqlApiHelpers.FindParameterByName(parameters, current.GetParameterName());
							flag = (queryParameter == null);
							if (flag)
							{
								string source = "EvdeFenStatement";
								string format = "Unable to bind the parameter: {0}.";
								object[] array = new object[1];
								array[0] = current.GetParameterName();
								throw new ApiException(source, MessageFormatter.Format(format, array));
							}
							current.UpdateValue(new SqlValue(queryParameter.GetDataType(), queryParameter.GetOriginalValue(), valueFormat));
						}
					}
				}
			}
		}
		/// <summary>
		/// RowCountResultSet is asked through its own af() member. Every other result set answers
		/// through IResultSet.GetRowsAffected.
		/// </summary>
		public static long GetRowsAffected(IResultSet resultSet)
		{
			bool flag = resultSet is RowCountResultSet;
			long result;
			if (flag)
			{
				result = ((RowCountResultSet)resultSet).af();
			}
			else
			{
				result = resultSet.GetRowsAffected();
			}
			return result;
		}
		/// <summary>
		/// Logs one page's outcome through connection.xa at level 2, for example "Page successful:
		/// 25 results (130 ms). NextPage: [abc]." The elapsed time is CurrentMillis minus
		/// startTime, so startTime must come from ArrayHelpers.CurrentMillis as well. The NextPage
		/// part is left out when nextPage is null.
		/// </summary>
		public static void LogPageResult(ConnectionHandle connection, string nextPage, long resultCount, long startTime)
		{
			TextBuilder builder = new TextBuilder();
			builder.Append(StringFormatter.Format("Page successful: {0} results ({1} ms).", new object[]
			{
				resultCount,
				ArrayHelpers.CurrentMillis() - startTime
			}));
			bool flag = nextPage != null;
			if (flag)
			{
				builder.Append(" ").Append(StringFormatter.Format("NextPage: [{0}].", new object[]
				{
					nextPage
				}));
			}
			connection.xa(builder.ToString(), 2);
		}
		/// <summary>
		/// Logs a finished query through connection.xa at level 1, quoting the original SQL text. A
		/// " Mode: [Schema Only]." note is added when ExecutionModes.A accepts the mode.
		/// </summary>
		public static void LogQueryExecution(ConnectionHandle connection, SqlParser parser, int mode, long resultCount, long startTime)
		{
			TextBuilder builder = new TextBuilder();
			builder.Append(StringFormatter.Format("Executed query: [{0}].", new object[]
			{
				parser.GetOriginal()
			}));
			bool flag = ExecutionModes.A(mode);
			if (flag)
			{
				builder.Append(" ").Append(StringFormatter.Format("Mode: [Schema Only].", new object[0]));
			}
			bool flag2 = parser.GetSelect() != null;
			// A result count appears only for SELECT statements with a non-negative count. A
			// SELECT reporting -1, and every non-SELECT statement, logs only the elapsed time.
			flag = (flag2 && resultCount >= 0L);
			if (flag)
			{
				builder.Append(" ").Append(StringFormatter.Format("Success: {0} results ({1} ms).", new object[]
				{
					resultCount,
					ArrayHelpers.CurrentMillis() - startTime
				}));
			}
			else
			{
				builder.Append(" ").Append(StringFormatter.Format("Success: ({0} ms).", new object[]
				{
					ArrayHelpers.CurrentMillis() - startTime
				}));
			}
			connection.xa(builder.ToString(), 1);
		}
		public static QueryParameter FindParameterByName(QueryParameterCollection parameters, string name)
		{
			int i = 0;
			QueryParameter result;
			while (i < parameters.Size())
			{
				QueryParameter queryParameter = parameters.Get(i);
				if (queryParameter != null)
				{
					int num = name.StartsWith("@") ? 1 : 0;
					string parameterName = queryParameter.GetName();
					int num2 = parameterName.StartsWith("@") ? 1 : 0;
					if (ErrorContext.u(name, num, parameterName, num2))
					{
						result = queryParameter;
						return result;
					}
				}
				i++;
			}
			result = null;
			return result;
		}
		/// <summary>
		/// Returns null instead of throwing when the collection is null or the index is at or past
		/// its size. BindStatementParameters relies on this null to report an unbound placeholder.
		/// </summary>
		public static QueryParameter GetParameterAt(QueryParameterCollection parameters, int index)
		{
			QueryParameter result;
			if (parameters != null && index < parameters.Size())
			{
				result = parameters.Get(index);
			}
			else
			{
				result = null;
			}
			return result;
		}
		/// <summary>
		/// Adds up the UTF-16 code units of the string and returns the total as decimal text, so
		/// "ab" gives 97 + 98 = "195". The sum is held in a long, so long strings cannot overflow
		/// it in practice.
		/// </summary>
		public static string ComputeCharSum(string value)
		{
			long num = 0L;
			int i = 0;
			while (i < value.Length)
			{
				char c = value[i];
				num += (long)((int)c);
				i++;
			}
			return num.ToString();
		}
		/// <summary>
		/// Builds a column name for a formula column from the function name and its arguments. When
		/// the text grows past 15 characters, it is replaced by "rsbexpr" followed by
		/// ComputeCharSum of that text. A 20-character name whose code units add up to 1800
		/// therefore becomes "rsbexpr1800".
		/// </summary>
		public static string GetFormulaColumnName(SqlFormulaColumn column)
		{
			TextBuilder builder = new TextBuilder();
			SqlApiHelpers.AppendFormulaParts(column, builder);
			string text = builder.ToString();
			bool flag = text.Length > 15;
			if (flag)
			{
				text = "rsbexpr" + SqlApiHelpers.ComputeCharSum(text);
			}
			return text;
		}
		/// <summary>
		/// Appends the formula's function name, then one "_"-prefixed part for each argument, in
		/// order. A nested formula recurses into the same builder, so its name and arguments are
		/// flattened inline. Before the function name, an underscore is added when builder.K() is
		/// above zero, which separates a nested formula from what came before it.
		/// </summary>
		private static void AppendFormulaParts(SqlFormulaColumn column, TextBuilder builder)
		{
			bool flag = builder.K() > 0;
			if (flag)
			{
				builder.Append("_");
			}
			builder.Append(column.GetColumnName());
			using (SqlCollectionEnum<SqlExpression> enumerator = column.GetParameters().GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					SqlExpression current = enumerator.Current;
					flag = (current is SqlFormulaColumn);
					if (flag)
					{
						SqlApiHelpers.AppendFormulaParts((SqlFormulaColumn)current, builder);
					}
					else
					{
						// Wildcard arguments such as COUNT(*) add nothing to the name.
						bool flag2 = current is SqlWildcardColumn;
						flag = !flag2;
						if (flag)
						{
							string text = "";
							flag = (current is SqlColumn);
							if (flag)
							{
								text = ((SqlColumn)current).GetColumnName();
							}
							else
							{
								// Any other argument is evaluated to text. If evaluation throws,
								// the exception is swallowed and the text stays "", so an
								// underscore is still appended after the normalised empty text.
								try
								{
									text = current.Evaluate().GetValueAsString("");
								}
								catch (Exception)
								{
								}
							}
							builder.Append("_" + SqlApiHelpers.NormalizeName(text));
						}
					}
				}
			}
		}
		/// <summary>
		/// Passes the name through ErrorContext.fH. BuildApiScript uses the same call for its
		/// escaped table and column names.
		/// </summary>
		private static string NormalizeName(string name)
		{
			return ErrorContext.fH(name);
		}
		/// <summary>
		/// True only for boxed numeric primitives: sbyte, byte, short, ushort, int, uint, long,
		/// ulong, float, double and decimal. Null, char, bool and numeric strings such as "5" give
		/// false.
		/// </summary>
		public static bool IsNumeric(object value)
		{
			bool result = value is sbyte || value is byte || value is short || value is ushort || value is int || value is uint || value is long || value is ulong || value is float || value is double || value is decimal;
			return result;
		}
		/// <summary>
		/// Parses with int.Parse, which uses the current culture. Every failure is rethrown as
		/// ApiException with the original exception as its inner cause, including null input,
		/// non-numeric text and overflow such as "2147483648".
		/// </summary>
		public static int ParseInt(string value)
		{
			int result;
			try
			{
				result = int.Parse(value);
			}
			catch (Exception ex)
			{
				string source = "mirorel:parseint";
				string format = "The value {0} is not a valid integer.";
				object[] array = new object[1];
				array[0] = value;
				throw new ApiException(source, MessageFormatter.Format(format, array), ex);
			}
			return result;
		}
		/// <summary>
		/// Groups numeric data-type codes into SqlValue categories. Code 3 gives BOOLEAN; codes 2,
		/// 7, 8, 10, 11, 12 and 15 give NUMBER; codes 5, 6 and 17 give DATETIME. Codes 1, 13 and
		/// 16, like every other code, give STRING. ToDbTypeFromCode and MapTypeCategory use the
		/// same code groups.
		/// </summary>
		public static SqlValueType ToSqlValueType(int dataType)
		{
			SqlValueType result;
			switch (dataType)
			{
				case 3:
				{
					result = SqlValueType.BOOLEAN;
					break;
				}
				case 2:
				case 7:
				case 8:
				case 10:
				case 11:
				case 12:
				case 15:
				{
					result = SqlValueType.NUMBER;
					break;
				}
				case 5:
				case 6:
				case 17:
				{
					result = SqlValueType.DATETIME;
					break;
				}
				case 1:
				case 13:
				case 16:
				{
					result = SqlValueType.STRING;
					break;
				}
				default:
				{
					result = SqlValueType.STRING;
					break;
				}
			}
			return result;
		}
		/// <summary>
		/// Drops from the SELECT list every column whose name matches, ignoring case, a column in
		/// the given set. For SELECT a, b, c with a set holding "B", the result selects a and c.
		/// The original query object is returned unchanged when the set is null, when there is no
		/// SELECT or it is SELECT *, or when no column was removed.
		/// </summary>
		public static SQLQuery ExcludeDuplicateColumns(SQLQuery query, ColumnSet columns)
		{
			bool flag = columns != null;
			SQLQuery result;
			if (flag)
			{
				SqlParser parser = query.GetQuery();
				flag = (parser.GetSelect() != null && !parser.GetSelect().IsAsteriskQuery() && parser.GetSelect().GetColumns() != null);
				if (flag)
				{
					SqlCollection<SqlColumn> selectColumns = parser.GetSelect().GetColumns();
					SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
					bool flag2 = false;
					using (SqlCollectionEnum<SqlColumn> enumerator = selectColumns.GetEnumerator())
					{
						while (enumerator.MoveNext())
						{
							SqlColumn current = enumerator.Current;
							flag2 = false;
							int num = 0;
							while (num < columns.Count())
							{
								flag = ErrorContext.EqualsIC(columns.GetColumn(num).GetColumnName(), current.GetColumnName());
								if (flag)
								{
									flag2 = true;
									break;
								}
								num++;
							}
							flag = !flag2;
							if (flag)
							{
								sqlCollection.Add(current);
							}
						}
					}
					flag = (selectColumns.Size() != sqlCollection.Size());
					if (flag)
					{
						// The changed column list is applied to the object returned by
						// parser.Clone(), not to parser itself. The new SQLQuery carries over the
						// command type, query id, batch id, prepared result and settings of the
						// old one.
						SqlParser sqlParser = (SqlParser)parser.Clone();
						sqlParser.GetSelect().SetColumns(sqlCollection);
						SQLQuery sQLQuery = new SQLQuery(sqlParser, query.GetCommandType(), query.GetQueryId(), query.GetBatchId());
						sQLQuery.SetPrepared(query.GetPreparedResult());
						sQLQuery.SetSettings(query.GetSettings());
						result = sQLQuery;
						return result;
					}
				}
			}
			result = query;
			return result;
		}
		/// <summary>
		/// Maps numeric data-type codes to DbType values. Unlike ToSqlValueType, it separates code
		/// 5 (Date), 6 (DateTime) and 17 (Time), splits the numeric codes into Decimal, Double,
		/// Int16, Int32 and Int64, and sends code 13 to Object. Codes 2 and 10 both give Int16.
		/// Every unlisted code gives String.
		/// </summary>
		public static DbType ToDbTypeFromCode(int dataType)
		{
			DbType result;
			switch (dataType)
			{
				case 3:
				{
					result = DbType.Boolean;
					break;
				}
				case 7:
				{
					result = DbType.Decimal;
					break;
				}
				case 8:
				case 15:
				{
					result = DbType.Double;
					break;
				}
				case 2:
				case 10:
				{
					result = DbType.Int16;
					break;
				}
				case 11:
				{
					result = DbType.Int32;
					break;
				}
				case 12:
				{
					result = DbType.Int64;
					break;
				}
				case 5:
				{
					result = DbType.Date;
					break;
				}
				case 6:
				{
					result = DbType.DateTime;
					break;
				}
				case 17:
				{
					result = DbType.Time;
					break;
				}
				case 13:
				{
					result = DbType.Object;
					break;
				}
				default:
				{
					result = DbType.String;
					break;
				}
			}
			return result;
		}
		/// <summary>
		/// Looks up columns on the request's connection with no catalog or schema given.
		/// </summary>
		public static ColumnInfo[] ListColumnsForTable(IRequestContext context, string table)
		{
			ColumnInfo[] result = SqlApiHelpers.ListColumnsFromContext(context, null, null, table);
			return result;
		}
		/// <summary>
		/// The request's "connection" object is cast to ConnectionHandle, so a context holding any
		/// other IDataConnection throws InvalidCastException here. ListColumnsForConnection accepts
		/// any IDataConnection instead.
		/// </summary>
		public static ColumnInfo[] ListColumnsFromContext(IRequestContext context, string catalog, string schema, string table)
		{
			ColumnInfo[] result = SqlApiHelpers.GetColumnInfos((ConnectionHandle)context.GetObject("connection"), catalog, schema, table);
			return result;
		}
		public static ColumnInfo[] ListColumnsForConnection(IDataConnection connection, string table)
		{
			ColumnInfo[] result = SqlApiHelpers.GetColumnInfos(connection, null, null, table);
			return result;
		}
		/// <summary>
		/// The funnel that every column-listing overload goes through. A failure inside GetColumns
		/// is rethrown as ApiException with the source "ListColumns". A null or empty result is
		/// reported as "A table could not be found that matches {table}", so callers never receive
		/// an empty array.
		/// </summary>
		public static ColumnInfo[] GetColumnInfos(IDataConnection connection, string catalog, string schema, string table)
		{
			ColumnInfo[] array = null;
			try
			{
				array = connection.GetColumns(catalog, schema, table);
			}
			catch (Exception ex)
			{
				throw new ApiException("ListColumns", ErrorContext.ar(ex), ex);
			}
			bool flag = array == null || array.Length == 0;
			if (flag)
			{
				string source = "ListColumns";
				string format = "A table could not be found that matches {0}.";
				object[] array2 = new object[1];
				array2[0] = table;
				throw MessageFormatter.CreateError(source, format, array2);
			}
			return array;
		}
		/// <summary>
		/// ColumnSet counterparts of the ListColumns overloads. They share the same not-found
		/// error, because CreateColumnSet builds on GetColumnInfos.
		/// </summary>
		public static ColumnSet GetColumnSet(IRequestContext context, string table)
		{
			ColumnSet result = SqlApiHelpers.GetColumnSetFromContext(context, null, null, table);
			return result;
		}
		public static ColumnSet GetColumnSetFromContext(IRequestContext context, string catalog, string schema, string table)
		{
			ColumnSet result = SqlApiHelpers.CreateColumnSet((ConnectionHandle)context.GetObject("connection"), catalog, schema, table);
			return result;
		}
		public static ColumnSet GetColumnSetForConnection(IDataConnection connection, string table)
		{
			ColumnSet result = SqlApiHelpers.CreateColumnSet(connection, null, null, table);
			return result;
		}
		public static ColumnSet CreateColumnSet(IDataConnection connection, string catalog, string schema, string table)
		{
			ColumnSet result = new ColumnSet(SqlApiHelpers.GetColumnInfos(connection, catalog, schema, table));
			return result;
		}
		/// <summary>
		/// Looks up table information on the request's connection with no catalog or schema, always
		/// calling ListTableInfo with skipReset false. Unlike the column overloads, it casts the
		/// connection to IDataConnection.
		/// </summary>
		public static TableInfo GetTableInfo(IRequestContext context, string table, bool includeViews)
		{
			TableInfo result = SqlApiHelpers.ListTableInfo((IDataConnection)context.GetObject("connection"), null, null, table, includeViews, false);
			return result;
		}
		/// <summary>
		/// Returns the single table or view matching the name, or throws. A ConnectionHandle
		/// answers through its own I() member (when views are included) or X() member, and views
		/// stays empty on that path. Unless skipReset is set, t(1001, "") is then called on the
		/// returned list. Other connections use GetTables and, when includeViews is set, GetViews,
		/// with any error rethrown as ApiException with the source "ListTables".
		/// </summary>
		public static TableInfo ListTableInfo(IDataConnection connection, string catalog, string schema, string table, bool includeViews, bool skipReset)
		{
			TableInfoList tables = new TableInfoList();
			TableInfoList views = new TableInfoList();
			bool flag = connection is ConnectionHandle;
			if (flag)
			{
				ConnectionHandle handle = (ConnectionHandle)connection;
				flag = includeViews;
				if (flag)
				{
					tables = handle.I(catalog, schema, table, true);
					flag = !skipReset;
					if (flag)
					{
						tables.t(1001, "");
					}
				}
				else
				{
					tables = handle.X(catalog, schema, table);
					flag = !skipReset;
					if (flag)
					{
						tables.t(1001, "");
					}
				}
			}
			else
			{
				try
				{
					tables = new TableInfoList(connection.GetTables(catalog, schema, table));
					views = (includeViews ? new TableInfoList(connection.GetViews(catalog, schema, table)) : new TableInfoList());
				}
				catch (Exception ex)
				{
					throw new ApiException("ListTables", ErrorContext.ar(ex), ex);
				}
			}
			// It is an error when tables.s(table) is false and, with views included,
			// views.s(table) is also false. It is a second error when both lists answer true,
			// because one name would then resolve to two objects.
			flag = (!tables.s(table) && !(includeViews && views.s(table)));
			if (flag)
			{
				string source = "ListTables";
				string format = "A table could not be found that matches {0}.";
				object[] array = new object[1];
				array[0] = table;
				throw MessageFormatter.CreateError(source, format, array);
			}
			flag = (tables.s(table) && views.s(table));
			if (flag)
			{
				string source = "ListTables";
				string format = "Only one table was requested, yet information for multiple tables was returned when searching for {0}";
				object[] array = new object[1];
				array[0] = table;
				throw MessageFormatter.CreateError(source, format, array);
			}
			flag = tables.s(table);
			TableInfo result;
			if (flag)
			{
				result = tables.O(table);
			}
			else
			{
				result = views.O(table);
			}
			return result;
		}
		/// <summary>
		/// Looks up a column's metadata by name. Returns null when the set is null or empty. Any
		/// exception from the set's R() lookup becomes a "Unrecognized column" error that also
		/// names columns.n(0).
		/// </summary>
		public static ColumnInfo FindColumnInfo(string columnName, ColumnSet columns)
		{
			ColumnInfo columnInfo = null;
			ColumnInfo result;
			try
			{
				bool flag = columns != null && !columns.IsEmpty();
				if (flag)
				{
					columnInfo = columns.R(columnName);
				}
			}
			catch (Exception ex)
			{
				string source = "SQLParser";
				string format = "Unrecognized column [{0}] in query for table [{1}].";
				object[] array = new object[3];
				array[0] = columnName;
				array[1] = columns.n(0);
				array[2] = ex;
				throw MessageFormatter.CreateError(source, format, array);
			}
			result = columnInfo;
			return result;
		}
		/// <summary>
		/// Prepares the column side of a filter. OperandFlag.Column is passed to fM whether or not
		/// the column is known. For a known column, its metadata goes to fJ, and fG receives the
		/// extra-info value named by extraInfoName, falling back to the column's metadata name when
		/// that name or its value fails fY. For an unknown column, only the flag is set.
		/// </summary>
		public static FilterBuilder ApplyColumnInfo(SqlGeneralColumn column, FilterBuilder filter, ColumnSet columns, string extraInfoName)
		{
			filter.fM(OperandFlag.Column);
			ColumnInfo columnInfo = SqlApiHelpers.FindColumnInfo(column.GetColumnName(), columns);
			bool flag = columnInfo != null;
			if (flag)
			{
				filter.fJ(columnInfo);
				string text = ErrorContext.fY(extraInfoName) ? "" : columnInfo.GetExtraInfo(extraInfoName);
				flag = ErrorContext.fY(text);
				if (flag)
				{
					text = columnInfo.GetColumnName();
				}
				filter.fG(text);
			}
			return filter;
		}
		/// <summary>
		/// Prepares the value side of a filter from the expression's evaluated value. The operand
		/// flag follows the value type (String, DateTime, Number or Boolean), and any other type
		/// gets no flag before fG receives the value's text. The STRING test stands apart from the
		/// following chain, but a value has only one type, so at most one flag is set here.
		/// </summary>
		public static FilterBuilder ApplyValueFilter(SqlValueExpression expression, FilterBuilder filter)
		{
			SqlValue sqlValue = expression.Evaluate();
			bool flag = sqlValue.GetValueType() == SqlValueType.STRING;
			if (flag)
			{
				filter.fM(OperandFlag.String);
			}
			flag = (sqlValue.GetValueType() == SqlValueType.DATETIME);
			if (flag)
			{
				filter.fM(OperandFlag.DateTime);
			}
			else
			{
				flag = (sqlValue.GetValueType() == SqlValueType.NUMBER);
				if (flag)
				{
					filter.fM(OperandFlag.Number);
				}
				else
				{
					flag = (sqlValue.GetValueType() == SqlValueType.BOOLEAN);
					if (flag)
					{
						filter.fM(OperandFlag.Boolean);
					}
				}
			}
			filter.fG(sqlValue.GetValueAsString(null));
			// A NULL value is handled after the others: it gets OperandFlag.Null, and fG is called
			// again with null in place of the text passed just before.
			flag = (sqlValue.GetValueType() == SqlValueType.NULL);
			if (flag)
			{
				filter.fM(OperandFlag.Null);
				filter.fG(null);
			}
			return filter;
		}
		/// <summary>
		/// Prepares a list operand for IN-style criteria. Each element is evaluated to text, and an
		/// element whose evaluation throws is silently left out, so the list passed to fo can be
		/// shorter than the original. OperandFlag.List is set after the values are handed over.
		/// </summary>
		public static FilterBuilder ApplyListFilter(SqlExpressionList expressions, FilterBuilder filter)
		{
			ExpressionList<string> values = new ExpressionList<string>();
			SqlExpression[] exprList = expressions.GetExprList();
			for (int i = 0; i < exprList.Length; i++)
			{
				SqlExpression sqlExpression = exprList[i];
				try
				{
					values.Add(sqlExpression.Evaluate().GetValueAsString(""));
				}
				catch (Exception)
				{
				}
			}
			filter.fo(values);
			filter.fM(OperandFlag.List);
			return filter;
		}
		/// <summary>
		/// Adds a path-to-name mapping for one column, taken from its extra info named by
		/// extraInfoName. Nothing is added when that value fails fY or equals the column name
		/// ignoring case. With the prefix "/root/", the value "addr/city" and the column "City",
		/// each path entry is "/root/addr/city" and each name entry is "City". Both the elementmap
		/// pair and the elementpath/elementname pair are written.
		/// </summary>
		public static void AddElementMapping(string extraInfoName, Item request, ColumnInfo column, string pathPrefix)
		{
			string columnName = column.GetColumnName();
			string text = column.GetExtraInfo(extraInfoName);
			bool flag = ErrorContext.fY(text);
			if (!flag)
			{
				text = column.GetExtraInfo(extraInfoName);
				flag = ErrorContext.EqualsIC(text, columnName);
				if (!flag)
				{
					request.AddEntry("elementmap:path#", pathPrefix + text);
					request.AddEntry("elementmap:name#", columnName);
					request.AddEntry("elementpath#", pathPrefix + text);
					request.AddEntry("elementname#", columnName);
				}
			}
		}
		/// <summary>
		/// Fills the two filters from a single criterion, in one of three shapes: column op value,
		/// column op (list), or value op column. The reversed shape also flips the comparison
		/// through the ref parameter, so "5 &lt; Price" is treated as "Price &gt; 5". Any other
		/// shape leaves the filters untouched. The result is true only when neither filter's ai()
		/// is Unset, which also counts flags left on the filters by earlier calls.
		/// </summary>
		public static bool ApplyCriteria(SqlCriteria criteria, FilterBuilder columnFilter, FilterBuilder valueFilter, ColumnSet columns, ref ComparisonType comparison, string extraInfoName)
		{
			bool flag = criteria.GetLeft() is SqlGeneralColumn && criteria.GetRight() is SqlValueExpression;
			if (flag)
			{
				SqlApiHelpers.ApplyColumnInfo((SqlGeneralColumn)criteria.GetLeft(), columnFilter, columns, extraInfoName);
				SqlApiHelpers.ApplyValueFilter((SqlValueExpression)criteria.GetRight(), valueFilter);
			}
			else
			{
				flag = (criteria.GetLeft() is SqlGeneralColumn && criteria.GetRight() is SqlExpressionList);
				if (flag)
				{
					SqlApiHelpers.ApplyColumnInfo((SqlGeneralColumn)criteria.GetLeft(), columnFilter, columns, extraInfoName);
					SqlApiHelpers.ApplyListFilter((SqlExpressionList)criteria.GetRight(), valueFilter);
				}
				else
				{
					flag = (criteria.GetRight() is SqlGeneralColumn && criteria.GetLeft() is SqlValueExpression);
					if (flag)
					{
						SqlApiHelpers.ApplyColumnInfo((SqlGeneralColumn)criteria.GetRight(), columnFilter, columns, extraInfoName);
						SqlApiHelpers.ApplyValueFilter((SqlValueExpression)criteria.GetLeft(), valueFilter);
						SqlApiHelpers.InvertComparison(ref comparison);
					}
				}
			}
			bool result = columnFilter.ai() != OperandFlag.Unset && valueFilter.ai() != OperandFlag.Unset;
			return result;
		}
		/// <summary>
		/// Returns the statement type's upper-case name, for example StatementType.SELECTINTO gives
		/// "SELECTINTO". Any type not tested in the chain gives "".
		/// </summary>
		public static string StatementTypeName(StatementType statementType)
		{
			string result;
			bool flag = statementType == StatementType.UNPARSED;
			if (flag)
			{
				result = "UNPARSED";
			}
			else
			{
				flag = (statementType == StatementType.SELECT);
				if (flag)
				{
					result = "SELECT";
				}
				else
				{
					flag = (statementType == StatementType.SELECTINTO);
					if (flag)
					{
						result = "SELECTINTO";
					}
					else
					{
						flag = (statementType == StatementType.DELETE);
						if (flag)
						{
							result = "DELETE";
						}
						else
						{
							flag = (statementType == StatementType.INSERT);
							if (flag)
							{
								result = "INSERT";
							}
							else
							{
								flag = (statementType == StatementType.UPSERT);
								if (flag)
								{
									result = "UPSERT";
								}
								else
								{
									flag = (statementType == StatementType.UPDATE);
									if (flag)
									{
										result = "UPDATE";
									}
									else
									{
										flag = (statementType == StatementType.CACHE);
										if (flag)
										{
											result = "CACHE";
										}
										else
										{
											flag = (statementType == StatementType.CHECKCACHE);
											if (flag)
											{
												result = "CHECKCACHE";
											}
											else
											{
												flag = (statementType == StatementType.REPLICATE);
												if (flag)
												{
													result = "REPLICATE";
												}
												else
												{
													flag = (statementType == StatementType.KILL);
													if (flag)
													{
														result = "KILL";
													}
													else
													{
														flag = (statementType == StatementType.GETDELETED);
														if (flag)
														{
															result = "GETDELETED";
														}
														else
														{
															flag = (statementType == StatementType.METAQUERY);
															if (flag)
															{
																result = "METAQUERY";
															}
															else
															{
																flag = (statementType == StatementType.MEMORYQUERY);
																if (flag)
																{
																	result = "MEMORYQUERY";
																}
																else
																{
																	flag = (statementType == StatementType.LOADMEMORYQUERY);
																	if (flag)
																	{
																		result = "LOADMEMORYQUERY";
																	}
																	else
																	{
																		flag = (statementType == StatementType.QUERYCACHE);
																		if (flag)
																		{
																			result = "QUERYCACHE";
																		}
																		else
																		{
																			flag = (statementType == StatementType.RESET);
																			if (flag)
																			{
																				result = "RESET";
																			}
																			else
																			{
																				flag = (statementType == StatementType.EXEC);
																				if (flag)
																				{
																					result = "EXEC";
																				}
																				else
																				{
																					flag = (statementType == StatementType.CALL);
																					if (flag)
																					{
																						result = "CALL";
																					}
																					else
																					{
																						flag = (statementType == StatementType.CREATE);
																						if (flag)
																						{
																							result = "CREATE";
																						}
																						else
																						{
																							flag = (statementType == StatementType.DROP);
																							if (flag)
																							{
																								result = "DROP";
																							}
																							else
																							{
																								flag = (statementType == StatementType.COMMIT);
																								if (flag)
																								{
																									result = "COMMIT";
																								}
																								else
																								{
																									flag = (statementType == StatementType.XML);
																									if (flag)
																									{
																										result = "XML";
																									}
																									else
																									{
																										flag = (statementType == StatementType.ALTERTABLE);
																										if (flag)
																										{
																											result = "ALTERTABLE";
																										}
																										else
																										{
																											flag = (statementType == StatementType.UNKNOWN);
																											if (flag)
																											{
																												result = "UNKNOWN";
																											}
																											else
																											{
																												flag = (statementType == StatementType.SP);
																												if (flag)
																												{
																													result = "SP";
																												}
																												else
																												{
																													result = "";
																												}
																											}
																										}
																									}
																								}
																							}
																						}
																					}
																				}
																			}
																		}
																	}
																}
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Mirrors an ordering comparison so that it still holds after the operands are swapped:
		/// &gt; becomes &lt;, and &gt;= becomes &lt;=, and the reverse. EQUAL, LIKE, IN and every
		/// other comparison are left as they are.
		/// </summary>
		public static void InvertComparison(ref ComparisonType comparison)
		{
			// The tests below compare against the saved original, not against the ref value.
			// Otherwise BIGGER would be changed to SMALLER by the first test and changed back to
			// BIGGER by the second.
			ComparisonType original = comparison;
			bool flag = original == ComparisonType.BIGGER;
			if (flag)
			{
				comparison = ComparisonType.SMALLER;
			}
			flag = (original == ComparisonType.SMALLER);
			if (flag)
			{
				comparison = ComparisonType.BIGGER;
			}
			flag = (original == ComparisonType.BIGGER_EQUAL);
			if (flag)
			{
				comparison = ComparisonType.SMALLER_EQUAL;
			}
			flag = (original == ComparisonType.SMALLER_EQUAL);
			if (flag)
			{
				comparison = ComparisonType.BIGGER_EQUAL;
			}
		}
		/// <summary>
		/// Renders a table's metadata as an api:script document. The document has an api:info
		/// element holding one element per column, an api:set for each setting, and one api:script
		/// block per operation. Names go through ErrorContext.fH when escapeNames is set and
		/// through ErrorContext.af otherwise. The same attributes builder is reused: it is filled
		/// with the table's "other:" attributes for the api:info line, and then refilled for each
		/// column by BuildColumnElement.
		/// </summary>
		public static string BuildApiScript(TableInfo table, ColumnInfo[] columns, Item settings, string getOperation, string postOperation, string mergeOperation, string deleteOperation, string getDeletedOperation, bool escapeNames)
		{
			string text = escapeNames ? ErrorContext.fH(table.GetTableName()) : ErrorContext.af(table.GetTableName(), false, true);
			TextBuilder attributes = new TextBuilder();
			SqlApiHelpers.AppendTableOtherAttributes(table, attributes);
			// The capacity of 200 characters per column only presizes the buffer; a longer script
			// still grows as needed.
			TextBuilder script = new TextBuilder(columns.Length * 200);
			TextBuilder pseudoColumns = new TextBuilder();
			script.Append("<api:script xmlns:api=\"http://apiscript.com/ns?v1\" xmlns:xs=\"http://www.evdefen.com/ns/rsbscript/2\" xmlns:other=\"http://apiscript.com/ns?v1\">\r\n");
			script.Append(string.Concat(new string[]
			{
				"  <api:info title=\"",
				text,
				"\" description=\"",
				table.GetRemark(),
				"\"",
				attributes.ToString(),
				">\r\n"
			}));
			ColumnInfo[] array = columns;
			for (int i = 0; i < array.Length; i++)
			{
				ColumnInfo columnInfo = array[i];
				bool flag = false;
				try
				{
					// A column whose IsPseudoColumn extra info cannot be read or converted counts
					// as a normal column. Pseudo-columns are gathered separately and written after
					// all normal columns as input elements.
					flag = ErrorContext.ToBool(columnInfo.GetExtraInfo("IsPseudoColumn"), false);
				}
				catch (Exception)
				{
				}
				bool flag2 = !flag;
				if (flag2)
				{
					script.Append("    " + SqlApiHelpers.BuildColumnElement(columnInfo, table.GetTableType(), attributes, escapeNames, flag) + "\r\n");
				}
				else
				{
					pseudoColumns.Append("    " + SqlApiHelpers.BuildColumnElement(columnInfo, table.GetTableType(), attributes, escapeNames, flag) + "\r\n");
				}
			}
			script.Append(pseudoColumns);
			script.Append("  </api:info>\r\n\r\n");
			bool flag3 = settings != null;
			if (flag3)
			{
				string[] array2 = settings.GetNames();
				for (int j = 0; j < array2.Length; j++)
				{
					string text2 = array2[j];
					// "NULL" is written as the value when reading the setting throws ApiException.
					// Any other exception type is not caught here.
					string value = "NULL";
					try
					{
						value = settings.GetEntry(text2);
					}
					catch (ApiException)
					{
					}
					script.Append("  <api:set attr=\"").Append(ErrorContext.af(text2, false, true)).Append("\" value=\"").Append(value).Append("\" />\r\n");
				}
			}
			script.Append(SqlApiHelpers.BuildMethodScript("GET", getOperation));
			// GET is always emitted. The write operations POST, MERGE, DELETE and GETDELETED are
			// left out for tables whose type is "VIEW" in any case. BuildMethodScript also returns
			// "" for any operation name that fails fY.
			flag3 = !ErrorContext.EqualsIC(table.GetTableType(), "VIEW");
			if (flag3)
			{
				script.Append(SqlApiHelpers.BuildMethodScript("POST", postOperation));
				script.Append(SqlApiHelpers.BuildMethodScript("MERGE", mergeOperation));
				script.Append(SqlApiHelpers.BuildMethodScript("DELETE", deleteOperation));
				script.Append(SqlApiHelpers.BuildMethodScript("GETDELETED", getDeletedOperation));
			}
			script.Append("</api:script>");
			string result = script.ToString();
			return result;
		}
		/// <summary>
		/// Fills a nine-slot template for one column element, using "input" for pseudo-columns and
		/// "attr" otherwise. The xs:type comes from ColumnFactory.A applied to the data-type code.
		/// The isrequired attribute is always written, while key, size, readonly and references
		/// appear only when they apply. The description is passed through ErrorContext.EscapeXml,
		/// and the column's "other:" attributes are added last.
		/// </summary>
		private static string BuildColumnElement(ColumnInfo column, string tableType, TextBuilder attributes, bool escapeNames, bool isPseudoColumn)
		{
			string text = ColumnFactory.A(column.GetDataType());
			string keyAttribute = column.GetIsKey() ? " key=\"true\"" : "";
			string text3 = " isrequired=\"" + ErrorContext.YI(column.GetExtraInfo("IsRequired"), "") + "\"";
			string sizeAttributes = SqlApiHelpers.GetSizeAttributes(column);
			string text4 = SqlApiHelpers.GetReadonlyAttribute(column, tableType);
			string text5 = ErrorContext.fY(column.GetReference()) ? "" : (" references=\"" + column.GetReference() + "\"");
			// This call refills the shared builder with this column's attributes. It must run
			// before attributes.ToString() is read below for slot 8.
			SqlApiHelpers.AppendOtherAttributes(column, attributes);
			string text6 = "<" + (isPseudoColumn ? "input" : "attr") + " name=\"{0}\" xs:type=\"{1}\"{2}{3}{4}{5}{6} description=\"{7}\"{8}/>";
			string format = text6;
			object[] array = new object[9];
			array[0] = (escapeNames ? ErrorContext.fH(column.GetColumnName()) : ErrorContext.af(column.GetColumnName(), false, true));
			array[1] = text;
			array[2] = keyAttribute;
			array[3] = text3;
			array[4] = sizeAttributes;
			array[5] = text4;
			array[6] = text5;
			array[7] = ErrorContext.EscapeXml(ErrorContext.YI(column.GetDescription(), ""));
			array[8] = attributes.ToString();
			string result = string.Format(format, array);
			return result;
		}
		/// <summary>
		/// Codes 12, 5, 6, 3, 11, 10 and 2 get no size attributes. Codes 7, 8 and 15 get
		/// columnsize, precision and scale. Every other code, such as 1 or 16, gets only
		/// columnsize.
		/// </summary>
		private static string GetSizeAttributes(ColumnInfo column)
		{
			string text = "";
			bool flag = column.GetDataType() != 12 && column.GetDataType() != 5 && column.GetDataType() != 6 && column.GetDataType() != 3 && column.GetDataType() != 11 && column.GetDataType() != 10 && column.GetDataType() != 2;
			if (flag)
			{
				flag = (column.GetDataType() == 7 || column.GetDataType() == 8 || column.GetDataType() == 15);
				if (flag)
				{
					text = " columnsize=\"" + column.GetColumnSize() + "\" precision=\"" + column.GetPrecision() + "\" scale=\"" + column.GetScale() + "\"";
				}
				else
				{
					text = " columnsize=\"" + column.GetColumnSize() + "\"";
				}
			}
			return text;
		}
		/// <summary>
		/// Views carry no readonly attribute at all. For other table types, the attribute is always
		/// written as "true" or "false" from the column's read-only flag.
		/// </summary>
		private static string GetReadonlyAttribute(ColumnInfo column, string tableType)
		{
			string text = "";
			bool flag = !ErrorContext.EqualsIC(tableType, "VIEW");
			string result;
			if (flag)
			{
				flag = column.GetIsReadonly();
				if (flag)
				{
					text = " readonly=\"true\"";
				}
				else
				{
					text = " readonly=\"false\"";
				}
			}
			result = text;
			return result;
		}
		/// <summary>
		/// Calls t(0) on the builder first, then appends each extra-info entry whose name starts
		/// with "other:" in any case. The name is written in lower case and the value is passed
		/// through EscapeXml, so an entry "Other:Label" is emitted as other:label="...".
		/// </summary>
		private static void AppendOtherAttributes(ColumnInfo column, TextBuilder builder)
		{
			builder.t(0);
			string[] array = column.ListExtraInfoNames();
			string[] array2 = array;
			for (int i = 0; i < array2.Length; i++)
			{
				string text = array2[i];
				bool flag = text.ToLower().StartsWith("other:");
				if (flag)
				{
					string extraInfo = column.GetExtraInfo(text);
					builder.Append(" " + text.ToLower() + "=\"" + ErrorContext.EscapeXml(extraInfo) + "\"");
				}
			}
		}
		/// <summary>
		/// Does the same for the table's own extra info. BuildApiScript reads this text into the
		/// api:info line before BuildColumnElement reuses the builder.
		/// </summary>
		private static void AppendTableOtherAttributes(TableInfo table, TextBuilder builder)
		{
			builder.t(0);
			string[] array = table.ListExtraInfoNames();
			string[] array2 = array;
			for (int i = 0; i < array2.Length; i++)
			{
				string text = array2[i];
				bool flag = text.ToLower().StartsWith("other:");
				if (flag)
				{
					string extraInfo = table.GetExtraInfo(text);
					builder.Append(" " + text.ToLower() + "=\"" + ErrorContext.EscapeXml(extraInfo) + "\"");
				}
			}
		}
		/// <summary>
		/// Returns "" when the method or operation fails fY. Otherwise it returns one api:script
		/// block calling the operation. For example, method "GET" with operation "listRows" gives
		/// method="GET" and op="listRows".
		/// </summary>
		private static string BuildMethodScript(string method, string operation)
		{
			string text = "";
			bool flag = ErrorContext.fY(method) || ErrorContext.fY(operation);
			string result;
			if (flag)
			{
				result = text;
			}
			else
			{
				text = "\r\n  <api:script method=\"{0}\">\r\n    <api:call op=\"{1}\">\r\n      <api:push/>\r\n    </api:call>\r\n  </api:script>\r\n";
				text = string.Format(text, method, operation);
				result = text;
			}
			return result;
		}
		/// <summary>
		/// Recursively gathers the distinct text values from every "columnName IN (...)" criterion
		/// in the tree, matching the column name without regard to case. "col IN (1,2) AND col IN
		/// (2,3)" adds "1", "2" and "3" once each. List elements that are not plain values, and
		/// values whose text is null, are skipped.
		/// </summary>
		public static void CollectInValues(SqlExpression expression, ExpressionList<string> values, string columnName)
		{
			bool flag = expression is SqlCondition;
			if (flag)
			{
				SqlCondition sqlCondition = (SqlCondition)expression;
				SqlApiHelpers.CollectInValues(sqlCondition.GetLeft(), values, columnName);
				SqlApiHelpers.CollectInValues(sqlCondition.GetRight(), values, columnName);
			}
			else
			{
				flag = (expression is SqlCriteria);
				if (flag)
				{
					SqlCriteria sqlCriteria = (SqlCriteria)expression;
					flag = (sqlCriteria.GetLeft() is SqlGeneralColumn && ErrorContext.EqualsIC(((SqlGeneralColumn)sqlCriteria.GetLeft()).GetColumnName(), columnName) && sqlCriteria.GetRight() is SqlExpressionList && sqlCriteria.GetOperator() == ComparisonType.IN);
					if (flag)
					{
						SqlExpression[] exprList = ((SqlExpressionList)sqlCriteria.GetRight()).GetExprList();
						SqlExpression[] array = exprList;
						for (int i = 0; i < array.Length; i++)
						{
							SqlExpression sqlExpression = array[i];
							flag = (sqlExpression is SqlValueExpression);
							if (flag)
							{
								string text = ((SqlValueExpression)sqlExpression).Evaluate().GetValueAsString(null);
								flag = (text != null && !values.Contains(text));
								if (flag)
								{
									values.Add(text);
								}
							}
						}
					}
				}
			}
		}
		/// <summary>
		/// Like CollectInValues, but single-quotes each value and groups them chunkSize at a time.
		/// Each chunk is added to chunks as one entry built by ErrorContext.KV with "," from
		/// ErrorContext.aD of the quoted values. With chunkSize 2 and the values a, b and c, one
		/// entry is built from 'a' and 'b' and another from 'c'.
		/// </summary>
		public static void CollectInValueChunks(SqlExpression expression, ExpressionList<string> chunks, string columnName, int chunkSize)
		{
			bool flag = expression is SqlCondition;
			if (flag)
			{
				SqlCondition sqlCondition = (SqlCondition)expression;
				SqlApiHelpers.CollectInValueChunks(sqlCondition.GetLeft(), chunks, columnName, chunkSize);
				SqlApiHelpers.CollectInValueChunks(sqlCondition.GetRight(), chunks, columnName, chunkSize);
			}
			else
			{
				flag = (expression is SqlCriteria);
				if (flag)
				{
					SqlCriteria sqlCriteria = (SqlCriteria)expression;
					flag = (sqlCriteria.GetLeft() is SqlGeneralColumn && ErrorContext.EqualsIC(((SqlGeneralColumn)sqlCriteria.GetLeft()).GetColumnName(), columnName) && sqlCriteria.GetRight() is SqlExpressionList && sqlCriteria.GetOperator() == ComparisonType.IN);
					if (flag)
					{
						SqlExpression[] exprList = ((SqlExpressionList)sqlCriteria.GetRight()).GetExprList();
						ExpressionList<string> chunk = new ExpressionList<string>();
						SqlExpression[] array = exprList;
						for (int i = 0; i < array.Length; i++)
						{
							SqlExpression sqlExpression = array[i];
							flag = (sqlExpression is SqlValueExpression);
							if (flag)
							{
								string text = ((SqlValueExpression)sqlExpression).Evaluate().GetValueAsString(null);
								flag = (text != null && !chunks.Contains(text));
								if (flag)
								{
									chunk.Add("'" + text + "'");
								}
								// The size test runs after every value-expression element, even
								// when that element was skipped. A chunk is closed as soon as it
								// reaches exactly chunkSize items.
								flag = (chunk.GetCount() == chunkSize);
								if (flag)
								{
									chunks.Add(ErrorContext.KV(",", ErrorContext.aD(chunk)));
									chunk.Clear();
								}
							}
						}
						// Any remainder smaller than chunkSize is closed off after the list has
						// been read. Each IN list starts a fresh chunk, so two lists never share
						// one.
						flag = (chunk.GetCount() > 0);
						if (flag)
						{
							chunks.Add(ErrorContext.KV(",", ErrorContext.aD(chunk)));
						}
					}
				}
			}
		}
		/// <summary>
		/// Picks a category for a data-type code using the same groups as ToSqlValueType. Code 3
		/// gives CategoryCatalog.y, the numeric codes give CategoryCatalog.a, codes 5, 6 and 17
		/// give whatever dateCategory the caller passed, and all other codes give
		/// CategoryCatalog.G. The initial value is overwritten on every branch.
		/// </summary>
		public static int MapTypeCategory(int dataType, int dateCategory)
		{
			int num = CategoryCatalog<CategoryKind>.G;
			int result;
			switch (dataType)
			{
				case 3:
				{
					num = CategoryCatalog<CategoryKind>.y;
					break;
				}
				case 2:
				case 7:
				case 8:
				case 10:
				case 11:
				case 12:
				case 15:
				{
					num = CategoryCatalog<CategoryKind>.a;
					break;
				}
				case 5:
				case 6:
				case 17:
				{
					num = dateCategory;
					break;
				}
				default:
				{
					num = CategoryCatalog<CategoryKind>.G;
					break;
				}
			}
			result = num;
			return result;
		}
		/// <summary>
		/// Writes the values, keyed by column index, into a result row. While values.A() is above
		/// zero, the row is first padded with nulls until row.R() reaches columnIndexes.A(). Each
		/// key of values is cast to int, so a non-int key throws InvalidCastException. A key whose
		/// position lies beyond row.R() is written with row.m; otherwise row.O is used.
		/// </summary>
		public static void CopyMatchedValues(ObjectMap columnIndexes, ObjectList row, ObjectMap values)
		{
			while (columnIndexes.A() > row.R() && values.A() > 0)
			{
				row.Add(null);
			}
			KeyEnumerator enumerator = values.F();
			while (enumerator.HasMoreElements())
			{
				int num = (int)enumerator.NextElement();
				bool flag = row.R() < num + 1;
				if (flag)
				{
					row.m(num, values.O(num));
				}
				else
				{
					row.O(num, values.O(num));
				}
			}
		}
		/// <summary>
		/// Drops every entry belonging to the request's connection, then optionally announces the
		/// release. Keys are matched on the connection id followed by ':', so id "ab" does not
		/// remove keys starting "abc:". Each matched Item is cleared before B(key) is called on the
		/// map.
		/// </summary>
		public static void ReleaseConnectionEntries(IRequestContext context, KeyIndexMap<string, Item> entries, object syncRoot, bool notify)
		{
			IDataConnection dataConnection = (IDataConnection)context.GetObject("connection");
			string text = dataConnection.GetConnectionProperty("_userconnection");
			// Monitor.Enter and Monitor.Exit in try/finally behave like a lock statement: syncRoot
			// is released even if clearing an entry throws. Every caller touching the same map
			// must lock the same object.
			Monitor.Enter(syncRoot);
			try
			{
				KeyEnumerator enumerator = entries.n();
				while (enumerator.HasMoreElements())
				{
					string text2 = (string)enumerator.NextElement();
					bool flag = text2.StartsWith(text + ":");
					if (flag)
					{
						entries.m(text2).Clear();
						entries.B(text2);
					}
				}
			}
			finally
			{
				Monitor.Exit(syncRoot);
			}
			// The notification runs after the lock has been released, so the ConnectionIdEvent
			// handler runs without syncRoot held.
			bool flag2 = notify;
			if (flag2)
			{
				Item request = ApiRequestFactory.K();
				request.AddEntry("connectionid", text);
				context.Run(new ConnectionIdEvent(), request);
			}
		}
		/// <summary>
		/// Renames alias keys to column names, with the alias lower-cased before lookup.
		/// </summary>
		public static void MapColumnAliases(ObjectMap columnIndexes, ColumnSet columns, string extraInfoName)
		{
			SqlApiHelpers.MapColumnNames(columnIndexes, columns, extraInfoName, true);
		}
		/// <summary>
		/// Moves indexes in columnIndexes from an alias key to the column's lower-cased name. The
		/// alias is the column's extra info named by extraInfoName, passed through ErrorContext.aS
		/// with "/" and "_". An alias that is absent from the map is ignored. A move is made only
		/// when the name key is not already present and the index has not been claimed by an
		/// earlier column. Otherwise the pair is held in pending and written with p only after the
		/// loop, so deferred writes never block later moves.
		/// </summary>
		public static void MapColumnNames(ObjectMap columnIndexes, ColumnSet columns, string extraInfoName, bool lowerCase)
		{
			KeyIndexMap<string, int> pending = new KeyIndexMap<string, int>();
			ExpressionList<int> usedIndexes = new ExpressionList<int>();
			ColumnInfo[] array = columns.R();
			for (int i = 0; i < array.Length; i++)
			{
				ColumnInfo columnInfo = array[i];
				string key = columnInfo.GetColumnName().ToLower();
				string text = ErrorContext.aS(columnInfo.GetExtraInfo(extraInfoName), "/", "_");
				bool flag = !ErrorContext.fY(text);
				if (flag)
				{
					flag = lowerCase;
					if (flag)
					{
						text = text.ToLower();
					}
					flag = columnIndexes.ContainsKey(text);
					if (flag)
					{
						int num = (int)columnIndexes.O(text);
						flag = (columnIndexes.ContainsKey(key) || usedIndexes.Contains(num));
						if (!flag)
						{
							// The alias key is removed before the name is added, so one index is
							// never reachable under both keys for a moved column.
							columnIndexes.Remove(text);
							columnIndexes.p(key, num);
							usedIndexes.Add(num);
						}
						else
						{
							pending.R(key, num);
						}
					}
				}
			}
			KeyEnumerator enumerator = pending.n();
			while (enumerator.HasMoreElements())
			{
				string text2 = (string)enumerator.NextElement();
				int num2 = pending.m(text2);
				columnIndexes.p(text2, num2);
			}
		}
		/// <summary>
		/// Appends extra columns to the index map. These are columns whose extra info named by
		/// extraInfoName converts to true and whose entry in the input passes the fY check. Their
		/// indexes continue from columnIndexes.A(), so with A() at 3 and two such columns, they get
		/// 3 and 4. values holds each new index mapped to its input text.
		/// </summary>
		public static void MapResultColumns(ObjectMap columnIndexes, ColumnSet columns, Item input, ObjectMap values, string extraInfoName)
		{
			int num = columnIndexes.A();
			ColumnInfo[] array = columns.R();
			for (int i = 0; i < array.Length; i++)
			{
				ColumnInfo columnInfo = array[i];
				string columnName = columnInfo.GetColumnName();
				string text = input.GetEntry(columnName);
				bool flag = ErrorContext.ToBool(columnInfo.GetExtraInfo(extraInfoName), false) && !ErrorContext.fY(text);
				if (flag)
				{
					columnIndexes.p(columnName.ToLower(), num);
					values.p(num, text);
					num++;
				}
			}
		}
		/// <summary>
		/// Writes a LastResultInfo table to the writer, then switches it to nextTable. When no
		/// columns are given, a single "id" column is used. Each result becomes one row carrying
		/// ErrorMessage, ErrorStatusCode, ErrorDescription, a Success flag and one entry per
		/// column, with missing column values written as "". Writer failures at any stage are
		/// rethrown as ApiException with a message from ChecksumException.h.
		/// </summary>
		public static void WriteResultInfo(ColumnInfo[] columns, ResultInfoReader writer, GrowableList<Item> results, IRequestContext context, string nextTable)
		{
			bool flag = columns == null || columns.Length == 0;
			if (flag)
			{
				columns = new ColumnInfo[]
				{
					new ColumnInfo("id", 16, 32)
				};
			}
			try
			{
				writer.X("LastResultInfo");
				writer.j(columns);
			}
			catch (Exception ex)
			{
				throw new ApiException("", ChecksumException.h(ex), ex);
			}
			for (int i = 0; i < results.m(); i++)
			{
				Item result = results.K(i);
				Item row = context.NewItem();
				row.AddEntry("ErrorMessage", result.GetEntry("ErrorMessage"));
				row.AddEntry("ErrorStatusCode", result.GetEntry("ErrorStatusCode"));
				row.AddEntry("ErrorDescription", result.GetEntry("ErrorDescription"));
				row.AddEntry("Success", ErrorContext.fx(ErrorContext.ToBool(result.GetEntry("Success"), false)));
				ColumnInfo[] array = columns;
				for (int j = 0; j < array.Length; j++)
				{
					ColumnInfo columnInfo = array[j];
					string columnName = columnInfo.GetColumnName();
					row.AddEntry(columnName, ErrorContext.YI(result.GetEntry(columnName), ""));
				}
				try
				{
					writer.R("LastResultInfo", row);
				}
				catch (Exception ex2)
				{
					throw new ApiException("", ChecksumException.h(ex2), ex2);
				}
			}
			try
			{
				writer.X(nextTable);
			}
			catch (Exception ex3)
			{
				throw new ApiException("", ChecksumException.h(ex3), ex3);
			}
		}
		/// <summary>
		/// True when an INSERT, UPDATE, DELETE or UPSERT statement carries a SELECT, as in INSERT
		/// ... SELECT. Every other statement type, and null, gives false.
		/// </summary>
		public static bool HasSelectSource(SqlStatement statement)
		{
			bool result;
			bool flag = statement is SqlInsertStatement && ((SqlInsertStatement)statement).GetSelect() != null;
			if (flag)
			{
				result = true;
			}
			else
			{
				flag = (statement is SqlUpdateStatement && ((SqlUpdateStatement)statement).GetSelect() != null);
				if (flag)
				{
					result = true;
				}
				else
				{
					flag = (statement is SqlDeleteStatement && ((SqlDeleteStatement)statement).GetSelect() != null);
					if (flag)
					{
						result = true;
					}
					else
					{
						flag = (statement is SqlUpsertStatement && ((SqlUpsertStatement)statement).GetSelect() != null);
						if (flag)
						{
							result = true;
						}
						else
						{
							result = false;
						}
					}
				}
			}
			return result;
		}
		/// <summary>
		/// A parsed stored-procedure call is always treated as a procedure. Otherwise the query
		/// counts as one only when it is not a pass-through command and the parser produced no
		/// statement. IsPassThroughCommand is evaluated first in every case.
		/// </summary>
		public static bool IsProcedureCall(SQLQuery query, ConnectionHandle connection)
		{
			bool flag = SqlApiHelpers.IsPassThroughCommand(connection, query);
			bool flag2 = query.GetQuery().IsStoredProcedure();
			bool result;
			bool flag3 = flag2;
			if (flag3)
			{
				result = flag2;
			}
			else
			{
				flag2 = (!flag && query.GetQuery().GetStatement() == null);
				result = flag2;
			}
			return result;
		}
		/// <summary>
		/// True only when the query's command type is 1 and either the connection's qW() is true or
		/// the parsed statement is a SqlPassThroughStatement.
		/// </summary>
		public static bool IsPassThroughCommand(ConnectionHandle connection, SQLQuery query)
		{
			bool result = query.GetCommandType() == 1 && (connection.qW() || query.GetQuery().GetStatement() is SqlPassThroughStatement);
			return result;
		}
		/// <summary>
		/// Combines the ReplicateTimeCheckColumns connection property with the
		/// ReplicateExtraCheckColumns option, joined by "," through ErrorContext.KV, and resolves
		/// both for this table.
		/// </summary>
		public static string[] GetReplicateCheckColumns(IDataConnection connection, SqlTable table, ILogger logger)
		{
			string connectionProperty = ErrorContext.YI(connection.GetConnectionProperty("ReplicateTimeCheckColumns"), "");
			string[] result = SqlApiHelpers.GetReplicateColumns(connection, table, logger, connectionProperty, ErrorContext.KV(",", ConnectorConfiguration.optionBuilder.GetConfigAsStringArray(DbOptions.ReplicateExtraCheckColumns, new string[]
			{
				""
			})));
			return result;
		}
		/// <summary>
		/// Resolves the check columns for one table, using the connection's catalog and schema when
		/// the table names none. Both settings are parsed before either result is added, so any
		/// parse failure leaves the list empty instead of half filled. The failure is logged as a
		/// warning at level 2 when a logger is given, and is otherwise dropped.
		/// </summary>
		public static string[] GetReplicateColumns(IDataConnection connection, SqlTable table, ILogger logger, string timeCheckColumns, string extraCheckColumns)
		{
			string catalog = table.GetCatalog();
			bool flag = catalog == null;
			if (flag)
			{
				catalog = connection.GetCatalogName();
			}
			string schema = table.GetSchema();
			flag = (schema == null);
			if (flag)
			{
				schema = connection.GetSchemaName();
			}
			string tableName = table.GetName();
			ExpressionList<string> columns = new ExpressionList<string>();
			try
			{
				ExpressionList<string> range = SqlApiHelpers.ParseCheckColumns(timeCheckColumns, catalog, schema, tableName, ',');
				ExpressionList<string> range2 = SqlApiHelpers.ParseCheckColumns(extraCheckColumns, catalog, schema, tableName, ',');
				columns.AddRange(range);
				columns.AddRange(range2);
			}
			catch (Exception ex)
			{
				flag = (logger != null);
				if (flag)
				{
					logger.Log(2, "", StringFormatter.Format("Warning: {0}", new object[]
					{
						ErrorContext.ar(ex)
					}));
				}
			}
			string[] result = columns.ToTypedArray(typeof(string));
			return result;
		}
		/// <summary>
		/// Reads a separator-split setting of records, configured through L(true) and u(separator).
		/// A record with a null m is a default column named by B. Otherwise B names a table, split
		/// by ExpressionTest.O into either a bare name or catalog, schema and name, and m is that
		/// table's column list. Table keys are built with SqlBuilder.BuildTable and passed through
		/// ErrorContext.Pe, so lookups below must be normalised the same way.
		/// </summary>
		private static ExpressionList<string> ParseCheckColumns(string setting, string catalog, string schema, string tableName, char separator)
		{
			ConnectionInfoParser parser = new ConnectionInfoParser(setting);
			parser.L(true);
			parser.u(separator);
			LicenseRecord row = parser.F();
			ExpressionList<string> defaultColumns = new ExpressionList<string>();
			ObjectMap tableColumns = new ObjectMap();
			SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
			while (row != null)
			{
				bool flag = row.m == null;
				string text;
				if (flag)
				{
					defaultColumns.Add(row.B);
				}
				else
				{
					string[] array = ExpressionTest.O(new SqlTokenizer(row.B));
					string text2 = null;
					string text3 = null;
					string text4;
					bool flag2 = array.Length == 1;
					if (flag2)
					{
						text4 = array[0];
					}
					else
					{
						text2 = array[0];
						text3 = array[1];
						text4 = array[2];
					}
					text = ErrorContext.Pe(sqlBuilder.BuildTable(new SqlTable(text2, text3, text4)));
					tableColumns.p(text, row.m);
				}
				row = parser.F();
			}
			// The lookup tries the most specific key first: catalog.schema.table, then
			// schema.table, then the bare table name, stopping at the first hit. A table with no
			// entry at any level falls back to the default columns.
			string key = ErrorContext.Pe(sqlBuilder.BuildTable(new SqlTable(catalog, schema, tableName)));
			bool flag3 = false;
			bool found = tableColumns.ContainsKey(key);
			if (found)
			{
				flag3 = true;
			}
			found = !flag3;
			if (found)
			{
				key = ErrorContext.Pe(sqlBuilder.BuildTable(new SqlTable(null, schema, tableName)));
				found = tableColumns.ContainsKey(key);
				if (found)
				{
					flag3 = true;
				}
			}
			found = !flag3;
			if (found)
			{
				key = ErrorContext.Pe(sqlBuilder.BuildTable(new SqlTable(tableName)));
				found = tableColumns.ContainsKey(key);
				if (found)
				{
					flag3 = true;
				}
			}
			ExpressionList<string> result;
			found = !flag3;
			if (found)
			{
				result = defaultColumns;
			}
			else
			{
				ExpressionList<string> matchedColumns = new ExpressionList<string>();
				string text5 = (string)tableColumns.O(key);
				// A matched entry may list several columns separated by ';', split through
				// ErrorContext.aL. An entry without ';' is used whole as a single column.
				found = text5.Contains(";");
				if (found)
				{
					string[] array2 = ErrorContext.aL(text5, true, ";");
					found = (array2 != null);
					if (found)
					{
						for (int i = 0; i < array2.Length; i++)
						{
							matchedColumns.Add(array2[i]);
						}
					}
				}
				else
				{
					matchedColumns.Add(text5);
				}
				result = matchedColumns;
			}
			return result;
		}
		/// <summary>
		/// True when comparisons fails fY, which allows every operator. Otherwise it is true only
		/// if one of the pieces from ErrorContext.ah parses to the given type. For the text
		/// "=,LIKE", LIKE gives true and BIGGER gives false. An unrecognised piece parses as
		/// CUSTOM, so it matches a CUSTOM comparison.
		/// </summary>
		public static bool ContainsComparison(string comparisons, ComparisonType comparison)
		{
			bool result;
			bool flag = ErrorContext.fY(comparisons);
			if (flag)
			{
				result = true;
			}
			else
			{
				string[] array = ErrorContext.ah(comparisons, true, ',');
				string[] array2 = array;
				for (int i = 0; i < array2.Length; i++)
				{
					string a2 = array2[i];
					flag = (SqlApiHelpers.ParseComparisonType(a2) == comparison);
					if (flag)
					{
						result = true;
						return result;
					}
				}
				result = false;
			}
			return result;
		}
		/// <summary>
		/// Maps an operator token to a ComparisonType without regard to case, so "like" gives LIKE.
		/// The multi-word forms are spelt with underscores, as in "NOT_IN" and "IS_NOT". Anything
		/// not listed, including "&lt;&gt;" or "NOT IN" with a space, gives CUSTOM.
		/// </summary>
		public static ComparisonType ParseComparisonType(string value)
		{
			bool flag = ErrorContext.EqualsIC(value, "<");
			ComparisonType result;
			if (flag)
			{
				result = ComparisonType.SMALLER;
			}
			else
			{
				flag = ErrorContext.EqualsIC(value, "<=");
				if (flag)
				{
					result = ComparisonType.SMALLER_EQUAL;
				}
				else
				{
					flag = ErrorContext.EqualsIC(value, "=");
					if (flag)
					{
						result = ComparisonType.EQUAL;
					}
					else
					{
						flag = ErrorContext.EqualsIC(value, ">=");
						if (flag)
						{
							result = ComparisonType.BIGGER_EQUAL;
						}
						else
						{
							flag = ErrorContext.EqualsIC(value, ">");
							if (flag)
							{
								result = ComparisonType.BIGGER;
							}
							else
							{
								flag = ErrorContext.EqualsIC(value, "!=");
								if (flag)
								{
									result = ComparisonType.NOT_EQUAL;
								}
								else
								{
									flag = ErrorContext.EqualsIC(value, "LIKE");
									if (flag)
									{
										result = ComparisonType.LIKE;
									}
									else
									{
										flag = ErrorContext.EqualsIC(value, "NOT_IN");
										if (flag)
										{
											result = ComparisonType.NOT_IN;
										}
										else
										{
											flag = ErrorContext.EqualsIC(value, "CONTAINS");
											if (flag)
											{
												result = ComparisonType.CONTAINS;
											}
											else
											{
												flag = ErrorContext.EqualsIC(value, "IN");
												if (flag)
												{
													result = ComparisonType.IN;
												}
												else
												{
													flag = ErrorContext.EqualsIC(value, "IS");
													if (flag)
													{
														result = ComparisonType.IS;
													}
													else
													{
														flag = ErrorContext.EqualsIC(value, "IS_NOT");
														if (flag)
														{
															result = ComparisonType.IS_NOT;
														}
														else
														{
															result = ComparisonType.CUSTOM;
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			return result;
		}
	}
}
