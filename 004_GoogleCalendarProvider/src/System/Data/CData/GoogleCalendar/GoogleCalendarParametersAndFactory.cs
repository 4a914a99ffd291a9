/*
 * Provides the provider's public ADO.NET types: a parameter, a parameter collection and the
 * factory that creates connections, commands and the other provider objects, plus a hidden
 * DataSync class that reports product identifiers and license state. GoogleCalendarParameter keeps
 * its settings in base-class fields and forwards each property to base-class accessor methods.
 * GoogleCalendarParameterCollection stores parameters in a KeyedCollection keyed by ParameterName,
 * so lookups by name and by position share one ordered list. GoogleCalendarProviderFactory is a
 * process-wide singleton built in its static constructor, which also resolves the type used to
 * answer IServiceProvider requests for Entity Framework provider services.
 */
using EvdeFen.Sql;
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Management;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Permissions;
using System.Windows.Forms;


namespace System.Data.CData.GoogleCalendar
{
    [EditorBrowsable(EditorBrowsableState.Never), ComVisible(false), Browsable(false)]
    public class DataSync
    {
        #region public
        /// <summary>
        /// Writes two fixed identifiers into slots 0 and 1, so infos needs at least two elements.
        /// </summary>
        public static void GetPROD(string[] infos)
        {
            infos[0] = "EGPEA";
            infos[1] = "7285";
        }

        /// <summary>
        /// Fills infos[0..2], so infos needs at least three elements: a status flag, the remaining
        /// days and the text from BuildLicenseText for version 13. An invalid license makes
        /// BuildLicenseText throw out of this method, leaving the preset values "1", "0" and "".
        /// </summary>
        public static void CheckLicense(string[] infos)
        {
            int days = 0;
            var d = new int[1];
            int c = 0;
            infos[0] = "1";
            infos[1] = "0";
            infos[2] = "";
            var ss = new string[1];
            infos[2] = global::GoogleCalendarProvider.LicenseChecker.BuildLicenseText(13, typeof(GoogleCalendarConnection), ref c, ss, d);
            days = d[0];
            // The flag is "2" for zero or fewer days, including the -1 left when BuildLicenseText
            // returns early for a qualifying caller, and "1" otherwise; for example, 30 days gives
            // "1" and "30".
            infos[0] = days <= 0 ? "2" : "1";
            infos[1] = "" + days;
        }
        #endregion
    }
}

namespace System.Data.CData.GoogleCalendar
{
    #region GoogleCalendarParameter
    /// <summary>
    /// The constructors assign the base-class fields directly, and every property reaches them
    /// through base-class methods.
    /// </summary>
    public class GoogleCalendarParameter : global::GoogleCalendarProvider.ParameterBase, global::System.ICloneable
    {
        #region Constructors
        public GoogleCalendarParameter() : this((string)null) { }

        /// <summary>
        /// Each constructor that takes a DbType stores it in asz and sets b to true; the private
        /// constructor leaves asz as DbType.Object with b false.
        /// </summary>
        public GoogleCalendarParameter(string name, DbType dbType) : this(name) { asz = dbType; b = true; }

        /// <summary>
        /// Value-taking constructors set the value through r, the same call the Value setter makes.
        /// </summary>
        public GoogleCalendarParameter(string name, object value) : this(name) { r(value); }

        /// <summary>
        /// The int is boxed and follows the same r path as the object overload.
        /// </summary>
        public GoogleCalendarParameter(string name, int value) : this(name) { r((object)value); }

        public GoogleCalendarParameter(string name, object value, DbType dbType) : this(name) { asz = dbType; b = true; r(value); }
        public GoogleCalendarParameter(string name, System.Data.DbType dbType, int size) : this(name) { asz = dbType; b = true; atb = size; }
        public GoogleCalendarParameter(string name, System.Data.DbType dbType, int size, string sourceColumn) : this(name) { asz = dbType; b = true; atb = size; atc = sourceColumn; }
        public GoogleCalendarParameter(string name, System.Data.DbType dbType, string sourceColumn) : this(name) { asz = dbType; b = true; atc = sourceColumn; }

        /// <summary>
        /// Shared defaults for every public constructor: x and atc null, ata true,
        /// DataRowVersion.Current, Input direction, DbType.Object with b false, and size -1.
        /// </summary>
        GoogleCalendarParameter(string name) { E = name; x = null; atc = null; ata = true; atd = DataRowVersion.Current; p = ParameterDirection.Input; asz = System.Data.DbType.Object; b = false; atb = -1; }
        #endregion
        #region IsParam static method

        public static bool IsParam(string name) { return global::GoogleCalendarProvider.ParameterBase.Y(name); }

        #endregion
        #region Clone

        /// <summary>
        /// Builds the copy through the private constructor with name E and assigns each remaining
        /// field directly, so neither r nor any property setter runs for the clone.
        /// </summary>
        public virtual GoogleCalendarParameter Clone()
        {
            var clone = new GoogleCalendarParameter(E)
            {
                x = x,
                atc = atc,
                ata = ata,
                atd = atd,
                p = p,
                asz = asz,
                b = b,
                atb = atb
            };
            return clone;
        }

        /// <summary>
        /// The explicit ICloneable implementation calls the virtual Clone, so a subclass override
        /// is used here too.
        /// </summary>
        object System.ICloneable.Clone()
        {
            object clone = Clone();
            return clone;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Each property is a thin pass-through to a base-class getter and setter pair; the Value
        /// setter is r, the same method the constructors use.
        /// </summary>
        public override System.Data.DbType DbType { get { var _t = B(); return _t; } set { T(value); } }

        public override System.Data.ParameterDirection Direction { get { var _t = K(); return _t; } set { M(value); } }

        public override bool IsNullable { get { var _t = this.Y(); return _t; } set { v(value); } }

        public override string ParameterName { get { var _t = N(); return _t; } set { J(value); } }

        public override int Size { get { var _t = H(); return _t; } set { e(value); } }

        public override string SourceColumn { get { var _t = a(); return _t; } set { U(value); } }

        public override bool SourceColumnNullMapping { get { var _t = r(); return _t; } set { c(value); } }

        public override System.Data.DataRowVersion SourceVersion { get { var _t = w(); return _t; } set { o(value); } }

        public override object Value { get { var _t = I(); return _t; } set { r(value); } }

        #endregion
    }
    #endregion
    #region GoogleCalendarParameterCollection
    /// <summary>
    /// Parameters live in a private KeyedCollection, so position and name lookups use one ordered
    /// list and names must be unique.
    /// </summary>
    public class GoogleCalendarParameterCollection : global::GoogleCalendarProvider.ParameterCollectionBase
    {
        #region Properties

        public override int Count { get { var _t = _parameters.Count; return _t; } }

        public override bool IsFixedSize { get { var _t = false; return _t; } }

        public override bool IsReadOnly { get { var _t = false; return _t; } }

        public override bool IsSynchronized { get { var _t = false; return _t; } }

        /// <summary>
        /// SyncRoot is null and IsSynchronized is false, so these members give callers no object to
        /// lock on.
        /// </summary>
        public override object SyncRoot { get { var _t = (object)null; return _t; } }

        /// <summary>
        /// Name lookup goes through the KeyedCollection indexer, so an unknown name throws
        /// KeyNotFoundException.
        /// </summary>
        public GoogleCalendarParameter this[string name] { get { var _t = (GoogleCalendarParameter)GetParameter(name); return _t; } set { SetParameter(name, value); } }

        public GoogleCalendarParameter this[int index] { get { var _t = (GoogleCalendarParameter)GetParameter(index); return _t; } set { SetParameter(index, value); } }

        #endregion

        private KeyedCollection<string, GoogleCalendarParameter> _parameters = new MyCollection();
        /// <summary>
        /// Keys each item by its ParameterName when it is added; a later rename does not update the
        /// key, so Contains(string) and the name indexer still use the old name while IndexOf
        /// compares current names.
        /// </summary>
        private sealed class MyCollection : KeyedCollection<string, GoogleCalendarParameter>
        {
            protected override string GetKeyForItem(GoogleCalendarParameter item)
            {
                return item.ParameterName;
            }
        }

        #region Methods

        /// <summary>
        /// Adding appends at the end, so the new index is Count - 1; a non-GoogleCalendarParameter
        /// argument fails the cast, and a duplicate name makes the KeyedCollection throw
        /// ArgumentException.
        /// </summary>
        public override int Add(object googlecalendarParameter)
        {
            var parameter = (GoogleCalendarParameter)googlecalendarParameter;
            _parameters.Add(parameter);

            // returns index of new parameter
            return Count - 1;
        }

        /// <summary>
        /// Creates a parameter with a null value through the name/value constructor, then appends
        /// it with the object Add above.
        /// </summary>
        new public GoogleCalendarParameter Add(string name) { var y = new GoogleCalendarParameter(name, null); Add(y); return y; }

        /// <summary>
        /// Passes DbType.Object explicitly, so unlike Add(name) it goes through a DbType-setting
        /// constructor and sets b to true.
        /// </summary>
        public GoogleCalendarParameter Add(string name, string sourceColumn) { var r = new GoogleCalendarParameter(name, DbType.Object, sourceColumn); Add(r); return r; }

        new public GoogleCalendarParameter Add(string name, object value) { var b = new GoogleCalendarParameter(name, value); Add(b); return b; }

        /// <summary>
        /// Identical to Add(name, value).
        /// </summary>
        new public GoogleCalendarParameter AddWithValue(string name, object value) { var u = new GoogleCalendarParameter(name, value); Add(u); return u; }

        new public GoogleCalendarParameter Add(string name, DbType dbType) { var o = new GoogleCalendarParameter(name, dbType); Add(o); return o; }

        new public GoogleCalendarParameter Add(string name, DbType dbType, int size) { var _ = new GoogleCalendarParameter(name, dbType, size); Add(_); return _; }

        new public GoogleCalendarParameter Add(string name, DbType dbType, int size, string sourceColumn) { var _ = new GoogleCalendarParameter(name, dbType, size, sourceColumn); Add(_); return _; }

        /// <summary>
        /// Each element must be a GoogleCalendarParameter or the foreach cast throws; elements
        /// added before the failing one stay in the collection.
        /// </summary>
        public override void AddRange(Array values)
        {
            foreach (GoogleCalendarParameter value in values)
            {
                _parameters.Add(value);
            }
        }

        public override void Clear()
        {
            // removes all parameters from the collection
            _parameters.Clear();
        }

        /// <summary>
        /// Uses the key dictionary, so it finds a parameter under the name it had when it was
        /// added.
        /// </summary>
        public override bool Contains(string value)
        {
            // returns true if parameter is found in the collection
            var result = _parameters.Contains(value);
            return result;
        }

        /// <summary>
        /// Matches by reference identity, not by name or value, because == on object compares
        /// references.
        /// </summary>
        public override bool Contains(object value)
        {
            // returns true if parameter is found in the collection
            foreach (var parameter in _parameters)
            {
                if (value == parameter)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Copies item i into array slot index + i; for example, three parameters with index 2 fill
        /// slots 2, 3 and 4.
        /// </summary>
        public override void CopyTo(Array array, int index)
        {
            // copies items from the collection, starting at specific index
            for (int i = 0; (i < Count) && (i < (index + array.Length)); i++)
            {
                array.SetValue(this[i], (i + index));
            }
        }

        public override IEnumerator GetEnumerator()
        {
            // gets an enumerator that can iterate through collection
            return _parameters.GetEnumerator();
        }

        protected override DbParameter GetParameter(string parameterName)
        {
            // gets a reference to the wrapped ADO.NET Parameter
            return _parameters[parameterName];
        }

        protected override DbParameter GetParameter(int index)
        {
            // gets a reference to the wrapped ADO.NET Parameter
            return _parameters[index];
        }

        /// <summary>
        /// Linear scan using ordinal, case-sensitive comparison of current names; returns -1 when
        /// no parameter matches.
        /// </summary>
        public override int IndexOf(string parameterName)
        {
            // returns index of parameter
            for (int i = 0; i < Count; i++)
            {
                if (_parameters[i].ParameterName == parameterName)
                {
                    return i;
                }
            }

            return -1;
        }

        public override int IndexOf(object value)
        {
            // returns index of parameter
            return _parameters.IndexOf((GoogleCalendarParameter)value);
        }

        public override void Insert(int index, object value)
        {
            _parameters.Insert(index, (GoogleCalendarParameter)value);
        }

        public override void Remove(object value)
        {
            _parameters.Remove((GoogleCalendarParameter)value);
        }

        /// <summary>
        /// An unknown name makes IndexOf return -1, and RemoveAt(-1) then throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public override void RemoveAt(string parameterName)
        {
            _parameters.RemoveAt(IndexOf(parameterName));
        }

        public override void RemoveAt(int index)
        {
            _parameters.RemoveAt(index);
        }

        /// <summary>
        /// Replaces a parameter in place: removing it and inserting the new one at the same index
        /// keeps its position, while the key dictionary takes the new item's name.
        /// </summary>
        protected override void SetParameter(string parameterName, DbParameter value)
        {
            int index = IndexOf(parameterName);
            if (index >= 0)
            {
                _parameters.RemoveAt(index);
            }
            Insert(index, value);
        }

        /// <summary>
        /// Replacing by position also rekeys the item; a DbParameter of another type fails the
        /// cast.
        /// </summary>
        protected override void SetParameter(int index, DbParameter value)
        {
            _parameters[index] = (GoogleCalendarParameter)value;
        }
        #endregion
    }
    #endregion
}

namespace System.Data.CData.GoogleCalendar
{
	#region GoogleCalendarProviderFactory

	public class GoogleCalendarProviderFactory : global::GoogleCalendarProvider.ProviderFactoryBase, IServiceProvider
	{
		/// <summary>
		/// Null when the DbProviderServices type cannot be loaded, because Type.GetType is called
		/// with throwOnError false.
		/// </summary>
		private static Type dbProviderServicesType;
		public static GoogleCalendarProviderFactory Instance;
		/// <summary>
		/// Runs once before first use of the class, creating the shared Instance and resolving the
		/// provider-services type.
		/// </summary>
		static GoogleCalendarProviderFactory()
		{
			Instance = new GoogleCalendarProviderFactory();
			dbProviderServicesType = Type.GetType("System.Data.Common.DbProviderServices, System.Data.Entity, Version=3.5.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", false);
		}

		#region CreateConnection

		/// <summary>
		/// Each Create method returns a new, independent object; the factory keeps no per-object
		/// state.
		/// </summary>
		public override System.Data.Common.DbConnection CreateConnection()
		{
			return new GoogleCalendarConnection();
		}
		#endregion

		#region CreateCommand

		public override System.Data.Common.DbCommand CreateCommand()
		{
			global::System.Data.Common.DbCommand command = new GoogleCalendarCommand();
			return command;
		}
		#endregion

		#region CreateConnectionStringBuilder

		public override System.Data.Common.DbConnectionStringBuilder CreateConnectionStringBuilder()
		{
			return new GoogleCalendarConnectionStringBuilder();
		}
		#endregion

		#region CreateParameter

		public override System.Data.Common.DbParameter CreateParameter()
		{
			global::System.Data.Common.DbParameter parameter = new GoogleCalendarParameter();
			return parameter;
		}
		#endregion

		#region CreateDataAdapter

		public override System.Data.Common.DbDataAdapter CreateDataAdapter()
		{
			global::System.Data.Common.DbDataAdapter adapter = new GoogleCalendarDataAdapter();
			return adapter;
		}
		#endregion

		#region CreateCommandBuilder

		public override global::System.Data.Common.DbCommandBuilder CreateCommandBuilder()
		{
			global::System.Data.Common.DbCommandBuilder builder = new GoogleCalendarCommandBuilder();
			return builder;
		}
		#endregion


		#region CreateDataSourceEnumerator

		public override global::System.Data.Common.DbDataSourceEnumerator CreateDataSourceEnumerator()
		{
			// Discovery is not supported
			throw new NotSupportedException();
		}
		#endregion


		#region CreatePermission

		public override global::System.Security.CodeAccessPermission CreatePermission(global::System.Security.Permissions.PermissionState state)
		{
			// No permissions supported
			throw new NotSupportedException();
		}

		#endregion

		#region GetInformation

		/// <summary>
		/// Collects twelve named values from ProviderSettings plus a preferred-cache-options entry
		/// keyed by the DbOptions member name; Dictionary.Add would throw if any two keys matched.
		/// </summary>
		public static Dictionary<string, string> GetInformation(string platform)
		{
			var infos = new Dictionary<string, string>();
			infos.Add("Product", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("Product"));
			infos.Add("Version", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("Version"));
			infos.Add("Datasource", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("Datasource"));
			infos.Add("NodeId", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("NodeId"));
			infos.Add("HelpURL", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("HelpURL"));
			infos.Add("SKU", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("SKU"));
			infos.Add("License", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("License"));
			infos.Add("Location", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("Location"));
			infos.Add("Environment", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("Environment"));
			infos.Add("DataSyncVersion", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("DataSyncVersion"));
			infos.Add("DataSyncCategory", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("DataSyncCategory"));
			infos.Add("AppCfg", global::GoogleCalendarProvider.ProviderSettings.GetProviderValue("AppCfg"));
			infos.Add(DbOptions.PreferredCacheOptions.ToString(), global::GoogleCalendarProvider.ProviderConfig.OptionsBuilder.GetConfigAsString(DbOptions.PreferredCacheOptions));
            return infos;
		}
		#endregion

		/// <summary>
		/// When serviceType equals the resolved DbProviderServices type, loads the companion
		/// Entities assembly by its strong name, finds the services type and returns its static
		/// Instance field. Other requests, or a missing type or field, yield null, and
		/// Assembly.Load throws if that assembly cannot be found.
		/// </summary>
		object IServiceProvider.GetService(Type serviceType)
		{
			if (serviceType == dbProviderServicesType)
			{
				var assembly = Assembly.Load("System.Data.CData.GoogleCalendar.Entities, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf");
				var type = assembly.GetType("System.Data.CData.GoogleCalendar.GoogleCalendarProviderServices");
				if (type != null)
				{
					var fi = type.GetField("Instance");
					if (fi != null)
					{
						return fi.GetValue(null);
					}
				}
			}
			return null;
		}

	}
	#endregion
}
