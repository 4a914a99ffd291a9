using System;
using System.Globalization;
using EvdeFen.Sql;
using EngineColumn = EvdeFen.Sql.ColumnInfo;

namespace FacebookConnector
{
	/// <summary>
	/// A point in time as the provider reads and writes it: k is now, H makes one from Unix
	/// seconds, l, N and q parse text, os gives Unix seconds, id formats, V and H give the date and
	/// the time of day.
	/// </summary>
	internal sealed class ProviderDateTime
	{
		private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
		private static readonly string[] Formats = { "yyyy-MM-dd'T'HH:mm:ssK", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFK", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy/MM/dd", "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy" };
		private DateTime value;

		public ProviderDateTime() : this(DateTime.Now)
		{
		}

		public ProviderDateTime(DateTime value)
		{
			this.value = value;
		}

		/// <summary>A time of day given as ticks.</summary>
		public ProviderDateTime(long ticks) : this(new DateTime(ticks))
		{
		}

		public DateTime Value
		{
			get { return value; }
		}

		/// <summary>Now.</summary>
		public static ProviderDateTime k()
		{
			return new ProviderDateTime(DateTime.Now);
		}

		/// <summary>From Unix seconds, in UTC or local time.</summary>
		public static ProviderDateTime H(long seconds, bool utc)
		{
			DateTime t = Epoch.AddSeconds(seconds);
			return new ProviderDateTime(utc ? t : t.ToLocalTime());
		}

		/// <summary>Parses a date text; with strict false a text that is not a date gives null.</summary>
		public static ProviderDateTime N(string text, bool strict, bool assumeUtc)
		{
			DateTime t;
			DateTimeStyles styles = assumeUtc ? DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal : DateTimeStyles.AssumeLocal;
			if (text != null && (DateTime.TryParseExact(text.Trim(), Formats, CultureInfo.InvariantCulture, styles, out t) || DateTime.TryParse(text, CultureInfo.InvariantCulture, styles, out t)))
			{
				return new ProviderDateTime(t);
			}
			if (strict)
			{
				throw new FormatException("Invalid date: " + text);
			}
			return null;
		}

		/// <summary>Parses a date text (the instance parser of N).</summary>
		public ProviderDateTime l(string text, bool strict, bool assumeUtc)
		{
			return N(text, strict, assumeUtc);
		}

		/// <summary>Parses a date text of the given format.</summary>
		public static ProviderDateTime q(string text, string format)
		{
			return new ProviderDateTime(DateTime.ParseExact(text, format, CultureInfo.InvariantCulture));
		}

		/// <summary>Unix seconds.</summary>
		/// <summary>Moves the date by days (j).</summary>
		public void j(int days)
		{
			value = value.AddDays(days);
		}

		public long os()
		{
			DateTime utc = value.Kind == DateTimeKind.Utc ? value : value.ToUniversalTime();
			return (long)(utc - Epoch).TotalSeconds;
		}

		/// <summary>Formatted; an empty format gives the ISO form.</summary>
		public string id(string format)
		{
			return value.ToString(string.IsNullOrEmpty(format) ? "yyyy-MM-dd'T'HH:mm:ss" : format, CultureInfo.InvariantCulture);
		}

		/// <summary>The date.</summary>
		public string V()
		{
			return id("yyyy-MM-dd");
		}

		/// <summary>The time of day.</summary>
		public string H()
		{
			return id("HH:mm:ss");
		}

		public override string ToString()
		{
			return id(null);
		}
	}

	/// <summary>
	/// The columns of a table as operations read them: x counts them, u gives a name, z the type
	/// code, j the table, pf whether it is read-only, C the position of a name, M whether a name
	/// is a column, mR an extra setting of a column (by name or position).
	/// </summary>
	internal sealed class ColumnMetadata : PseudoColumnChecker
	{
		private EngineColumn[] columns;

		public ColumnMetadata() : this(null)
		{
		}

		public ColumnMetadata(EngineColumn[] columns)
		{
			this.columns = columns ?? new EngineColumn[0];
		}

		/// <summary>The columns (F).</summary>
		public EngineColumn[] F()
		{
			return columns;
		}

		/// <summary>Adds a column at the end (j).</summary>
		public void j(EngineColumn column)
		{
			EngineColumn[] grown = new EngineColumn[columns.Length + 1];
			Array.Copy(columns, grown, columns.Length);
			grown[columns.Length] = column;
			columns = grown;
		}

		/// <summary>Keeps the columns whose SchemaName, TableName or ColumnName fits a value (C, mode 5: a LIKE pattern).</summary>
		public void C(int mode, string pattern, string field)
		{
			columns = Array.FindAll(columns, c => MetadataFilter.Matches(MetadataFilter.FieldOf(c, field), mode, pattern));
		}

		/// <summary>Whether the column at a place is a key (pL).</summary>
		public bool pL(int index)
		{
			return columns[index].GetIsKey();
		}

		public EngineColumn E(int index)
		{
			return columns[index];
		}

		public EngineColumn Info(int index)
		{
			return columns[index];
		}

		public int x(string name, string table)
		{
			return C(name);
		}

		public int x()
		{
			return columns.Length;
		}

		public string u(int index)
		{
			return columns[index].GetColumnName();
		}

		public int z(int index)
		{
			return columns[index].GetDataType();
		}

		public string j(int index)
		{
			return columns[index].GetTableName();
		}

		public bool pf(int index)
		{
			return columns[index].GetIsReadonly();
		}

		public int C(string name)
		{
			for (int i = 0; i < columns.Length; i++)
			{
				if (string.Equals(columns[i].GetColumnName(), name, StringComparison.OrdinalIgnoreCase))
				{
					return i;
				}
			}
			return -1;
		}

		public bool M(string name)
		{
			return C(name) >= 0;
		}

		public string mR(int index, string infoName)
		{
			return index < 0 || index >= columns.Length ? null : columns[index].GetExtraInfo(infoName);
		}

		public string mR(string name, string infoName)
		{
			return mR(C(name), infoName);
		}
	}

	/// <summary>Java-style string helpers: u is Substring(start, end), V Substring(start), C equality without case.</summary>
	internal static partial class StringHelper
	{
		/// <summary>Whether a text is null or empty (Df).</summary>
		public static bool Df(string value)
		{
			return string.IsNullOrEmpty(value);
		}

		/// <summary>A text as a flag (Dh): true, yes, on or 1; the default where it is empty.</summary>
		public static bool Dh(string value, bool defaultValue)
		{
			return Strings.xj(value, defaultValue);
		}

		/// <summary>The parts of a comma-separated list (Da), trimmed when asked.</summary>
		public static string[] Da(string value, bool trim)
		{
			return Strings.DN(value, trim, ',');
		}

		public static string u(string value, int start, int end)
		{
			return value.Substring(start, end - start);
		}

		public static string V(string value, int start)
		{
			return value.Substring(start);
		}

		/// <summary>The text of a builder from a position on (W).</summary>
		public static string W(TextBuilder value, int start)
		{
			string text = value.ToString();
			return start >= text.Length ? "" : text.Substring(start);
		}

		public static bool C(string a, string b)
		{
			return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
		}
	}
}
