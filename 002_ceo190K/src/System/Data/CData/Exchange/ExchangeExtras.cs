/*
 * Provides the provider's transaction, data adapter, data reader and big-decimal types, plus a
 * license context that finds saved license keys. The transaction forwards a single commit or
 * rollback to its connection. The data adapter keeps four commands, takes its connection from the
 * first that has one and raises row events through the component event list. The data reader
 * forwards typed getters to its base and adds name-based and unsigned overloads by resolving
 * ordinals and casting. The license context loads a serialized key table once, then answers
 * lookups from it by assembly-qualified type name.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;
using System.Data.Common;
using System.Collections;
using System.Data;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.Globalization;
using System.IO;
using System.Net;
using System.Reflection;
using System.Reflection.Emit;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security;
using System.Security.Permissions;
using EvdeFen.ADO.NET.Exchange;

#pragma warning disable 1591

namespace System.Data.CData.Exchange
{

	#region Attributes

	/// <summary>
	/// Allows you to set the candidate values for a given ExchangeConnectionStringBuilder property
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class CandidateValueAttribute : Attribute
	{
		/// <summary>
		/// Holds the comma-separated candidate list as given; the builder's converter splits it on
		/// commas without trimming, so A, B yields A and a second value with a leading space.
		/// </summary>
		private string _value;

		public CandidateValueAttribute(string value)
		{
			_value = value;
		}

		/// <summary>
		/// Allows you to specify the value(s) with which to populate the ComboBox (actually a TypeConverter on the Control end)
		/// </summary>
		public string Value
		{
			get { return _value; }
		}
	}

	/// <summary>
	/// Carries one integer on a property, set as a named argument such as NamedInt = 1;
	/// AttributeUsage allows it once per property and keeps it off overriding properties.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
	public sealed class MyBrowsableAttribute : Attribute
	{
		// This is a constructor
		public MyBrowsableAttribute() {}

		private int namedInt;

		public int NamedInt
		{
			get
			{
				return namedInt;
			}
			set
			{
				namedInt = value;
			}
		}
	}
	#endregion

	#region Transaction
	/// <summary>
	/// Represents one pending transaction on a connection: Commit or Rollback is forwarded to the
	/// connection once, after which both throw InvalidOperationException.
	/// </summary>
	public class ExchangeTransaction : DbTransaction
	{
		private ExchangeConnection connection;
		private bool open;
		private IsolationLevel isolationLevel;

		/// <summary>
		/// With no isolation level given, ReadCommitted is recorded and reported by IsolationLevel.
		/// </summary>
		public ExchangeTransaction(ExchangeConnection connection) : this(connection, System.Data.IsolationLevel.ReadCommitted)
		{
		}

		public ExchangeTransaction(ExchangeConnection connection, IsolationLevel isolationLevel)
		{
			this.connection = connection;
			open = true;
			this.isolationLevel = isolationLevel;
		}

		public override IsolationLevel IsolationLevel
		{
			get
			{
				return isolationLevel;
			}
		}

		public override void Commit()
		{
			if (!open)
			{
				throw new InvalidOperationException(Messages.Format("Transaction has already been committed or is not pending", new object[0]));
			}
			// With a null connection the call only marks the transaction finished.
			if (connection != null)
			{
				connection.CommitTransaction();
			}
			// open is cleared only after the connection call returns, so if CommitTransaction
			// throws, the transaction is still pending and Dispose will try to roll it back.
			open = false;
		}

		public override void Rollback()
		{
			if (!open)
			{
				throw new InvalidOperationException(Messages.Format("Transaction has already been committed or is not pending", new object[0]));
			}
			if (connection != null)
			{
				connection.RollbackTransaction();
			}
			open = false;
		}

		protected override DbConnection DbConnection
		{
			get
			{
				return connection;
			}
		}

		public ExchangeConnection Connection
		{
			get
			{
				return connection;
			}
		}

		protected override void Dispose(bool disposing)
		{
			// Only an explicit Dispose with a pending transaction and a connection rolls back;
			// after Commit or Rollback, or with disposing false, nothing happens.
			if (disposing)
			{
				if (open && null != Connection)
				{
					Rollback();
				}
			}
		}
	}
	#endregion
	#region DataAdapter
	/// <summary>
	/// Keeps select, insert, update and delete commands in four fields that the typed properties
	/// and the explicit IDbDataAdapter members share, so setting either form replaces the same
	/// command.
	/// </summary>
	[Designer("System.Data.CData.Exchange.ExchangeDataAdapterDesigner, System.Data.CData.Exchange.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	[ToolboxItem("System.Data.CData.Exchange.ExchangeDataAdapterToolboxItem, System.Data.CData.Exchange.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	public class ExchangeDataAdapter : DataAdapterBase, IDbDataAdapter, IDataAdapter
	{
		private ExchangeCommand selectCommand;
		private ExchangeCommand insertCommand;
		private ExchangeCommand updateCommand;
		private ExchangeCommand deleteCommand;

		/// <summary>
		/// Provides information other components and designers can use to determine build information.
		/// </summary>
		[Editor(typeof(AboutExchangeConnectionTypeEditor), typeof(UITypeEditor))]
		[Description("Information about the component. Click to visit the product web page.")]
		[ParenthesizePropertyName(true)]
		[DefaultValueAttribute("CData ADO.NET Provider for Exchange 2019 - www.vendor.example")]
		public string About
		{
			// The getter returns a fixed build string and the setter discards what is assigned, so
			// the designer value cannot be edited.
			get { return "CData ADO.NET Provider for Exchange 2019 [Build 7285]"; }
			set { }
		}

		/// <summary>
		/// Provides default constructor for the ExchangeDataAdapter class
		/// </summary>
		public ExchangeDataAdapter()
		{
		}

		/// <summary>
		/// Provides overloaded constructor for the ExchangeDataAdapter class
		/// </summary>
		/// <param name="command">Command to be passed in to the DataAdapter</param>
		public ExchangeDataAdapter(ExchangeCommand command)
		{
			selectCommand = command;
		}

		/// <summary>
		/// Provides overloaded constructor for the ExchangeDataAdapter class
		/// </summary>
		/// <param name="commandText">Command to be passed in to the DataAdapter</param>
		/// <param name="connection">Connection to be passed in to the DataAdapter</param>
		public ExchangeDataAdapter(string commandText, ExchangeConnection connection)
		{ 
			selectCommand = new ExchangeCommand(commandText, connection);
		}

		/// <summary>
		/// Provides overloaded constructor for the ExchangeDataAdapter class
		/// </summary>
		/// <param name="commandText">Command to be passed in to the DataAdapter</param>
		/// <param name="connectionString">Connection string to be passed in to the DataAdapter</param>
		public ExchangeDataAdapter(string commandText, string connectionString)
		{
			// The connection built from the string is held only by the new select command.
			selectCommand = new ExchangeCommand(commandText, new ExchangeConnection(connectionString));
		}

		/// <summary>
		/// Provides batch size to be passed in to the DataAdapter
		/// </summary>
		public override int UpdateBatchSize {
			get {
				return GetUpdateBatchSize();
			}
			set {
				SetUpdateBatchSize(value);
			}
		}

		public ExchangeCommand SelectCommand
		{
			get
			{
				return selectCommand;
			}
			set
			{
				selectCommand = value;
			}
		}

		IDbCommand IDbDataAdapter.SelectCommand
		{
			get
			{
				return selectCommand;
			}
			set
			{
				// The interface setter casts, so an IDbCommand of another type throws
				// InvalidCastException; null passes through and clears the command. The other
				// three interface setters work the same way.
				selectCommand = (ExchangeCommand)value;
			}
		}

		public ExchangeCommand InsertCommand
		{
			get
			{
				return insertCommand;
			}
			set
			{
				insertCommand = value;
			}
		}

		IDbCommand IDbDataAdapter.InsertCommand
		{
			get
			{
				return insertCommand;
			}
			set
			{
				insertCommand = (ExchangeCommand)value;
			}
		}

		public ExchangeCommand UpdateCommand
		{
			get
			{
				return updateCommand;
			}
			set
			{
				updateCommand = value;
			}
		}

		IDbCommand IDbDataAdapter.UpdateCommand
		{
			get
			{
				return updateCommand;
			}
			set
			{
				updateCommand = (ExchangeCommand)value;
			}
		}

		public ExchangeCommand DeleteCommand
		{
			get
			{
				return deleteCommand;
			}
			set
			{
				deleteCommand = value;
			}
		}

		IDbCommand IDbDataAdapter.DeleteCommand
		{
			get
			{
				return deleteCommand;
			}
			set
			{
				deleteCommand = (ExchangeCommand)value;
			}
		}

		protected override RowUpdatedEventArgs CreateRowUpdatedEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping)
		{
			// Both factories return subclasses that add nothing beyond the base event-argument
			// types.
			return new TemplateRowUpdatedEventArgs(dataRow, command, statementType, tableMapping);
		}

		protected override RowUpdatingEventArgs CreateRowUpdatingEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping)
		{
			return new TemplateRowUpdatingEventArgs(dataRow, command, statementType, tableMapping);
		}

		protected override void OnRowUpdating(RowUpdatingEventArgs value)
		{
			// The handler is looked up by the same static key the RowUpdating accessors use;
			// nothing is raised when no handler is registered or the args are null.
			RowUpdatingEventHandler handler = (RowUpdatingEventHandler)Events[EventRowUpdating];
			if ((null != handler) && (null != value))
			{
				handler(this, value);
			}
		}

		protected override void OnRowUpdated(RowUpdatedEventArgs value)
		{
			RowUpdatedEventHandler handler = (RowUpdatedEventHandler)Events[EventRowUpdated];
			if ((null != handler) && (null != value))
			{
				handler(this, value);
			}
		}

		/// <summary>
		/// Checks select, insert, update, then delete and returns the connection of the first
		/// command that exists and has one. For example, with no select command and an insert
		/// command lacking a connection, an update command's connection is returned. Returns null
		/// when none has a connection.
		/// </summary>
		protected override BaseConnection GetConnection()
		{
			if (null != selectCommand && null != selectCommand.Connection)
			{
				return selectCommand.Connection;
			}
			else
				if (null != insertCommand && null != insertCommand.Connection)
				{
					return insertCommand.Connection;
				}
				else
					if (null != updateCommand && null != updateCommand.Connection)
					{
						return updateCommand.Connection;
					}
					else
					if (null != deleteCommand && null != deleteCommand.Connection)
					{
						return deleteCommand.Connection;
					}
					return null;

		}

		/// <summary>
		/// Event keys are compared by reference in the Events list, so each event needs its own
		/// instance, kept for add, remove and raise alike.
		/// </summary>
		private static readonly object EventRowUpdated = new object();
		private static readonly object EventRowUpdating = new object();

		public event RowUpdatingEventHandler RowUpdating
		{
			add
			{
				Events.AddHandler(EventRowUpdating, value);
			}
			remove
			{
				Events.RemoveHandler(EventRowUpdating, value);
			}
		}

		public event RowUpdatedEventHandler RowUpdated
		{
			add
			{
				Events.AddHandler(EventRowUpdated, value);
			}
			remove
			{
				Events.RemoveHandler(EventRowUpdated, value);
			}
		}
	}

	/// <summary>
	/// Class used by ExchangeDataAdapter
	/// </summary>
	internal sealed class TemplateRowUpdatingEventArgs : RowUpdatingEventArgs
	{
		public TemplateRowUpdatingEventArgs(DataRow row, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) : base(row, command, statementType, tableMapping)
		{
		}
	}

	/// <summary>
	/// Class used by ExchangeDataAdapter
	/// </summary>
	internal sealed class TemplateRowUpdatedEventArgs : RowUpdatedEventArgs
	{

		public TemplateRowUpdatedEventArgs(DataRow row, IDbCommand command, StatementType statementType, DataTableMapping tableMapping) : base(row, command, statementType, tableMapping)
		{
		}
	}
	#endregion
	#region DataReader
	public class ExchangeDataReader : DataReaderBase
	{
		/// <summary>
		/// Readers are created only inside the assembly, from a result set, a schema table name and
		/// an integer behavior value handed to the base reader.
		/// </summary>
		internal ExchangeDataReader(global::EvdeFen.Sql.IResultSet results, string schemaTableName, int behavior) : base(results, schemaTableName, behavior) { }

		/// <summary>
		/// The finalizer calls Close, so closing also runs for a reader the caller never closed
		/// once it is collected.
		/// </summary>
		~ExchangeDataReader() { Close(); }

		public event EventHandler Closed {
			add {
				// Subscriptions are stored on the inherited finalClosed delegate; when it fires is
				// up to the base reader.
				finalClosed += value;
			}
			remove {
				finalClosed -= value;
			}
		}

		public override object this[int ordinal]
		{
			get
			{
				return base.GetValue(ordinal);
			}
		}

		public override object this[string name]
		{
			get {
				// Name-based members here resolve the ordinal with GetOrdinal and call the integer
				// version, so they share its conversion and error behavior; an unknown name fails
				// in GetOrdinal.
				return this[base.GetOrdinal(name)];
			}
		}

		public override int Depth {
			get {
				return getDepth();
			}
		}

		public override int FieldCount {
			get {
				return getFieldCount();
			}
		}

		public override bool HasRows
		{
			get
			{
				return hasRows();
			}
		}

		public override bool IsClosed {
			get {
				return isClosed();
			}
		}

		public override int RecordsAffected {
			get {
				return getRecordsAffected();
			}
		}

		public override int VisibleFieldCount
		{
			get
			{
				return base.VisibleFieldCount;
			}
		}

		public override bool Read()
		{
			return base.Read();
		}

		public override bool NextResult()
		{
			return base.NextResult();
		}

		public override DataTable GetSchemaTable()
		{
			return base.GetSchemaTable();
		}

		public override void Close()
		{
			base.Close();
		}

		public override string GetName(int ordinal)
		{
			return base.GetName(ordinal);
		}

		public override object GetValue(int ordinal)
		{
			return base.GetValue(ordinal);
		}

		public object GetValue(string name)
		{
			return GetValue(GetOrdinal(name));
		}

		public override int GetValues(object[] values)
		{
			return base.GetValues(values);
		}

		public override bool IsDBNull(int ordinal)
		{
			return base.IsDBNull(ordinal);
		}

		public bool IsDBNull(string name)
		{
			return IsDBNull(GetOrdinal(name));
		}

		public override Type GetFieldType(int ordinal)
		{
			return base.GetFieldType(ordinal);
		}

		public Type GetFieldType(string name)
		{
			return GetFieldType(GetOrdinal(name));
		}

		public override string GetDataTypeName(int ordinal)
		{
			return base.GetDataTypeName(ordinal);
		}

		public string GetDataTypeName(string name)
		{
			return GetDataTypeName(GetOrdinal(name));
		}

		public override bool GetBoolean(int ordinal)
		{
			return base.GetBoolean(ordinal);
		}

		public bool GetBoolean(string name)
		{
			return GetBoolean(GetOrdinal(name));
		}

		public override byte GetByte(int ordinal)
		{
			return base.GetByte(ordinal);
		}

		public byte GetByte(string name)
		{
			return GetByte(GetOrdinal(name));
		}

		public sbyte GetSByte(int ordinal)
		{
			// The unsigned byte is cast to sbyte, which wraps in the default unchecked context: a
			// stored 200 reads as -56.
			return (sbyte)base.GetByte(ordinal);
		}

		public sbyte GetSByte(string name)
		{
			return (sbyte)GetByte(GetOrdinal(name));
		}

		public override char GetChar(int ordinal)
		{
			return base.GetChar(ordinal);
		}

		public char GetChar(string name)
		{
			return GetChar(GetOrdinal(name));
		}

		public override DateTime GetDateTime(int ordinal)
		{
			return base.GetDateTime(ordinal);
		}

		public DateTime GetDateTime(string name)
		{
			return GetDateTime(GetOrdinal(name));
		}

		public TimeSpan GetTimeSpan(int ordinal)
		{
			// DbDataReader has no TimeSpan getter to override, so this reads through the inherited
			// getTimeSpan helper.
			return getTimeSpan(ordinal);
		}

		public TimeSpan GetTimeSpan(string name)
		{
			return getTimeSpan(GetOrdinal(name));
		}

		public override decimal GetDecimal(int ordinal)
		{
			return base.GetDecimal(ordinal);
		}

		public decimal GetDecimal(string name)
		{
			return GetDecimal(GetOrdinal(name));
		}

		public override double GetDouble(int ordinal)
		{
			return base.GetDouble(ordinal);
		}

		public double GetDouble(string name)
		{
			return GetDouble(GetOrdinal(name));
		}

		public override float GetFloat(int ordinal)
		{
			return base.GetFloat(ordinal);
		}

		public float GetFloat(string name)
		{
			return GetFloat(GetOrdinal(name));
		}

		public override Guid GetGuid(int ordinal)
		{
			return base.GetGuid(ordinal);
		}

		public Guid GetGuid(string name)
		{
			return GetGuid(GetOrdinal(name));
		}

		public override short GetInt16(int ordinal)
		{
			return base.GetInt16(ordinal);
		}

		public short GetInt16(string name)
		{
			return GetInt16(GetOrdinal(name));
		}

		public override int GetInt32(int ordinal)
		{
			return base.GetInt32(ordinal);
		}

		public int GetInt32(string name)
		{
			return GetInt32(GetOrdinal(name));
		}

		public override long GetInt64(int ordinal)
		{
			return base.GetInt64(ordinal);
		}

		public long GetInt64(string name)
		{
			return GetInt64(GetOrdinal(name));
		}

		public ushort GetUInt16(int ordinal)
		{
			// The signed 16-bit value is reinterpreted by the cast: a stored -1 reads as 65535 in
			// the default unchecked context, and GetUInt32 and GetUInt64 wrap the same way.
			return (ushort)base.GetInt16(ordinal);
		}

		public ushort GetUInt16(string name)
		{
			return (ushort)GetInt16(GetOrdinal(name));
		}

		public uint GetUInt32(int ordinal)
		{
			return (uint)base.GetInt32(ordinal);
		}

		public uint GetUInt32(string name)
		{
			return (uint)GetInt32(GetOrdinal(name));
		}

		public ulong GetUInt64(int ordinal)
		{
			return (ulong)base.GetInt64(ordinal);
		}

		public ulong GetUInt64(string name)
		{
			return (ulong)GetInt64(GetOrdinal(name));
		}

		public override string GetString(int ordinal)
		{
			return base.GetString(ordinal);
		}

		public string GetString(string name)
		{
			return GetString(GetOrdinal(name));
		}

		public override int GetOrdinal(string name)
		{
			return base.GetOrdinal(name);
		}

		public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length)
		{
			return base.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
		}

		public long GetBytes(string name, long dataOffset, byte[] buffer, int bufferOffset, int length)
		{
			return GetBytes(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
		}

		public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length)
		{
			return base.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
		}

		public long GetChars(string name, long dataOffset, char[] buffer, int bufferOffset, int length)
		{
			return GetChars(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
		}

		public CDataBigDecimal GetBigDecimal(int ordinal)
		{
			// Each call wraps the base reader's big-decimal value in a new wrapper object.
			return new CDataBigDecimal(this.getBigDecimal(ordinal));
		}

		public CDataBigDecimal GetBigDecimal(string name)
		{
			return GetBigDecimal(GetOrdinal(name));
		}

		public override System.Collections.Generic.List<global::EvdeFen.Sql.SQLWarning> GetWarnings()
		{
			return base.GetWarnings();
		}

		public override void ClearWarnings()
		{
			base.ClearWarnings();
		}
	}

	/// <summary>
	/// Read-only view over an internal big-decimal value: code outside the assembly cannot
	/// construct one and can only read scale, precision, sign and string form, each forwarded to
	/// the wrapped value.
	/// </summary>
	public class CDataBigDecimal
	{
		private BigDecimal _bigDecimal;

		internal CDataBigDecimal(BigDecimal bigDecimal)
		{
			_bigDecimal = bigDecimal;
		}

		public int GetScale()
		{
			return _bigDecimal.getScale();
		}
		public int GetPrecision()
		{
			return _bigDecimal.getPrecision();
		}
		public bool IsPositive()
		{
			return _bigDecimal.isPositive();
		}
		public override string ToString()
		{
			return _bigDecimal.toString();
		}
	}
	#endregion 
}

namespace EvdeFen.ADO.NET.Exchange {
	#region Licensing
	/// <summary>
	/// License context that loads saved license keys lazily on the first lookup; savedLicenseKeys,
	/// keyed by assembly-qualified type name, stays null until that search finishes, and
	/// LoadLicenses sets it directly.
	/// </summary>
	internal sealed class bEW : LicenseContext {
		internal Hashtable savedLicenseKeys;

		/// <summary>
		/// When no resource assembly is given and the app domain names a license file, that file is
		/// read. Without such a file, .licenses resources of the entry assembly are searched, or
		/// those of loaded assemblies when there is no entry assembly. An empty table is stored
		/// when all of these fail, so the search runs once and lookups return null.
		/// </summary>
		public override string GetSavedLicenseKey(Type type, Assembly resourceAssembly) {
			if(null == this.savedLicenseKeys) {
				Uri licenseUri = null;
				if(null == resourceAssembly) {
					string licenseFile = AppDomain.CurrentDomain.SetupInformation.LicenseFile;
					string applicationBase;
					FileIOPermission permission = new FileIOPermission(PermissionState.Unrestricted);
					// The unrestricted file assert covers only the read of ApplicationBase and is
					// reverted in finally, even if that read throws.
					permission.Assert();
					try {
						applicationBase = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
					}
					finally {
						CodeAccessPermission.RevertAssert();
					}
					if((null != licenseFile) && (null != applicationBase)) {
						// The license file name is resolved against the application base, so a
						// relative name points into the application directory.
						licenseUri = new Uri(new Uri(applicationBase), licenseFile);
					}
				}
				if((null == licenseUri) && (null == resourceAssembly)) {
					// The entry assembly can be null, for example in a domain started from
					// unmanaged code, and then every loaded assembly is scanned instead.
					resourceAssembly = Assembly.GetEntryAssembly();
					if(null == resourceAssembly) {
						Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies();
						foreach(Assembly assembly in assemblies) {
							// Dynamic assemblies are skipped because reading their code base is
							// not supported.
							if(assembly is AssemblyBuilder) {
								continue;
							}
							// The resource is named after the assembly file: an assembly at
							// C:\app\Tool.exe is searched for Tool.exe.licenses, exact case first,
							// then ignoring case, and TOOL.EXE becomes the key the stored data
							// must carry.
							string fileName = new Uri(assembly.EscapedCodeBase, true).LocalPath;
							fileName = new FileInfo(fileName).Name;
							Stream stream = assembly.GetManifestResourceStream(fileName + ".licenses");
							if(null == stream) {
								stream = this.FindResourceStream(assembly, fileName + ".licenses");
							}
							if(null != stream) {
								this.LoadLicenses(stream, fileName.ToUpper(CultureInfo.InvariantCulture), this);
								// The first assembly that yields any stream ends the scan, even if
								// its data then fails the key check.
								break;
							}
						}
					}
					else {
						string fileName = new Uri(resourceAssembly.EscapedCodeBase, true).LocalPath;
						fileName = new FileInfo(fileName).Name;
						string resourceName = fileName + ".licenses";
						Stream stream = resourceAssembly.GetManifestResourceStream(resourceName);
						if(null == stream) {
							// Same case-insensitive fallback as FindResourceStream, written inline
							// for the entry assembly.
							string foundName = null;
							CompareInfo compareInfo = CultureInfo.InvariantCulture.CompareInfo;
							foreach(string name in resourceAssembly.GetManifestResourceNames()) {
								if(0 == compareInfo.Compare(name, resourceName, CompareOptions.IgnoreCase)) {
									foundName = name;
									break;
								}
							}
							if(null != foundName) {
								stream = resourceAssembly.GetManifestResourceStream(foundName);
							}
						}
						if(null != stream) {
							this.LoadLicenses(stream, fileName.ToUpper(CultureInfo.InvariantCulture), this);
						}
					}
				}
				// The file is read only when a license URI was built and nothing above loaded
				// keys.
				if((null != licenseUri) && (null == this.savedLicenseKeys)) {
					Stream stream = OpenLicenseStream(licenseUri);
					if(null != stream) {
						string[] segments = licenseUri.Segments;
						// The key is the last URI segment up to its final dot, so
						// Tool.exe.licenses gives TOOL.EXE; a segment with no dot makes Substring
						// throw ArgumentOutOfRangeException.
						string lastSegment = segments[segments.Length - 1];
						string assemblyName = lastSegment.Substring(0, lastSegment.LastIndexOf("."));
						this.LoadLicenses(stream, assemblyName.ToUpper(CultureInfo.InvariantCulture), this);
					}
				}
				if(null == this.savedLicenseKeys) {
					// An empty table marks the search done: later calls skip to the lookup, and
					// unknown types get null from the Hashtable.
					this.savedLicenseKeys = new Hashtable();
				}
			}
			return (string) this.savedLicenseKeys[type.AssemblyQualifiedName];
		}

		/// <summary>
		/// Returns the resource whose name matches resourceName ignoring case under the invariant
		/// culture; with no match the original name is requested and GetManifestResourceStream
		/// returns null.
		/// </summary>
		private Stream FindResourceStream(Assembly assembly, string resourceName) {
			CompareInfo compareInfo = CultureInfo.InvariantCulture.CompareInfo;
			foreach(string name in assembly.GetManifestResourceNames()) {
				if(0 == compareInfo.Compare(name, resourceName, CompareOptions.IgnoreCase)) {
					resourceName = name;
					break;
				}
			}
			return assembly.GetManifestResourceStream(resourceName);
		}

		/// <summary>
		/// The stream must hold a serialized object array of the key string followed by the key
		/// table. The table is stored on context only when the first element equals cryptoKey
		/// exactly, including case; otherwise context keeps its current keys. A second element that
		/// isn't a Hashtable throws InvalidCastException.
		/// </summary>
		internal void LoadLicenses(Stream stream, string cryptoKey, bEW context) {
			IFormatter formatter = new BinaryFormatter();
			// Both stack-walk modifiers set here are undone in the finally block whether or not
			// Deserialize throws.
			new SecurityPermission(SecurityPermissionFlag.SerializationFormatter).PermitOnly();
			new SecurityPermission(SecurityPermissionFlag.SerializationFormatter).Assert();
			object deserialized;
			try {
				deserialized = formatter.Deserialize(stream);
			}
			finally {
				CodeAccessPermission.RevertAssert();
				CodeAccessPermission.RevertPermitOnly();
			}
			if(deserialized is object[]) {
				object[] values = (object[]) deserialized;
				if((values[0] is string) && (((string) values[0]) == cryptoKey)) {
					context.savedLicenseKeys = (Hashtable) values[1];
				}
			}
		}

		/// <summary>
		/// Opens the URI with WebClient, which reads file URIs as well as web ones, under an
		/// unrestricted assert reverted in finally. Any exception while opening is swallowed and
		/// yields null, leaving keys unloaded.
		/// </summary>
		private static Stream OpenLicenseStream(Uri licenseUri) {
			Stream stream = null;
			PermissionSet set = new PermissionSet(PermissionState.Unrestricted);
			set.Assert();
			try {
				try {
					stream = new WebClient().OpenRead(licenseUri.ToString());
				}
				catch(Exception) {
				}
			}
			finally {
				CodeAccessPermission.RevertAssert();
			}
			return stream;
		}
	}
	#endregion

}
