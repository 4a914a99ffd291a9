/*
 * Data reader that keeps the base reader's behaviour. It forwards each property to the base and
 * adds a finalizer that closes the reader.
 */
namespace System.Data.CData.SharePoint
{
    using System;
    using System.Data;
    using System.Data.Common;

    using global::EvdeFen.Sql;
 
    public class SharePointDataReader : SharePointProvider.DataReaderBase
    {

        internal SharePointDataReader(IResultSet results, string schemaTableName)
            : base(results, schemaTableName) {
        }

        /// <summary>
        /// When a reader that was never closed is collected, Close runs from the finalizer thread.
        /// </summary>
        ~SharePointDataReader() {
            Close();
        }

        public event EventHandler Closed;

        public override object this[int ordinal] {
            get {
                return this.GetValue(ordinal);
            }
        }

        /// <summary>
        /// Resolves the column name to an ordinal, then reads through the ordinal indexer, which
        /// calls GetValue.
        /// </summary>
        public override object this[String name] {
            get {
                int ordinal = GetOrdinal(name);
                return this[ordinal];
            }
        }
        
        public override int Depth {
            get {
                return base.Depth;
            }
        }
        public override int FieldCount {
            get {
                return base.FieldCount;
            }
        }
        public override bool HasRows {
            get {
                return base.HasRows;
            }
        }
        public override bool IsClosed {
            get {
                return base.IsClosed;
            }
        }
        public override int RecordsAffected {
            get {
                return base.RecordsAffected;
            }
        }        
        public override int VisibleFieldCount {
            get {
                return base.VisibleFieldCount;
            }
        }
    }
}
