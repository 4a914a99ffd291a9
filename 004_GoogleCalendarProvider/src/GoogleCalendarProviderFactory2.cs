/*
 * Supplies this provider's ADO.NET factory. The static constructor builds one shared instance, and
 * callers reach it through Instance because the constructor is private. Each Create method returns
 * a new provider object, and the factory keeps no other state.
 */
using System.Data.Common;
using GoogleCalendarProvider;


namespace GoogleCalendarProvider {
	internal class GoogleCalendarProviderFactory2 : System.Data.Common.DbProviderFactory {
		/// <summary>
		/// Filled by the static constructor before any static member of the class is first used.
		/// </summary>
		public static GoogleCalendarProviderFactory2 Instance = null;
		public static object SyncRoot = new object();

		private GoogleCalendarProviderFactory2() : base() {
		}

		/// <summary>
		/// Runs once before first use. The lock on SyncRoot and the null check mean Instance is
		/// only assigned while it is still null.
		/// </summary>
		static GoogleCalendarProviderFactory2() {
			lock(GoogleCalendarProviderFactory2.SyncRoot) {
				if(GoogleCalendarProviderFactory2.Instance==null) {
					Instance = new GoogleCalendarProviderFactory2();
				}
			}
		}


		/// <summary>
		/// Reports false, so generic ADO.NET callers are told not to ask this factory for a
		/// data-source enumerator.
		/// </summary>
		public override bool CanCreateDataSourceEnumerator {
			get {
				bool res = false;
				return res;
			}
		}


		public override DbCommand CreateCommand() {
			System.Data.Common.DbCommand commandobj = (new GoogleCalendarCommand2());
			return commandobj;
		}

		public override DbCommandBuilder CreateCommandBuilder() {
			DbCommandBuilder commandbuilderobj = (new GoogleCalendarCommandBuilder2());
			return commandbuilderobj;
		}

		public override DbConnection CreateConnection() {
			System.Data.Common.DbConnection connectionobj = (new GoogleCalendarConnection2());
			return connectionobj;
		}

		public override DbDataAdapter CreateDataAdapter() {
			System.Data.Common.DbDataAdapter dataadapterobj = (new GoogleCalendarDataAdapter2());
			return dataadapterobj;
		}

		public override DbDataSourceEnumerator CreateDataSourceEnumerator() {
			System.Data.Common.DbDataSourceEnumerator rowUpdatingobj = (new GoogleCalendarDataSourceEnumerator());
			return rowUpdatingobj;
		}

		public override DbParameter CreateParameter() {
			System.Data.Common.DbParameter eventargs = (new GoogleCalendarParameter2());
			return eventargs;
		}

		public override DbConnectionStringBuilder CreateConnectionStringBuilder() {
			DbConnectionStringBuilder connectionstringbuilder = (new GoogleCalendarConnectionStringBuilder2());
			return connectionstringbuilder;
		}
	}
}
