using System;
using System.Collections.Generic;

namespace SshTransport
{
	/// <summary>
	/// One row of a provider-made result: values by column name; GetText reads a value as text, SetValue sets one.
	/// </summary>
	internal class MetadataRow
	{
		private readonly Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

		/// <summary>A value as text.</summary>
		public string GetText(string name)
		{
			object value = Value(name);
			return value == null ? null : value as string ?? Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
		}

		public object Value(string name)
		{
			object value;
			return values.TryGetValue(name, out value) ? value : null;
		}

		public void SetValue(string name, object value) { values[name] = value; }
	}

	/// <summary>
	/// The connection settings described for sys_connection_props: records of 11 strings (Name,
	/// ShortDescription, Type, Values, Default, Category, Required, Value, IsSessionProperty,
	/// IsSensitive, PropertyName), one row per record.
	/// </summary>
	internal sealed class ConnectionPropertyList
	{
		public static readonly string[] Fields = { "Name", "ShortDescription", "Type", "Values", "Default", "Category", "Required", "Value", "IsSessionProperty", "IsSensitive", "PropertyName" };

		private readonly List<MetadataRow> rows = new List<MetadataRow>();

		public ConnectionPropertyList(string[] records)
		{
			for (int start = 0; start + Fields.Length <= records.Length; start += Fields.Length)
			{
				MetadataRow row = new MetadataRow();
				for (int i = 0; i < Fields.Length; i++)
				{
					row.SetValue(Fields[i], Fields[i] == "Required" ? (object)SecurityHelpers.ParseBool(records[start + i], false) : records[start + i]);
				}
				rows.Add(row);
			}
		}

		public int GetCount() { return rows.Count; }
		public MetadataRow GetAt(int index) { return rows[index]; }


		/// <summary>Adds a record of values under the fields.</summary>
		public void AddRecord(string[] record, string[] fields)
		{
			MetadataRow row = new MetadataRow();
			for (int i = 0; i < fields.Length && i < record.Length; i++) row.SetValue(fields[i], record[i]);
			rows.Add(row);
		}

		/// <summary>Done adding: the list keeps no spare room.</summary>
		public void TrimExcess() { rows.TrimExcess(); }

		/// <summary>The rows, as the metadata tables list them.</summary>
		public ParameterCollection<MetadataRow> ToRows()
		{
			ParameterCollection<MetadataRow> result = new ParameterCollection<MetadataRow>();
			result.AddRange(rows);
			return result;
		}
	}

	/// <summary>
	/// Maps table names to schemas for the connection (set through MySQLConnection.SetSchemaDefinition).
	/// </summary>
	internal class SchemaDefinitionBase
	{
	}

	/// <summary>
	/// Table and procedure scripts a provider carries for its schema. The MySQL provider reads its
	/// schema from the server, so it carries none.
	/// </summary>
	internal sealed class ProviderSchema
	{
	}
}

namespace SshTransport
{
	/// <summary>
	/// A result that is read by the provider's data access (MySqlResultSet).
	/// </summary>
	internal interface IResultReader
	{
	}
}
