/*
 * Adapts DbDataAdapter to the Twitter classes. The constructors build or take the select command.
 * The four command properties hide the base ones with TwitterCommand-typed versions over the same
 * base storage.
 */
using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.Twitter
{
    /// <summary>
    /// Fills a DataSet from Twitter and writes its changes back with the insert, update and
    /// delete commands.
    /// </summary>
    public class TwitterDataAdapter : DbDataAdapter, IDbDataAdapter
    {
        public TwitterDataAdapter()
        {
        }

        public TwitterDataAdapter(TwitterCommand command)
        {
            SelectCommand = command;
        }

        public TwitterDataAdapter(string commandText, TwitterConnection connection)
        {
            SelectCommand = new TwitterCommand(commandText, connection);
        }

        /// <summary>
        /// Builds a new TwitterConnection from the string, so each adapter made this way has a
        /// connection of its own.
        /// </summary>
        public TwitterDataAdapter(string commandText, string connectionString)
        {
            SelectCommand = new TwitterCommand(commandText, new TwitterConnection(connectionString));
        }

        public new TwitterCommand SelectCommand
        {
            // The cast throws InvalidCastException if the base property was given another
            // DbCommand type through the base class.
            get { return (TwitterCommand)base.SelectCommand; }
            set { base.SelectCommand = value; }
        }

        public new TwitterCommand InsertCommand
        {
            get { return (TwitterCommand)base.InsertCommand; }
            set { base.InsertCommand = value; }
        }

        public new TwitterCommand UpdateCommand
        {
            get { return (TwitterCommand)base.UpdateCommand; }
            set { base.UpdateCommand = value; }
        }

        public new TwitterCommand DeleteCommand
        {
            get { return (TwitterCommand)base.DeleteCommand; }
            set { base.DeleteCommand = value; }
        }
    }
}
