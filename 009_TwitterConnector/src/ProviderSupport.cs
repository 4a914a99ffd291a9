using System;
using System.Collections.Generic;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace Twitter.Connector
{
    /// <summary>
    /// Licence facts for the provider's information queries. With no licence validator in this
    /// build there is no licence: GetLicenseInfo says so and GetSerialNumber has none to give.
    /// </summary>
    internal static class LicenseManager
    {
        public static string GetLicenseInfo()
        {
            return "No valid license was found.";
        }

        public static string GetSerialNumber(string product, string type, string key)
        {
            throw new System.ComponentModel.LicenseException(typeof(LicenseManager), null, "No valid license was found.");
        }

        public static ConnectionOptions GetDefaultOptions()
        {
            return new ConnectionOptions();
        }
    }

    /// <summary>
    /// The default options of a connection.
    /// </summary>
    internal class ConnectionOptions
    {
    }

    /// <summary>
    /// An identifier of this machine: the first 16 hex digits of the SHA-1 of its name.
    /// </summary>
    internal static class MachineIdentity
    {
        public static string GetNodeId()
        {
            using (SHA1 sha1 = SHA1.Create())
            {
                byte[] hash = sha1.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName));
                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < 8; i++)
                    sb.Append(hash[i].ToString("X2", CultureInfo.InvariantCulture));
                return sb.ToString();
            }
        }
    }

    /// <summary>
    /// The connection properties as rows, read from a flat list of eleven strings a property:
    /// name, description, type, allowed values, default, category, required, value, session
    /// flag, sensitive flag and property name.
    /// </summary>
    internal class PropertyMetadataCollection
    {
        internal static readonly string[] Columns = { "Name", "ShortDescription", "Type", "Values", "Default", "Category", "Required", "Value", "IsSessionProperty", "Sensitive", "PropertyName" };
        private readonly List<ExecutionContext2> rows = new List<ExecutionContext2>();

        public PropertyMetadataCollection(string[] flat)
        {
            for (int i = 0; i + Columns.Length <= flat.Length; i += Columns.Length)
            {
                RecordAdapter row = new RecordAdapter();
                for (int c = 0; c < Columns.Length; c++)
                    row.SetValue(Columns[c], flat[i + c]);
                rows.Add(row);
            }
        }

        /// <summary>The mode of AddRow that adds a row at the end.</summary>
        public const int AppendMode = 0;

        /// <summary>Adds a row of eleven values.</summary>
        public void AddRow(string[] values, int mode)
        {
            RecordAdapter row = new RecordAdapter();
            for (int c = 0; c < Columns.Length && c < values.Length; c++)
                row.SetValue(Columns[c], values[c]);
            rows.Add(row);
        }

        /// <summary>Orders the rows by their connection-string key.</summary>
        public void SortByPropertyName()
        {
            rows.Sort((a, b) => string.Compare(a.GetValue("PropertyName"), b.GetValue("PropertyName"), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The rows.</summary>
        public IResultSink<ExecutionContext2> GetRows()
        {
            IResultSink<ExecutionContext2> sink = new IResultSink<ExecutionContext2>();
            foreach (ExecutionContext2 row in rows)
                sink.Add(row);
            return sink;
        }

        /// <summary>The number of properties.</summary>
        public int Count()
        {
            return rows.Count;
        }

        /// <summary>The property at index.</summary>
        public ExecutionContext2 Get(int index)
        {
            return rows[index];
        }
    }
}
