/*
 * Backs a table up by creating a backup table like it and copying every row into it, leaving the
 * original in place to be changed. Restore empties the original, copies the backup rows back and
 * drops the backup table. Each step logs a failure and rethrows it. BackupState moves only once
 * its step finishes, so a second BackupTable call after success does nothing, and RestoreTable
 * does nothing unless a backup was taken.
 */
using System;
using EvdeFen.Sql;
using EvdeFen.Sql.Util;

namespace Twitter.Connector
{
    //Backups the table by creating the backup table and merging the original table. Then to perform the operations on the original table.
    internal sealed class MergeBackupStrategy : BackupStrategy
    {
        public MergeBackupStrategy(ProviderContext connection, EvdeFen.Sql.ILogger logger) : base(connection, logger) { }

        public override void BackupTable(SqlTable sqlTable)
        {
            if (!HasBackupState(OriginalState)) {
                return;
            }
            SqlTable sqlTable2 = GetBackupTable(sqlTable);
            try {
                // The returned table replaces the computed name, so later steps use whatever table
                // CreateTableLike reports.
                sqlTable2 = Context.CreateTableLike(sqlTable, sqlTable2, true);
            } catch (System.Exception e2) {
                if (Logger != null) {
                    Logger.Log(2, "", "Unable to create the backup table of the '{0}' for backup. Error: {1}", sqlTable.GetFullName(), StringHelper.GetMessage(e2));
                }
                throw;
            }
            try {
                TableCommands.CopyRows(Context, sqlTable, sqlTable2);
                // This is set only after the copy completes. If CopyRows fails, the state stays
                // OriginalState even though the backup table already exists.
                BackupState = BackedUpState;
            } catch (System.Exception e4) {
                if (Logger != null) {
                    Logger.Log(2, "", "Unable to merge the original table '{0}' to the backup table for backup. Error: {1}", sqlTable.GetFullName(), StringHelper.GetMessage(e4));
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
                // The original is emptied before the copy back so that rows written after the
                // backup do not remain mixed with the restored ones.
                TableCommands.DeleteRows(Context, sqlTable);
            } catch (System.Exception e2) {
                if (Logger != null) {
                    Logger.Log(2, "", "Unable to clear rows of the original table '{0}'. Error: {1}", sqlTable.GetFullName(), StringHelper.GetMessage(e2));
                }
                throw;
            }
            SqlTable sqlTable2 = GetBackupTable(sqlTable);
            try {
                TableCommands.CopyRows(Context, sqlTable2, sqlTable);
                // DropBackupTable logs and swallows its own failure, so the next line still resets
                // the state even if the backup table remains.
                DropBackupTable(sqlTable);
                BackupState = OriginalState;
            } catch (System.Exception e4) {
                if (Logger != null) {
                    Logger.Log(2, "", "Unable to merge the backup table back to the original table '{0}' for restoration. Error: {1}", sqlTable.GetFullName(), StringHelper.GetMessage(e4));
                }
                throw;
            }
        }
    }
}
