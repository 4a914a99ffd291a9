/*
 * Saves a table's contents into a companion backup table and later puts them back. Subclasses
 * implement BackupTable and RestoreTable and move BackupState between OriginalState and
 * BackedUpState. DropBackupTable and HasBackupState rely on that shared field. The backup table
 * sits in the same catalog and schema as the original, with a fixed suffix added to its name.
 */
using System;
using EvdeFen.Sql;
using EvdeFen.Sql.Util;

namespace Twitter.Connector
{
    internal abstract class BackupStrategy
    {
        /// <summary>
        /// These values act as bit flags, and HasBackupState tests them with a bitwise AND.
        /// </summary>
        public static readonly int OriginalState = 1;

        public static readonly int BackedUpState = 2;

        protected internal ProviderContext Context;

        protected internal EvdeFen.Sql.ILogger Logger;

        protected internal int BackupState;

        public abstract void BackupTable(SqlTable sqlTable);

        public abstract void RestoreTable(SqlTable sqlTable);

        public BackupStrategy(ProviderContext connection, EvdeFen.Sql.ILogger logger)
        {
            Context = connection;
            Logger = logger;
            BackupState = OriginalState;
        }

        public void DropBackupTable(SqlTable sqlTable)
        {
            // There is nothing to drop unless a backup was taken.
            if (!HasBackupState(BackedUpState)) {
                return;
            }
            SqlTable sqlTable2 = GetBackupTable(sqlTable);
            try {
                TableCommands.Drop(Context, sqlTable2);
                // The state is reset only after a successful drop. A failure is logged and
                // swallowed, so the state stays BackedUpState.
                BackupState = OriginalState;
            } catch (System.Exception e2) {
                if (Logger != null) {
                    Logger.Log(2, "", "Unable to drop the backup table of '{0}'. Error: {1}", sqlTable.GetFullName(), StringHelper.GetMessage(e2));
                }
            }
        }

        public bool HasBackupState(int type)
        {
            // Example: with BackupState 2, type 1 gives 1 & 2 = 0, so false; type 2 gives 2 & 2 =
            // 2, so true.
            return (type & BackupState) > 0;
        }

        protected internal static SqlTable GetBackupTable(SqlTable sqlTable)
        {
            // Example: table "Tweets" gives "Tweets(cdata_backup_table)".
            return new SqlTable(sqlTable.GetCatalog(), sqlTable.GetSchema(), sqlTable.GetName() + "(cdata_backup_table)");
        }
    }
}
