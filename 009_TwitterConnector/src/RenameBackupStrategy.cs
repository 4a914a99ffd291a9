/*
 * Backs a table up by renaming it to the backup name, which frees the original name for the
 * operation. Restore drops whatever now has the original name and renames the backup back. Any old
 * backup table is dropped first, and a failure of that drop is only logged. BackupState moves to
 * BackedUpState after the rename and back to OriginalState after the reverse rename.
 */
using System;
using EvdeFen.Sql;
using EvdeFen.Sql.Util;

namespace Twitter.Connector
{
    //Backup the contents of the table by dropping the backup table, renaming the table to backup table, and performing the operation on the table.
    internal sealed class RenameBackupStrategy : BackupStrategy
    {
        public RenameBackupStrategy(ProviderContext conn, EvdeFen.Sql.ILogger client) : base(conn, client) { }

        public override void BackupTable(SqlTable sqlTable)
        {
            if (!HasBackupState(OriginalState)) {
                return;
            }
            SqlTable sqlTable2 = GetBackupTable(sqlTable);
            try {
                // This clears any table already at the backup name so the rename has a free
                // target.
                TableCommands.Drop(Context, sqlTable2);
            } catch (System.Exception e5) {
                if (Logger != null) {
                    // The failure is logged at level 5 and not rethrown; the rename below decides
                    // whether the backup succeeds.
                    Logger.Log(5, "", "Unable to drop the table '{0}' for backup. Error: {1}", sqlTable.GetFullName(), StringHelper.GetMessage(e5));
                }
            }
            try {
                TableCommands.Rename(Context, sqlTable, sqlTable2);
                BackupState = BackedUpState;
            } catch (System.Exception e7) {
                if (Logger != null) {
                    Logger.Log(2, "", "Unable to rename the table '{0}' for backup. Error: {1}", sqlTable.GetFullName(), StringHelper.GetMessage(e7));
                }
                throw;
            }
        }

        public override void RestoreTable(SqlTable sqlTable)
        {
            if (!HasBackupState(BackedUpState)) {
                return;
            }
            try {
                // Unlike the drop in BackupTable, a failure here is rethrown, because the rename
                // back needs this name to be free.
                TableCommands.Drop(Context, sqlTable);
            } catch (System.Exception e3) {
                if (Logger != null) {
                    Logger.Log(5, "", "Unable to drop the table '{0}' for restoration. Error: {1}", sqlTable.GetFullName(), StringHelper.GetMessage(e3));
                }
                throw;
            }
            SqlTable sqlTable2 = GetBackupTable(sqlTable);
            try {
                TableCommands.Rename(Context, sqlTable2, sqlTable);
                // If the rename fails, the state stays BackedUpState, so a later RestoreTable call
                // starts again from the drop.
                BackupState = OriginalState;
            } catch (System.Exception e5) {
                if (Logger != null) {
                    Logger.Log(2, "", "Unable to rename the backup table back to the table '{0}' for restoration. Error: {1}", sqlTable.GetFullName(), StringHelper.GetMessage(e5));
                }
                throw;
            }
        }
    }
}
