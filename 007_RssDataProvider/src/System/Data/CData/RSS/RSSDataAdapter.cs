/*
 * Fills DataTables and DataSets from an RSSCommand through DbDataAdapter. The typed command
 * properties cast the base class's commands to RSSCommand, so a command of another DbCommand type
 * set through the base makes their getters throw InvalidCastException.
 */
namespace System.Data.CData.RSS
{
    using System.Data.Common;

    /// <summary>Fills a DataTable or DataSet from a command's rows.</summary>
    public class RSSDataAdapter : DbDataAdapter, IDbDataAdapter, IDataAdapter, ICloneable
    {
        public RSSDataAdapter() { }

        public RSSDataAdapter(RSSCommand selectCommand) { SelectCommand = selectCommand; }

        public RSSDataAdapter(string selectCommandText, RSSConnection connection) : this(new RSSCommand(selectCommandText, connection)) { }

        /// <summary>
        /// This builds a new, unopened connection from the string. Fill opens a closed connection
        /// for the read and closes it again.
        /// </summary>
        public RSSDataAdapter(string selectCommandText, string connectionString) : this(selectCommandText, new RSSConnection(connectionString)) { }

        public new RSSCommand SelectCommand
        {
            get { return (RSSCommand)base.SelectCommand; }
            set { base.SelectCommand = value; }
        }

        public new RSSCommand InsertCommand
        {
            get { return (RSSCommand)base.InsertCommand; }
            set { base.InsertCommand = value; }
        }

        public new RSSCommand UpdateCommand
        {
            get { return (RSSCommand)base.UpdateCommand; }
            set { base.UpdateCommand = value; }
        }

        public new RSSCommand DeleteCommand
        {
            get { return (RSSCommand)base.DeleteCommand; }
            set { base.DeleteCommand = value; }
        }

        /// <summary>
        /// Only the select command is copied, through RSSCommand.Clone, so the copy shares its
        /// connection; the insert, update and delete commands are not carried over.
        /// </summary>
        object ICloneable.Clone() => new RSSDataAdapter(SelectCommand == null ? null : (RSSCommand)SelectCommand.Clone());
    }
}
