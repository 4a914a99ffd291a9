using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Security.Permissions;
using EvdeFen.Sql;
using FacebookConnector;

#pragma warning disable 1591
namespace FacebookConnector
{
    /// <summary>
    /// Event data carrying an integer code and a message, both fixed at construction and exposed
    /// read-only.
    /// </summary>
    public class StatusEventArgs : EventArgs
    {
        int code;
        string message;
        public StatusEventArgs(int code, string message)
        {
            this.code = code;
            this.message = message;
        }
        public int Code { get {  int result = this.code;  return result; } }
        public string Message { get {  string result = message;  return result; } }
    }
    /// <summary>
    /// Adapter base that queues update commands and sends them as one batch through an
    /// IBatchOperationMgr taken from the subclass's connection; identifiers returned by AddToBatch
    /// are positions in the queue and are reused as positions in the manager.
    /// </summary>
    public abstract class BatchingDataAdapter : DbDataAdapter
    {
        /// <summary>
        /// Stored only through SetBatchSize and returned by GetBatchSize; Update never reads it, it
        /// only checks batchSizeSet to decide whether to overwrite UpdateBatchSize from connection
        /// settings.
        /// </summary>
        int batchSize;
        /// <summary>
        /// Created lazily by the first ExecuteBatch and kept through ClearBatch, so later batches
        /// in the same Update reuse it; only TerminateBatching drops it.
        /// </summary>
        IBatchOperationMgr batchManager;
        /// <summary>
        /// batchCommands and batchParameters are parallel: entry i of each belongs to the same
        /// command, and i is the identifier AddToBatch returns.
        /// </summary>
        IList<IDbCommand> batchCommands;
        IList<QueryParameterCollection> batchParameters;
        /// <summary>
        /// Subclasses supply the connection; a null result skips the batch-size lookup in Update
        /// and leaves batchManager unset in CreateBatchManager.
        /// </summary>
        protected abstract ConnectionBase GetConnection();
        internal Int32 GetBatchSize()
        {
            Int32 result = batchSize;
            return result;
        }

        /// <summary>
        /// Zero is accepted and negatives throw; a successful call sets batchSizeSet for good,
        /// since nothing resets it, and does not itself change UpdateBatchSize.
        /// </summary>
        internal void SetBatchSize(Int32 value)
        {
            bool valid = 0 <= value;
            if(!valid)
            {
                throw new ArgumentOutOfRangeException("value");
            }

            this.batchSizeSet = true;
            batchSize = value;
        }

        /// <summary>
        /// Builds fresh empty lists for each batching session, replacing any left from before.
        /// </summary>
        protected override void InitializeBatching()
        {
            this.batchCommands = new List<IDbCommand>();
            batchParameters = new List<QueryParameterCollection>();
        }
        /// <summary>
        /// The cast requires every queued command to derive from ProviderCommandBase.
        /// DeriveParameters is called now and its result stored beside the command, and
        /// AddCommandsToBatch later passes this stored collection instead of calling
        /// DeriveParameters again.
        /// </summary>
        protected override Int32 AddToBatch(IDbCommand command)
        {
            this.batchCommands.Add(command);
            batchParameters.Add(((ProviderCommandBase)((object)command)).DeriveParameters());
            // The identifier is the new command's queue position: the third command added returns
            // 2.
            int index = this.batchCommands.Count - 1;
            return index;
        }
        /// <summary>
        /// Empties both lists and the manager's own batch but keeps the manager object, so the next
        /// ExecuteBatch reuses it.
        /// </summary>
        protected override void ClearBatch()
        {
            this.batchCommands.Clear();
            batchParameters.Clear();
            if(batchManager != null)
            {
                batchManager.ClearBatch();
            }
        }
        /// <summary>
        /// Pushes every queued command into the manager, executes, and adds up the affected-row
        /// counts while checking each position for an error. For results {1, 0, 2} with an error
        /// only at position 1, the total reaches 3 but the error from position 1 is thrown and no
        /// count is returned; with no errors 3 is returned.
        /// </summary>
        protected override Int32 ExecuteBatch()
        {
            if(batchManager == null)
            {
                // CreateBatchManager reads batchCommands[0], so at least one command must be
                // queued when the manager is first needed.
                CreateBatchManager();
            }
            // Each position in the manager lines up with the command identifier because commands
            // are added in queue order into a batch that ClearBatch emptied.
            AddCommandsToBatch();
            int[] results;
            results = batchManager.ExecuteBatch();
            int total;
            total = 0;
            int batchIndex;
            batchIndex = 0;
            Exception firstError;
            firstError = null;
            // batchIndex is kept beside the foreach so that each count is paired with the error at
            // the same batch position.
            foreach(int affected in results)
            {
                total += affected;
                Exception error;
                error = batchManager.GetBatchError(batchIndex);
                batchIndex++;
                if(error != null)
                {
                    if(firstError == null)
                    {
                        firstError = error;
                    }
                }
            }

            // Only the first error found is thrown; errors at later positions stay in the manager,
            // where GetBatchedRecordsAffected can still read them.
            if(firstError != null)
            {
                throw firstError;
            }

            int result;
            result = total;
            return result;
        }
        /// <summary>
        /// Drops the manager and both lists, so the next session gets new lists from
        /// InitializeBatching and a new manager from ExecuteBatch.
        /// </summary>
        protected override void TerminateBatching()
        {
            batchManager = null;
            this.batchCommands = null;
            batchParameters = null;
        }
        /// <summary>
        /// Checks the identifier against the manager's batch count, then reads the parameter from
        /// the command's live Parameters collection, not from the collection saved by AddToBatch.
        /// </summary>
        protected override IDataParameter GetBatchedParameter(Int32 commandIdentifier, Int32 parameterIndex)
        {
            this.ValidateCommandIdentifier(commandIdentifier);
            IDbCommand command;
            command = this.batchCommands[commandIdentifier];
            int parameterCount;
            // A null Parameters collection counts as zero parameters, so every parameterIndex is
            // then rejected.
            parameterCount = ((command.Parameters == null)?0 : command.Parameters.Count);
            bool valid;
            valid = parameterIndex >= 0 && parameterIndex < parameterCount;
            if(!valid)
            {
                throw new System.ArgumentOutOfRangeException("parameterIndex");
            }

            IDataParameter parameter;
            // The non-generic IList cast indexes the collection by position; parameterIndex has
            // already been checked to lie in 0..count-1.
            parameter = ((IDataParameter)((System.Collections.IList)command.Parameters)[parameterIndex]);
            return parameter;
        }
        /// <summary>
        /// Always reports success; the count and error come straight from the manager for that
        /// identifier, with no range check here and with batchManager required to exist.
        /// </summary>
        protected override bool GetBatchedRecordsAffected(Int32 commandIdentifier, out Int32 recordsAffected, out Exception error)
        {
            recordsAffected = batchManager.GetBatchAffectedRows(commandIdentifier);
            error = batchManager.GetBatchError(commandIdentifier);
            bool result;
            result = true;
            return result;
        }

        /// <summary>
        /// Valid identifiers are 0 through GetBatchCount()-1 of the manager, so this can only run
        /// once a manager has been created by ExecuteBatch.
        /// </summary>
        void ValidateCommandIdentifier(Int32 commandIdentifier)
        {
            bool valid;
            valid = commandIdentifier >= 0 && commandIdentifier < batchManager.GetBatchCount();
            if(!valid)
            {
                throw new System.ArgumentOutOfRangeException("commandIdentifier");
            }
        }
        /// <summary>
        /// Before delegating to base.Update, chooses UpdateBatchSize from the connection unless
        /// SetBatchSize has been called: 0 when tc returns true for SourceResolvesBatchSize (false
        /// as default), otherwise the value S returns for "BatchSize" with 0 as default.
        /// </summary>
        protected override Int32 Update(DataRow[] dataRows, DataTableMapping tableMapping)
        {
            ConnectionBase connection;
            connection = GetConnection();
            Int32 result;
            // This runs on every Update call while batchSizeSet is false, so each call picks up
            // the connection's current settings.
            if(connection != null && this.batchSizeSet == false)
            {
                var dataConnection = connection.DataConnection;
                bool sourceResolvesBatchSize;
                sourceResolvesBatchSize = dataConnection.tc(EvdeFen.Sql.DbOptions.SourceResolvesBatchSize, false);
                if(sourceResolvesBatchSize)
                {
                    // In DbDataAdapter an UpdateBatchSize of 0 means no fixed limit on batch size,
                    // while 1 turns batching off.
                    UpdateBatchSize = 0;
                }
                else
                {
                    int configuredSize;
                    configuredSize = dataConnection.S("BatchSize", 0);
                    UpdateBatchSize = configuredSize;
                }
            }

            result = base.Update(dataRows, tableMapping);
            return result;
        }

        /// <summary>
        /// The manager is built from the parsed statement of the first queued command only; every
        /// command, including that one, is then added with its own parser in AddCommandsToBatch.
        /// With a null connection nothing is created.
        /// </summary>
        void CreateBatchManager()
        {
            ConnectionBase connection;
            connection = GetConnection();
            if(connection != null)
            {
                EvdeFen.Sql.SqlStatement statement;
                statement = ((ProviderCommandBase)((object)this.batchCommands[0])).GetSqlParser(this.batchCommands[0].CommandText).GetStatement();
                batchManager = connection.DataConnection.sN(statement);
            }
        }

        /// <summary>
        /// False until SetBatchSize succeeds; once true, Update leaves UpdateBatchSize as the
        /// caller set it.
        /// </summary>
        bool batchSizeSet = false;
        /// <summary>
        /// Adds each queued command's parser and its saved parameter collection to the manager in
        /// queue order, so manager positions match the identifiers AddToBatch gave out.
        /// </summary>
        void AddCommandsToBatch()
        {
            int index;
            index = 0;
            while(index < this.batchCommands.Count)
            {
                IDbCommand command;
                command = this.batchCommands[index];
                QueryParameterCollection parameters;
                parameters = batchParameters[index];
                batchManager.AddBatch(((ProviderCommandBase)((object)command)).GetSqlParser(command.CommandText), parameters);
                index++;
            }
        }
    }

    /// <summary>
    /// Forward-only reader over an IResultSet. It reads ahead one row per result: AdvanceResultSet
    /// calls Next to learn whether rows exist, and the first Read then returns that row without
    /// calling Next again. A null resultSet marks the reader as closed.
    /// </summary>
    public abstract class ResultSetDataReader : DbDataReader
    {
        EvdeFen.Sql.IResultSet resultSet;
        String sourceName;
        /// <summary>
        /// columnTypes and ordinals are rebuilt by AdvanceResultSet for each result and are null
        /// until then or when the result has no metadata.
        /// </summary>
        Int32[] columnTypes;
        System.Collections.Hashtable ordinals;
        /// <summary>
        /// Used only in GetSchemaTable, where two values derived from it are OR-ed together.
        /// </summary>
        int flags;
        /// <summary>
        /// Invoked at most once, by the first Close, and then cleared.
        /// </summary>
        internal EventHandler Closed2;
        /// <summary>
        /// Optional converter; when set and it reports it can convert a column, GetValue,
        /// GetTypedValue and GetGuid return its result instead of their own conversion.
        /// </summary>
        IDataTypeExtension typeExtension;
        /// <summary>
        /// Raised by NextResult when an ISPResultSet reports no further results.
        /// </summary>
        EventHandler resultSetChanged;
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        internal void AddResultSetChangedHandler(EventHandler handler)
        {
            // Synchronized locks on the instance, so concurrent additions cannot overwrite each
            // other's combined delegate.
            resultSetChanged = (EventHandler) System.Delegate.Combine(resultSetChanged, handler);
        }

        /// <summary>
        /// endOfData turns true once Next returns false for the current result; Read then returns
        /// false at once and EnsureReadable throws.
        /// </summary>
        bool endOfData = false;
        /// <summary>
        /// Running count built by AdvanceResultSet across results; see the worked trace there.
        /// </summary>
        int totalRowsAffected = 0;
        /// <summary>
        /// True when the latest result reported a negative affected-row count; the next
        /// AdvanceResultSet then restarts the total at 0.
        /// </summary>
        bool rowsAffectedUnknown = false;
        /// <summary>
        /// Whether the read-ahead in AdvanceResultSet found a first row for the current result.
        /// </summary>
        bool hasRows = false;
        /// <summary>
        /// True while the read-ahead row has not yet been handed out by Read.
        /// </summary>
        bool firstRowPending = true;
        /// <summary>
        /// Does not call AdvanceResultSet; until it runs, hasRows is false so Read calls Next
        /// directly, columnTypes is null so GetValue fails, and GetOrdinal returns -1.
        /// </summary>
        internal ResultSetDataReader(EvdeFen.Sql.IResultSet resultSet, String sourceName, Int32 flags)
        {
            this.resultSet = resultSet;
            this.sourceName = sourceName;
            this.flags = flags;
        }
        /// <summary>
        /// Runs only if Close was never called, because Close suppresses finalization.
        /// </summary>
        ~ResultSetDataReader()
        {
            Close();
        }

        /// <summary>
        /// Safe to call repeatedly: a second call finds both the handler and the result set already
        /// null. The Closed2 handlers run before the result set is closed, so they still see the
        /// reader as open.
        /// </summary>
        public override void Close()
        {
            bool flag;
            flag = this.Closed2 != null;
            if(flag)
            {
                this.Closed2.Invoke(this, System.EventArgs.Empty);
                this.Closed2 = null;
            }

            flag = this.resultSet != null;
            if(flag)
            {
                this.resultSet.Close();
                this.resultSet = null;
            }

            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only an IMultipleResultSet can move on. When it does, AdvanceResultSet resets row state,
        /// counts and column maps for the new result and true is returned. When it has no more
        /// results, false is returned, after raising resultSetChanged with the result set as sender
        /// if it is an ISPResultSet and a handler is attached.
        /// </summary>
        public override bool NextResult()
        {
            bool flag;
            flag = !IsReaderClosed();
            if(!flag)
            {
                // A closed reader is reported as DbException code 500 rather than quietly
                // returning false.
                throw ErrorMessages.CreateDbException(500, "Invalid attempt to call NextResult when reader is closed.", new object[0]);
            }

            flag = !(this.resultSet is IMultipleResultSet);
            IMultipleResultSet multipleResultSet;
            if(!flag)
            {
                multipleResultSet = this.resultSet as IMultipleResultSet;
                flag = !multipleResultSet.NextResult();
                if(!flag)
                {
                    this.AdvanceResultSet();
                    bool result;
                    result = true;
                    return result;
                }
                else {
                    flag = !(multipleResultSet is EvdeFen.Sql.ISPResultSet) || this.resultSetChanged == null;
                    if(!flag)
                    {
                        this.resultSetChanged(this.resultSet, new EventArgs());
                        bool result;
                        result = false;
                        return result;
                    }
                    else {
                        bool result;
                        result = false;
                        return result;
                    }
                }
            }
            else {
                bool result;
                result = false;
                return result;
            }
        }

        /// <summary>
        /// A closed reader throws code 300. For a two-row result after AdvanceResultSet: the first
        /// Read returns the read-ahead row without Next, the second calls Next and gets row two,
        /// the third gets false and sets endOfData, and any later Read returns false without
        /// calling Next.
        /// </summary>
        public override bool Read()
        {
            bool hasRow;
            bool flag;
            flag = !(this.resultSet == null);
            if(!flag)
            {
                throw ErrorMessages.CreateDbException(300, null, null);
            }

            // When the current result set is an AffectedRowsResultSet and A().GetRowsAffected() on
            // it is zero or more, NextResult is called first, moving past it before any row is
            // read.
            flag = !(this.resultSet is AffectedRowsResultSet) || (this.resultSet as AffectedRowsResultSet).A().GetRowsAffected() < 0;
            if(!flag)
            {
                NextResult();
            }

            flag = !(this.endOfData);
            if(!flag)
            {
                bool result;
                result = false;
                return result;
            }
            else {
                // Only the pending read-ahead row skips Next; in every other case Next is called
                // and its answer becomes the end-of-data flag.
                flag = !(this.hasRows) || !(this.firstRowPending);
                if(!flag)
                {
                    this.firstRowPending = false;
                    this.endOfData = false;
                }
                else {
                    this.endOfData = !(this.resultSet.Next());
                }

                hasRow = !(this.endOfData);
                return hasRow;
            }
        }

        public override System.Collections.IEnumerator GetEnumerator()
        {
            System.Collections.IEnumerator enumerator;
            // DbEnumerator walks this reader's rows by calling Read, so enumerating consumes the
            // reader.
            enumerator = new System.Data.Common.DbEnumerator(this);
            return enumerator;
        }

        /// <summary>
        /// Returns the column alias, or an empty string when the result has no metadata; an
        /// out-of-range ordinal fails in the metadata array index.
        /// </summary>
        public override String GetName(Int32 ordinal)
        {
            bool flag;
            flag = !(this.resultSet.GetMetadata() == null);
            String name;
            if(!flag)
            {
                name = string.Empty;
                return name;
            }
            else {
                name = this.resultSet.GetMetadata()[ordinal].GetColumnAlias();
                return name;
            }
        }

        /// <summary>
        /// Lookup is case-insensitive because both the stored keys and the probe are lowercased.
        /// Returns -1 when no map has been built, and throws a DataException-style error when a map
        /// exists but lacks the name; for duplicate aliases the first ordinal wins.
        /// </summary>
        public override Int32 GetOrdinal(String name)
        {
            String key;
            key = name.ToLower();
            bool flag;
            flag = !(ordinals == null);
            Int32 ordinal;
            if(!flag)
            {
                ordinal = -1;
                return ordinal;
            }
            else {
                flag = !(ordinals.ContainsKey(key));
                if(!flag)
                {
                    ordinal = ((System.Int32)ordinals[key]);
                    return ordinal;
                }
                else {
                    string format;
                    format = "The column [{0}] does not exist";
                    object[] args;
                    args = new object[1];
                    args[0] = name;
                    throw MessageFormatter.ti("DataException", format, args);
                }
            }
        }

        /// <summary>
        /// Builds the schema table from the current metadata, sourceName and the two flag-derived
        /// values; any failure is rethrown as DbException code 400 with the original exception as
        /// argument.
        /// </summary>
        public override DataTable GetSchemaTable()
        {
            try
            {
                DataTable schemaTable;
                schemaTable = ProviderDefaults.W(this.resultSet.GetMetadata(), sourceName, ExecutionFlags.x(flags) | ExecutionFlags.u(flags));
                return schemaTable;
            }
            catch(System.Exception ex)
            {
                string message;
                message = ex.Message;
                object[] args;
                args = new object[1];
                args[0] = ex;
                throw ErrorMessages.CreateDbException(400, message, args);
            }
        }

        /// <summary>
        /// Checks that a row is available, returns DBNull for a null value, otherwise
        /// post-processes by the column's stored type code and finally offers the value to the type
        /// extension.
        /// </summary>
        public override object GetValue(Int32 ordinal)
        {
            EnsureReadable();
            object value;
            value = this.resultSet.GetValue(ordinal);
            bool flag;
            flag = !(value == null);
            if(!flag)
            {
                object nullValue;
                nullValue = System.DBNull.Value;
                return nullValue;
            }
            else {
                int dataType;
                dataType = columnTypes[ordinal];
                int typeCode;
                typeCode = dataType;
                // Codes 5 and 6 both go through ProviderDefaults.b, 17 through W and 9 through q;
                // 7 and 8 are listed but left as they are, just like any code not listed.
                switch(typeCode)
                {
                    case 5:
                        value = ProviderDefaults.b(value);
                        break;
                    case 6:
                        value = ProviderDefaults.b(value);
                        break;
                    case 17:
                        value = ProviderDefaults.W(value);
                        break;
                    case 9:
                        value = ProviderDefaults.q(value);
                        break;
                    case 7:
                        break;
                    case 8:
                        break;
                }

                flag = this.typeExtension != null;
                object result;
                if(!flag)
                {
                    result = value;
                    return result;
                }
                else {
                    EvdeFen.Sql.ColumnInfo column;
                    column = this.resultSet.GetMetadata()[ordinal];
                    // The extension is asked with the column's own stored type code, and is given
                    // the value after the switch above has changed it.
                    flag = this.typeExtension.CanConvertTo(column, dataType);
                    if(!flag)
                    {
                        result = value;
                        return result;
                    }
                    else {
                        result = this.typeExtension.ConvertTo(value, column, dataType);
                        return result;
                    }
                }
            }
        }

        /// <summary>
        /// A null array throws before the readability check. Copies as many columns as both the
        /// array and FieldCount allow, through GetValue so DBNull and conversions apply: an array
        /// of 3 with FieldCount 5 fills 3 slots and returns 3.
        /// </summary>
        public override int GetValues(object[] values)
        {
            bool flag;
            flag = !(values == null);
            if(!flag)
            {
                throw new System.ArgumentNullException(MessageFormatter.H("DataReader values are null.", new object[0]));
            }

            EnsureReadable();
            int count;
            count = Math.Min(values.Length, FieldCount);
            int index;
            index = 0;
            while(index < count)
            {
                values[index] = GetValue(index);
                index++;
            }

            int result;
            result = count;
            return result;
        }
        /// <summary>
        /// Goes through the full GetValue, so it throws when no row is available and runs the
        /// conversions even though only the null test is needed.
        /// </summary>
        public override bool IsDBNull(Int32 ordinal)
        {
            bool result;
            result = (GetValue(ordinal) is System.DBNull);
            return result;
        }
        /// <summary>
        /// Maps the stored type code through ProviderDefaults.F; needs columnTypes, so it fails
        /// before AdvanceResultSet has run.
        /// </summary>
        public override Type GetFieldType(Int32 ordinal)
        {
            System.Type fieldType;
            fieldType = ProviderDefaults.F(columnTypes[ordinal]);
            return fieldType;
        }
        /// <summary>
        /// Returns the assembly-qualified name of the CLR field type rather than a source type
        /// name, or null when no type is mapped.
        /// </summary>
        public override String GetDataTypeName(Int32 ordinal)
        {
            Type fieldType;
            fieldType = GetFieldType(ordinal);
            String typeName;
            bool hasType;
            hasType = (fieldType != null);
            if(hasType)
            {
                typeName = fieldType.AssemblyQualifiedName;
            }
            else
            {
                typeName = null;
            }

            return typeName;
        }
        /// <summary>
        /// Each typed getter passes a fixed requested type code to GetTypedValue; GetByte and
        /// GetChar request the same code, and GetString requests the code GetGuid fetches with.
        /// </summary>
        public override bool GetBoolean(Int32 ordinal)
        {
            bool result;
            result = this.GetTypedValue<System.Boolean>(ordinal, 3);
            return result;
        }
        public override Byte GetByte(Int32 ordinal)
        {
            byte result;
            result = this.GetTypedValue<System.Byte>(ordinal, 2);
            return result;
        }
        public override Char GetChar(Int32 ordinal)
        {
            char result;
            result = this.GetTypedValue<System.Char>(ordinal, 2);
            return result;
        }
        public override DateTime GetDateTime(Int32 ordinal)
        {
            System.DateTime result;
            result = this.GetTypedValue<System.DateTime>(ordinal, 6);
            return result;
        }
        public override Decimal GetDecimal(Int32 ordinal)
        {
            decimal result;
            result = this.GetTypedValue<System.Decimal>(ordinal, 7);
            return result;
        }
        public override double GetDouble(Int32 ordinal)
        {
            double result;
            result = this.GetTypedValue<System.Double>(ordinal, 8);
            return result;
        }
        public override float GetFloat(Int32 ordinal)
        {
            float result;
            result = this.GetTypedValue<System.Single>(ordinal, 15);
            return result;
        }
        /// <summary>
        /// Fetches with the same code GetString uses, and a null value throws code 401. The
        /// extension, when present, is asked with code 9 rather than the fetch code; if it
        /// declines, the value is cast to string and parsed, and any cast or format failure becomes
        /// error 401.
        /// </summary>
        public override System.Guid GetGuid(Int32 ordinal)
        {
            object value;
            value = this.resultSet.GetValue(ordinal, 16);
            bool flag;
            flag = !(value == null);
            if(!flag)
            {
                this.ThrowInvalidValue();
            }

            flag = !(this.typeExtension != null);
            System.Guid result;
            if(!flag)
            {
                EvdeFen.Sql.ColumnInfo column;
                column = this.resultSet.GetMetadata()[ordinal];
                flag = this.typeExtension.CanConvertTo(column, 9);
                if(flag)
                {
                    result = (System.Guid)this.typeExtension.ConvertTo(value, column, 9);
                    return result;
                }
            }

            try
            {
                string text;
                text = (System.String)value;
                result = new System.Guid(text);
            }
            catch(System.Exception)
            {
                this.ThrowInvalidValue();
                // ThrowInvalidValue always throws, so this assignment only satisfies definite
                // assignment of result.
                result = System.Guid.Empty;
            }

            return result;
        }
        public override Int16 GetInt16(Int32 ordinal)
        {
            short result;
            result = this.GetTypedValue<System.Int16>(ordinal, 10);
            return result;
        }
        public override Int32 GetInt32(Int32 ordinal)
        {
            int result;
            result = this.GetTypedValue<System.Int32>(ordinal, 11);
            return result;
        }
        public override Int64 GetInt64(Int32 ordinal)
        {
            long result;
            result = this.GetTypedValue<System.Int64>(ordinal, 12);
            return result;
        }
        public override String GetString(Int32 ordinal)
        {
            string result;
            result = this.GetTypedValue<System.String>(ordinal, 16);
            return result;
        }
        /// <summary>
        /// A null value throws 401. With a null buffer only the total length is returned, so
        /// callers can size their buffer first.
        /// </summary>
        public override Int64 GetBytes(Int32 ordinal, Int64 dataOffset, byte[] buffer, Int32 bufferOffset, Int32 length)
        {
            byte[] data;
            data = (byte[])this.resultSet.GetValue(ordinal, 1);
            bool flag;
            flag = !(data == null);
            if(!flag)
            {
                this.ThrowInvalidValue();
            }

            flag = !(buffer == null);
            long result;
            if(!flag)
            {
                result = data.Length;
                return result;
            }
            else {
                // bufferOffset must lie in 0..buffer.Length-1, and the buffer must have room for
                // the full requested length, even when less data remains to copy.
                flag = bufferOffset < buffer.Length && bufferOffset >= 0;
                if(!flag)
                {
                    throw new System.IndexOutOfRangeException("bufferOffset");
                }

                flag = buffer.Length >= bufferOffset + length;
                if(!flag)
                {
                    throw new System.IndexOutOfRangeException("bufferOffset");
                }

                // dataOffset must be non-negative and inside the data, except that empty data
                // accepts an offset of 0 and then copies nothing.
                flag = dataOffset >= 0 && !(dataOffset >= data.Length && data.Length > 0);
                if(!flag)
                {
                    throw new System.IndexOutOfRangeException("dataOffset");
                }

                // A request past the end is cut to what remains: 10 bytes with dataOffset 8 and
                // length 5 copies bytes 8 and 9 and returns 2.
                flag = data.Length >= dataOffset + length;
                if(!flag)
                {
                    length = (System.Int32)(data.Length - dataOffset);
                }

                System.Buffer.BlockCopy(data, (System.Int32)dataOffset, buffer, bufferOffset, length);
                result = length;
                return result;
            }
        }
        /// <summary>
        /// Unlike GetBytes, a null buffer throws here instead of returning a length. The whole
        /// string is fetched through GetString on each call and a null or empty string returns 0.
        /// </summary>
        public override Int64 GetChars(Int32 ordinal, Int64 dataOffset, char[] buffer, Int32 bufferOffset, Int32 length)
        {
            bool flag;
            flag = !(buffer == null);
            if(!flag)
            {
                throw new System.ArgumentNullException(MessageFormatter.H("DataReader buffer is null.", new object[0]));
            }

            string text;
            text = this.GetString(ordinal);
            flag = !(string.IsNullOrEmpty(text));
            long result;
            if(!flag)
            {
                result = 0L;
                return result;
            }
            else {
                int textLength;
                textLength = text.Length;
                int count;
                // The count is the smallest of chars left after dataOffset, room after
                // bufferOffset and length: "abcdef" with dataOffset 2, a 10-slot buffer,
                // bufferOffset 7 and length 5 gives min(4, 3, 5) = 3, copying c, d, e into slots 7
                // to 9.
                count = Math.Min(textLength - (System.Int32)dataOffset, buffer.Length - bufferOffset);
                count = Math.Min(count, length);
                int index;
                index = 0;
                while(index < count)
                {
                    buffer[index + bufferOffset] = text[index + (System.Int32)dataOffset];
                    index++;
                }

                result = count;
                return result;
            }
        }
        /// <summary>
        /// Requests type code 1002 and casts the result to BigDecimalValue through GetTypedValue.
        /// </summary>
        public BigDecimalValue GetSqlXml(int ordinal)
        {
            BigDecimalValue result;
            result = this.GetTypedValue<BigDecimalValue>(ordinal, 1002);
            return result;
        }
        /// <summary>
        /// Requests code 17, which GetTypedValue routes through ProviderDefaults.W before the cast.
        /// </summary>
        internal System.TimeSpan GetTimeSpan2(int ordinal)
        {
            System.TimeSpan result;
            result = this.GetTypedValue<System.TimeSpan>(ordinal, 17);
            return result;
        }
        /// <summary>
        /// Unlike GetValue, a null value throws 401 instead of giving DBNull, and EnsureReadable is
        /// not called. If the extension can convert the column to the requested code, its result is
        /// cast to T; otherwise codes 17 and 6 are post-processed and the value is cast directly.
        /// </summary>
        T GetTypedValue<T>(int ordinal, int dataType)
        {
            object value;
            value = this.resultSet.GetValue(ordinal, dataType);
            bool flag;
            flag = !(value == null);
            if(!flag)
            {
                this.ThrowInvalidValue();
            }

            flag = !(this.typeExtension != null);
            T result;
            if(!flag)
            {
                EvdeFen.Sql.ColumnInfo column;
                column = this.resultSet.GetMetadata()[ordinal];
                flag = this.typeExtension.CanConvertTo(column, dataType);
                if(flag)
                {
                    result = (T)this.typeExtension.ConvertTo(value, column, dataType);
                    return result;
                }
            }

            int typeCode;
            typeCode = dataType;
            switch(typeCode)
            {
                case 17:
                    value = ProviderDefaults.W(value);
                    break;
                case 6:
                    value = ProviderDefaults.b(value);
                    break;
            }

            // The cast unboxes, so the boxed value must be exactly T: a boxed int read as long
            // throws InvalidCastException.
            result = (T)value;
            return result;
        }

        /// <summary>
        /// A closed reader throws code 300 and a reader past its last row throws 302; endOfData
        /// starts false, so this check alone passes before the first Read.
        /// </summary>
        void EnsureReadable()
        {
            bool flag;
            flag = !(this.resultSet == null);
            if(!flag)
            {
                throw ErrorMessages.CreateDbException(300, null, null);
            }

            flag = !(this.endOfData);
            if(!flag)
            {
                throw ErrorMessages.CreateDbException(302, null, null);
            }
        }

        /// <summary>
        /// Column count of the current result, 0 when it has no metadata.
        /// </summary>
        internal Int32 GetColumnCount()
        {
            Int32 count;
            bool flag;
            flag = !(this.resultSet.GetMetadata() == null);
            if(!flag)
            {
                count = 0;
                return count;
            }
            else {
                count = this.resultSet.GetMetadata().Length;
                return count;
            }
        }

        internal Int32 GetTotalRowsAffected()
        {
            Int32 result;
            result = totalRowsAffected;
            return result;
        }

        /// <summary>
        /// Always 0; this reader has no nesting.
        /// </summary>
        internal Int32 GetNestingLevel()
        {
            Int32 result;
            result = 0;
            return result;
        }

        internal bool HasRows2()
        {
            bool result;
            result = this.hasRows;
            return result;
        }

        /// <summary>
        /// Closed means the result set reference was cleared, which only Close does.
        /// </summary>
        internal bool IsReaderClosed()
        {
            bool result;
            result = this.resultSet == null;
            return result;
        }

        /// <summary>
        /// Always throws DbException code 401, so callers never continue past it.
        /// </summary>
        void ThrowInvalidValue()
        {
            throw ErrorMessages.CreateDbException(401, null, null);
        }

        /// <summary>
        /// Moves the reader onto the current result: reads ahead one row to set hasRows and
        /// firstRowPending, updates the affected-row total, clears endOfData and rebuilds the
        /// column maps. With a null result set only hasRows is cleared and everything else is left
        /// as it was.
        /// </summary>
        internal void AdvanceResultSet()
        {
            bool flag;
            flag = !(this.resultSet == null);
            if(!flag)
            {
                this.hasRows = false;
            }
            else {
                flag = !(this.resultSet.Next());
                if(!flag)
                {
                    this.hasRows = true;
                    this.firstRowPending = true;
                }
                else {
                    this.hasRows = false;
                }

                // Reset after an unknown count so a known count that follows starts fresh. Results
                // reporting 3, 2, -1, 4 give totals 3, 5, 5, then 4; a first result reporting -1
                // stores -1 until a known count replaces it.
                flag = rowsAffectedUnknown;
                if(flag)
                {
                    totalRowsAffected = 0;
                }

                int affected;
                affected = 0;
                flag = !(this.resultSet == null);
                if(flag)
                {
                    affected = this.resultSet.GetRowsAffected();
                }

                rowsAffectedUnknown = affected < 0;
                // A negative count is stored only while the total is not positive; a known count
                // is added; a negative count with a positive total leaves the total unchanged.
                flag = !(rowsAffectedUnknown) || totalRowsAffected > 0;
                if(!flag)
                {
                    totalRowsAffected = affected;
                }
                else {
                    flag = rowsAffectedUnknown;
                    if(!flag)
                    {
                        totalRowsAffected += affected;
                    }
                }

                this.endOfData = false;
                EvdeFen.Sql.ColumnInfo[] columns;
                columns = this.resultSet.GetMetadata();
                flag = !(columns == null);
                if(!flag)
                {
                    columnTypes = null;
                    ordinals = null;
                }
                else {
                    // Maps each lowercased alias to its first position, so aliases Id, ID and Name
                    // give id to 0 and name to 2, and the second duplicate is only reachable by
                    // ordinal.
                    columnTypes = new int[columns.Length];
                    ordinals = new System.Collections.Hashtable();
                    int index;
                    index = 0;
                    while(index < columns.Length)
                    {
                        columnTypes[index] = columns[index].GetDataType();
                        String alias;
                        alias = columns[index].GetColumnAlias().ToLower();
                        flag = !(ordinals.ContainsKey(alias));
                        if(flag)
                        {
                            ordinals.Add(alias, index);
                        }

                        index++;
                    }
                }
            }
        }
        /// <summary>
        /// Applies to every later value read; passing null turns extension conversion off.
        /// </summary>
        internal void SetTypeExtension(IDataTypeExtension extension)
        {
            this.typeExtension = extension;
        }

        /// <summary>
        /// Returns null when the reader is closed or the result set lacks IWarningsSupport; the
        /// returned collection is cast to List, which throws InvalidCastException if it is some
        /// other type.
        /// </summary>
        public virtual System.Collections.Generic.List<EvdeFen.Sql.SQLWarning> GetWarnings()
        {
            System.Collections.Generic.List<EvdeFen.Sql.SQLWarning> warnings;
            bool flag;
            flag = this.resultSet == null || !(this.resultSet is EvdeFen.Sql.IWarningsSupport);
            if(!flag)
            {
                warnings = (System.Collections.Generic.List<EvdeFen.Sql.SQLWarning>)((EvdeFen.Sql.IWarningsSupport)this.resultSet).GetWarnings();
                return warnings;
            }
            else {
                warnings = null;
                return warnings;
            }
        }

        /// <summary>
        /// Does nothing when the reader is closed or the result set lacks IWarningsSupport.
        /// </summary>
        public virtual void ClearWarnings()
        {
            bool flag;
            flag = this.resultSet == null || !(this.resultSet is EvdeFen.Sql.IWarningsSupport);
            if(!flag)
            {
                ((EvdeFen.Sql.IWarningsSupport)this.resultSet).ClearWarnings();
            }
        }
    }
    /// <summary>
    /// Fills in metadata for parsed SQL columns from a ColumnDescriptor array by visit order: index
    /// moves on once per visited column, so visited columns must match the array in number and
    /// order. Statements, conditions and tables are ignored.
    /// </summary>
    sealed class ColumnMetadataVisitor : ISqlQueryVisitor
    {
        ConnectionSession session;
        ColumnDescriptor[] columns;
        int index;
        public ColumnMetadataVisitor(ConnectionSession session, ColumnDescriptor[] columns)
        {
            this.session = session;
            this.columns = columns;
            index = 0;
        }
        public void Visit(SqlStatement statement)
        {
        }
        public void Visit(SqlColumn column)
        {
            int[] typeInfo;
            // ProviderDefaults.r is given the descriptor's H with "0" and "0", and its three
            // results fill three slots of the MetaInfo built next.
            typeInfo = ProviderDefaults.r(columns[index].H, "0", "0");
            EvdeFen.Sql.SqlColumnMeta meta;
            // The descriptor's v fills two name positions of the MetaInfo and also becomes
            // OriginalName below; both evaluate flags are then cleared before the column kind is
            // examined.
            meta = new EvdeFen.Sql.SqlColumnMeta(new EvdeFen.Sql.MetaInfo(-1, "", "", "", "", columns[index].v, columns[index].v, columns[index].H, 0, typeInfo[0], typeInfo[1], typeInfo[2], false, false, false, true, true, false, false, null, null, null));
            column.SetMetadata(meta);
            meta.EvaluateConstant = false;
            meta.EvaluateFormula = false;
            meta.OriginalName = columns[index].v;
            bool flag;
            // A constant column is evaluated once here; EvaluateConstant is set only when the
            // descriptor has no auh.
            flag = !(column is SqlConstantColumn);
            if(!flag)
            {
                meta.SqlConstant = column.Evaluate();
                meta.EvaluateConstant = columns[index].auh == null;
            }

            // For a formula column the formula is built from the column with "Disable" passed
            // through, and EvaluateFormula is switched on.
            flag = column is SqlFormulaColumn;
            if(flag)
            {
                EvdeFen.Sql.SqlFormulaColumn formulaColumn;
                formulaColumn = (EvdeFen.Sql.SqlFormulaColumn)column;
                meta.Formula = FormulaBuilder.C(FormulaEvaluator.g(this.session, null, formulaColumn, null, null, "Disable"), formulaColumn, null);
                meta.EvaluateFormula = true;
            }

            // A non-null auh on the descriptor replaces any formula built above, for any column
            // kind, so a formula column with an auh ends up with the auh.
            flag = columns[index].auh == null;
            if(!flag)
            {
                meta.Formula = columns[index].auh;
                meta.EvaluateFormula = true;
            }

            // Advanced after each column so the next Visit(SqlColumn) reads the next descriptor.
            index++;
        }

        public void Visit(SqlConditionNode condition)
        {
        }
        public void Visit(SqlTable table)
        {
        }
    }
    /// <summary>
    /// Empty abstract base over DbParameterCollection that only supplies a protected constructor.
    /// </summary>
    public abstract class ParameterCollectionBase : System.Data.Common.DbParameterCollection
    {
        protected ParameterCollectionBase(){}
    }
    /// <summary>
    /// Parameter base that keeps its settings in internal fields with get and set methods; SetValue
    /// turns the given value into rawValue and, unless a type was set explicitly, infers dbType
    /// from it.
    /// </summary>
    public abstract class ProviderParameter : System.Data.Common.DbParameter
    {
        internal DbType dbType;
        internal ParameterDirection direction;
        internal bool isNullable;
        internal String parameterName;
        internal int size;
        internal String sourceColumn;
        internal bool sourceColumnNullMapping;
        internal DataRowVersion sourceVersion;
        internal object rawValue;
        /// <summary>
        /// True only after SetDbTypeExplicit or SetDbTypeInternal with true; while it is false,
        /// SetValue infers dbType from each value.
        /// </summary>
        internal bool dbTypeSet;
        public ProviderParameter()
        {
            dbTypeSet = false;
        }
        internal DbType GetDbType()
        {
            DbType result;
            result = dbType;
            return result;
        }
        internal void SetDbTypeExplicit(DbType value)
        {
            SetDbTypeInternal(value, true);
        }

        /// <summary>
        /// Passing false stores a type that the next SetValue may still replace by inference.
        /// </summary>
        internal void SetDbTypeInternal(DbType value, bool isSet)
        {
            dbType = value;
            dbTypeSet = isSet;
        }
        internal ParameterDirection GetDirection()
        {
            System.Data.ParameterDirection result;
            result = direction;
            return result;
        }
        internal void SetDirection(ParameterDirection value)
        {
            direction = value;
        }
        internal bool GetNullable()
        {
            bool result;
            result = isNullable;
            return result;
        }
        internal void SetNullable(bool value)
        {
            isNullable = value;
        }
        internal String GetParameterName()
        {
            string result;
            result = this.parameterName;
            return result;
        }
        internal void SetParameterName(String value)
        {
            this.parameterName = value;
        }
        /// <summary>
        /// A size of -1 means take the size from the value: string length in chars, byte array
        /// length, or stream length; anything else gives 0. For example, size -1 with "hello" gives
        /// 5.
        /// </summary>
        internal Int32 GetSize()
        {
            bool flag;
            flag = !(size == -1);
            int result;
            if(!flag)
            {
                flag = !(this.rawValue is System.String);
                if(!flag)
                {
                    result = ((System.String)this.rawValue).Length;
                    return result;
                }

                flag = !(this.rawValue is System.Byte[]);
                if(!flag)
                {
                    result = ((System.Byte[])this.rawValue).Length;
                    return result;
                }

                flag = !(this.rawValue is System.IO.Stream);
                if(!flag)
                {
                    // A stream longer than 2147483647 bytes, the largest Int32, falls through to 0
                    // instead of overflowing the cast.
                    flag = ((System.IO.Stream)this.rawValue).Length > 2147483647L;
                    if(!flag)
                    {
                        result = (System.Int32)((System.IO.Stream)this.rawValue).Length;
                        return result;
                    }
                }

                result = 0;
                return result;
            }
            else {
                result = size;
                return result;
            }
        }
        internal void SetSize(Int32 value)
        {
            size = value;
        }
        internal String GetSourceColumn()
        {
            string result;
            result = sourceColumn;
            return result;
        }
        internal void SetSourceColumn(String value)
        {
            sourceColumn = value;
        }
        internal bool GetSourceColumnNullMapping()
        {
            bool result;
            result = sourceColumnNullMapping;
            return result;
        }
        internal void SetSourceColumnNullMapping(bool value)
        {
            sourceColumnNullMapping = value;
        }
        internal DataRowVersion GetSourceVersion()
        {
            DataRowVersion result;
            result = sourceVersion;
            return result;
        }
        internal void SetSourceVersion(DataRowVersion value)
        {
            sourceVersion = value;
        }
        internal object GetRawValue()
        {
            object result;
            result = rawValue;
            return result;
        }
        /// <summary>
        /// Resets far more than the type: clears the value, name and source column, sets nullable
        /// to true, version to Current and direction to Input through the public properties.
        /// dbTypeSet is left as it was, so an explicit type still stops later inference.
        /// </summary>
        public override void ResetDbType()
        {
            rawValue = null;
            dbType = DbType.Object;
            ParameterName = null;
            SourceColumn = null;
            IsNullable = true;
            SourceVersion = DataRowVersion.Current;
            Direction = ParameterDirection.Input;
        }
        internal static bool IsValidParameterName(String name)
        {
            bool flag;
            flag = !(string.IsNullOrEmpty(name));
            if(!flag)
            {
                throw new System.ArgumentNullException("name");
            }

            flag = name.StartsWith("@");
            return flag;
        }
        internal string GetUnprefixedName()
        {
            string result;
            bool flag;
            flag = !(string.IsNullOrEmpty(ParameterName));
            if(!flag)
            {
                result = ParameterName;
                return result;
            }
            else {
                flag = !(ParameterName.StartsWith("@"));
                if(!flag)
                {
                    result = ParameterName.Substring(1);
                    return result;
                }

                result = ParameterName;
                return result;
            }
        }
        /// <summary>
        /// Truncates a byte array to size, stores the value, and then either wraps binary data to
        /// match an explicitly set Binary type or infers dbType from the value.
        /// </summary>
        internal void SetValue(object value)
        {
            bool flag;
            // A size of -1 or 0 means unlimited. Any other size truncates a byte array to that size
            // when it is longer, and a shorter array is left at its own length. For example, size
            // 4 with a 10-byte array keeps the first 4 bytes, and size 4 with a 2-byte array stays
            // 2 bytes.
            flag = this.size == -1 || this.size == 0;
            if(!flag)
            {
                // Null and non-byte-array values skip truncation.
                flag = value == null || !(value is System.Byte[]);
                if(!flag)
                {
                    byte[] bytes;
                    bytes = (System.Byte[])value;
                    flag = bytes.Length == this.size;
                    if(!flag)
                    {
                        int newLength;
                        newLength = (this.size < bytes.Length)?this.size : bytes.Length;
                        System.Array.Resize<System.Byte>(ref bytes, newLength);
                        value = bytes;
                    }
                }
            }

            this.rawValue = value;
            // With an explicit type, only Binary changes the value: a byte array or Stream is
            // wrapped in BinaryStreamWrapper, and any other explicit type keeps the raw value as
            // it is.
            flag = !(this.dbTypeSet);
            if(!flag)
            {
                flag = !(this.dbType == System.Data.DbType.Binary);
                if(!flag)
                {
                    flag = !(value is System.Byte[]);
                    if(!flag)
                    {
                        // The wrapped MemoryStream reads from the array as left after truncation,
                        // so it never holds more than size bytes.
                        this.rawValue = new BinaryStreamWrapper((System.IO.Stream)new System.IO.MemoryStream((System.Byte[])value));
                        return;
                    }
                    else {
                        flag = !(value is System.IO.Stream);
                        if(!flag)
                        {
                            this.rawValue = new BinaryStreamWrapper((System.IO.Stream)value);
                        }
                    }
                }
            }
            else {
                // Inference: null gives Object, a Stream or byte array gives Binary and is
                // wrapped, and any other value gets the type DataTypeConverter.y returns for its
                // runtime type.
                flag = !(value == null);
                if(!flag)
                {
                    this.dbType = System.Data.DbType.Object;
                    return;
                }
                else {
                    flag = !(value is System.IO.Stream);
                    if(!flag)
                    {
                        this.dbType = System.Data.DbType.Binary;
                        this.rawValue = new BinaryStreamWrapper((System.IO.Stream)value);
                        return;
                    }
                    else {
                        flag = !(value is System.Byte[]);
                        if(!flag)
                        {
                            this.dbType = System.Data.DbType.Binary;
                            this.rawValue = new BinaryStreamWrapper((System.IO.Stream)new System.IO.MemoryStream((System.Byte[])value));
                            return;
                        }
                        else {
                            this.dbType = DataTypeConverter.y(value.GetType());
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Empty abstract base over DbProviderFactory with only a protected constructor.
    /// </summary>
    public abstract class ProviderFactoryBase : System.Data.Common.DbProviderFactory
    {
        protected ProviderFactoryBase()
        {
        }
    }
    /// <summary>
    /// Holds schema collection names as static readonly strings, each equal to its own field name.
    /// </summary>
    class SchemaCollectionNames
    {
        public SchemaCollectionNames(){}
        public static readonly string DataSourceInformation = "DataSourceInformation";
        public static readonly string Databases = "Databases";
        public static readonly string DataTypes = "DataTypes";
        public static readonly string MetaDataCollections = "MetaDataCollections";
        public static readonly string ReservedWords = "ReservedWords";
        public static readonly string Restrictions = "Restrictions";
        public static readonly string ConnectionProperties = "ConnectionProperties";
        public static readonly string Tables = "Tables";
        public static readonly string Columns = "Columns";
        public static readonly string Views = "Views";
        public static readonly string ViewColumns = "ViewColumns";
        public static readonly string Procedures = "Procedures";
        public static readonly string ProcedureParameters = "ProcedureParameters";
        public static readonly string Indexes = "Indexes";
        public static readonly string IndexColumns = "IndexColumns";
        public static readonly string ForeignKeys = "ForeignKeys";
        public static readonly string Users = "Users";
    }

    /// <summary>
    /// Holds provider information key names as internal static readonly strings, each equal to its
    /// own field name.
    /// </summary>
    sealed class ProviderInfoKeys
    {
        internal static readonly string CompositeIdentifierSeparatorPattern = "CompositeIdentifierSeparatorPattern";
        internal static readonly string DataSourceProductName = "DataSourceProductName";
        internal static readonly string DataSourceProductVersion = "DataSourceProductVersion";
        internal static readonly string DataSourceProductVersionNormalized = "DataSourceProductVersionNormalized";
        internal static readonly string GroupByBehavior = "GroupByBehavior";
        internal static readonly string IdentifierPattern = "IdentifierPattern";
        internal static readonly string IdentifierCase = "IdentifierCase";
        internal static readonly string OrderByColumnsInSelect = "OrderByColumnsInSelect";
        internal static readonly string ParameterMarkerFormat = "ParameterMarkerFormat";
        internal static readonly string ParameterMarkerPattern = "ParameterMarkerPattern";
        internal static readonly string ParameterNameMaxLength = "ParameterNameMaxLength";
        internal static readonly string ParameterNamePattern = "ParameterNamePattern";
        internal static readonly string QuotedIdentifierPattern = "QuotedIdentifierPattern";
        internal static readonly string QuotedIdentifierCase = "QuotedIdentifierCase";
        internal static readonly string StatementSeparatorPattern = "StatementSeparatorPattern";
        internal static readonly string StringLiteralPattern = "StringLiteralPattern";
        internal static readonly string SupportedJoinOperators = "SupportedJoinOperators";
        internal static readonly string IdentifierCloseQuote = "IdentifierCloseQuote";
        internal static readonly string IdentifierOpenQuote = "IdentifierOpenQuote";
        internal static readonly string SupportsQuotedIdentifierParts = "SupportsQuotedIdentifierParts";
        internal static readonly string SupportsAnsi92Sql = "SupportsAnsi92Sql";
        internal static readonly string ParameterPrefix = "ParameterPrefix";
        internal static readonly string ParameterPrefixInName = "ParameterPrefixInName";
        internal static readonly string SupportsVerifySQL = "SupportsVerifySQL";
        internal static readonly string TableSupported = "TableSupported";
        internal static readonly string ViewSupported = "ViewSupported";
        internal static readonly string UserSupported = "UserSupported";
        internal static readonly string SchemaSupported = "SchemaSupported";
        internal static readonly string CatalogSupported = "CatalogSupported";
        internal static readonly string QuotedIdentifierPartsStorageCase = "QuotedIdentifierPartsStorageCase";
        internal static readonly string CatalogSupportedInDml = "CatalogSupportedInDml";
        internal static readonly string IdentifierPartsCaseSensitive = "IdentifierPartsCaseSensitive";
        internal static readonly string QuotedIdentifierPartsCaseSensitive = "QuotedIdentifierPartsCaseSensitive";
        internal static readonly string SchemaSupportedInDml = "SchemaSupportedInDml";
        internal static readonly string DataSourceProduct = "DataSourceProduct";
        internal static readonly string DataSourceVersion = "DataSourceVersion";
        public ProviderInfoKeys(){}
    }

    /// <summary>
    /// Holds no members beyond a public parameterless constructor.
    /// </summary>
    class ProviderUtilities
    {
        public ProviderUtilities(){}
    }
}
#pragma warning restore 1591
