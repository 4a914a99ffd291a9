using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Runtime.Serialization;

namespace System.Data.CData.GoogleCalendar {
	public delegate void RowUpdatingEventHandler(object sender, RowUpdatingEventArgs e);
	public delegate void RowUpdatedEventHandler(object sender, RowUpdatedEventArgs e);
}

namespace GoogleCalendarProvider {
	/// <summary>An error of the provider, with its code.</summary>
	[Serializable]
	public class GoogleCalendarException : DbException {
		internal int code;
		public GoogleCalendarException(int code, string message) : this(code, message, null) { }
		public GoogleCalendarException(int code, string message, Exception innerException) : base("[" + code + "] " + message, innerException) { this.code = code; }
		protected GoogleCalendarException(SerializationInfo info, StreamingContext context) : base(info, context) { }
	}

	/// <summary>Gives the names and the text of a set of schema definitions the provider reads instead of its own.</summary>
	public interface ISchemaDefinition {
		List<string> ListSchemas();
		string GetSchema(string schemaName);
	}

	/// <summary>Formats the provider's messages with the invariant culture.</summary>
	internal static class MessageFormatter {
		public static string Format(string format, params object[] args) {
			return args == null || args.Length == 0 ? format : string.Format(CultureInfo.InvariantCulture, format, args);
		}
		public static KeywordException CreateError(string code, string format, Exception inner, params object[] args) { return new KeywordException(code, Format(format, args), inner); }
		public static KeywordException CreateError(string code, string format, object[] args) { return new KeywordException(code, Format(format, args)); }
	}

	/// <summary>
	/// Turns any error into the provider's GoogleCalendarException: Map keeps a DbException as it
	/// is, Create and FromCode make one from a code, Wrap from another error.
	/// </summary>
	internal static class ExceptionMapper {
		public static Exception Map(Exception e) {
			if (e is DbException) return e;
			KeywordException k = e as KeywordException;
			int code;
			return new GoogleCalendarException(k != null && int.TryParse(k.Code, out code) ? code : 500, e.Message, e);
		}
		public static GoogleCalendarException Create(int code, string message) { return new GoogleCalendarException(code, message); }
		public static GoogleCalendarException Create(int code, string message, Exception inner) { return new GoogleCalendarException(code, message, inner); }
		public static Exception Wrap(Exception e) { return Map(e); }
		public static GoogleCalendarException FromCode(int code) {
			switch (code) {
				case 240: return new GoogleCalendarException(code, "The Connection property has not been initialized.");
				default: return new GoogleCalendarException(code, "The provider failed with code " + code + ".");
			}
		}
	}

	/// <summary>The names of the schema collections the connection serves.</summary>
	internal static class SchemaCollectionNames {
		public static readonly string DataSourceInformation = "DataSourceInformation";
		public static readonly string Databases = "Databases";
		public static readonly string DataTypes = "DataTypes";
		public static readonly string MetaDataCollections = "MetaDataCollections";
		public static readonly string ReservedWords = "ReservedWords";
		public static readonly string Restrictions = "Restrictions";
		public static readonly string ConnectionProperties = "ConnectionProperties";
		public static readonly string Tables = "Tables";
		public static readonly string Columns = "Columns";
		public static readonly string Views = "Views";
		public static readonly string ViewColumns = "ViewColumns";
		public static readonly string Procedures = "Procedures";
		public static readonly string ProcedureParameters = "ProcedureParameters";
		public static readonly string Indexes = "Indexes";
		public static readonly string IndexColumns = "IndexColumns";
		public static readonly string ForeignKeys = "ForeignKeys";
		public static readonly string Users = "Users";
	}

	internal static class StringConstants {
		public const string Empty = "";
	}

	/// <summary>
	/// The designer's editor for the About property: it shows the product name and version.
	/// </summary>
	public class TypeEditorBase : System.Drawing.Design.UITypeEditor {
		public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) {
			return System.Drawing.Design.UITypeEditorEditStyle.Modal;
		}
		protected object ShowAbout(int kind, ITypeDescriptorContext context, IServiceProvider provider, object value) {
			System.Windows.Forms.MessageBox.Show(ProviderSettings.ProductName + " " + ProviderSettings.ProviderVersion, "About");
			return value;
		}
	}

	/// <summary>Where the native connection reads schema definitions from instead of its own.</summary>
	internal interface SchemaDefinitionHandler {
		SimpleList<string> ListSchemaNames();
		string LoadSchema(string name);
	}

	/// <summary>
	/// The base of the provider's parameter: E name, x value, asz type (b: set explicitly), p
	/// direction, atb size (-1 taken from the value), atc source column, ata nullable, atd source
	/// version; the short methods read and write them.
	/// </summary>
	public abstract class ParameterBase : DbParameter {
		internal string E;
		internal object x;
		internal DbType asz = DbType.Object;
		internal bool b;
		internal ParameterDirection p = ParameterDirection.Input;
		internal int atb = -1;
		internal string atc;
		internal bool ata = true;
		internal DataRowVersion atd = DataRowVersion.Current;
		private bool sourceColumnNullMapping;

		/// <summary>Whether a name is a parameter name (it starts with '@').</summary>
		internal static bool Y(string name) {
			if (string.IsNullOrEmpty(name)) throw new ArgumentNullException("name");
			return name.StartsWith("@");
		}

		/// <summary>The name without its '@'.</summary>
		internal string GetQueryName() { return E != null && E.StartsWith("@") ? E.Substring(1) : E; }

		internal DbType B() { return asz; }
		internal void T(DbType value) { asz = value; b = true; }
		internal ParameterDirection K() { return p; }
		internal void M(ParameterDirection value) { p = value; }
		internal bool Y() { return ata; }
		internal void v(bool value) { ata = value; }
		internal string N() { return E; }
		internal void J(string value) { E = value; }
		internal int H() {
			if (atb != -1) return atb;
			if (x is string) return ((string)x).Length;
			if (x is byte[]) return ((byte[])x).Length;
			return 0;
		}
		internal void e(int value) { atb = value; }
		internal string a() { return atc; }
		internal void U(string value) { atc = value; }
		internal bool r() { return sourceColumnNullMapping; }
		internal void c(bool value) { sourceColumnNullMapping = value; }
		internal DataRowVersion w() { return atd; }
		internal void o(DataRowVersion value) { atd = value; }
		internal object I() { return x; }

		/// <summary>Sets the value; a byte array longer than a set size is cut to it.</summary>
		internal void r(object value) {
			byte[] bytes = value as byte[];
			if (bytes != null && atb > 0 && bytes.Length > atb) {
				Array.Resize(ref bytes, atb);
				value = bytes;
			}
			x = value;
		}

		public override void ResetDbType() {
			asz = DbType.Object;
			b = false;
		}
	}

	public abstract class ParameterCollectionBase : DbParameterCollection {
		protected ParameterCollectionBase() { }
	}

	public abstract class ProviderFactoryBase : DbProviderFactory {
		protected ProviderFactoryBase() { }
	}

	/// <summary>A decimal number with its scale and precision.</summary>
	internal class BigDecimalValue {
		private readonly decimal value;
		public BigDecimalValue(decimal value) { this.value = value; }
		public int GetScale() { return (decimal.GetBits(value)[3] >> 16) & 0xFF; }
		public int GetPrecision() { return decimal.Truncate(Math.Abs(value)).ToString(CultureInfo.InvariantCulture).TrimStart('0').Length + GetScale(); }
		public bool IsPositive() { return value >= 0; }
		public string ToDecimalString() { return value.ToString(CultureInfo.InvariantCulture); }
	}
}
