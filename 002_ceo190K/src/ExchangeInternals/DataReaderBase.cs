/*
 * Adapts an engine IResultSet to the ADO.NET DbDataReader contract: row reading, typed getters,
 * byte and char streaming, the schema table, multiple results and warnings. AdvanceResultSet,
 * reached through NextResult or DefineCoumnDictionary, rebuilds the per-result column type codes
 * and the lower-cased name-to-ordinal map, prefetches the first row and adds up the affected-row
 * count; Read then hands out that prefetched row before it calls Next itself. GetValue and
 * GetTypedValue normalise engine values with the static To* helpers and let an optional
 * IDataTypeExtension convert them. Close, called directly or from the finalizer, raises
 * finalClosed once and drops the result set, and that null result set is the closed state that
 * Read, EnsureReadable and isClosed check. BigDecimal wraps a decimal and derives its scale and
 * precision from it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using ceo190K;
using EvdeFen.Sql;

namespace EvdeFen.ADO.NET.Exchange
{
    /// <summary>
    /// The base of the provider's data reader, over an engine result set (the reader of 003's
    /// DataAdapter.cs is its model).
    /// </summary>
    public abstract class DataReaderBase : DbDataReader
    {
        /// <summary>
        /// The engine result set being read. Close sets it to null, which is how the reader records
        /// being closed, and NextResult and Read consult it on every call.
        /// </summary>
        EvdeFen.Sql.IResultSet resultSet;
        String sourceName;
        /// <summary>
        /// Engine data type codes of the current result, indexed by ordinal. GetValue and
        /// GetFieldType index it directly, so AdvanceResultSet must build it before they are
        /// called; it is null for a result without metadata.
        /// </summary>
        Int32[] columnTypes;
        /// <summary>
        /// Maps lower-cased column aliases to boxed Int32 ordinals for the current result; it is
        /// null until AdvanceResultSet runs, and also when the result has no metadata.
        /// </summary>
        System.Collections.Hashtable ordinals;
        int flags;
        /// <summary>
        /// Set by code outside this class, since it is internal; Close raises it once with the
        /// reader as sender and then clears it.
        /// </summary>
        internal EventHandler finalClosed;
        IDataTypeExtension typeExtension;
        /// <summary>
        /// Holds the handlers added through OnOutParametersFetched. NextResult raises it, with the
        /// result set as sender, when a stored-procedure result sequence runs out.
        /// </summary>
        EventHandler resultSetChanged;
        /// <summary>
        /// Adds a handler to resultSetChanged. Synchronized locks on this reader, so concurrent
        /// registrations cannot lose a handler in the read-combine-write of the delegate field.
        /// </summary>
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        internal void OnOutParametersFetched(EventHandler handler)
        {
            // Delegate.Combine with a null first argument returns the handler itself, so the first
            // registration needs no special case.
            resultSetChanged = (EventHandler) System.Delegate.Combine(resultSetChanged, handler);
        }

        /// <summary>
        /// True once Read has seen Next return false for the current result. EnsureReadable rejects
        /// value reads while it is set, and AdvanceResultSet clears it for each new result.
        /// </summary>
        bool endOfData = false;
        int totalRowsAffected = 0;
        /// <summary>
        /// Records whether the last result's affected-row count was negative. AdvanceResultSet uses
        /// it on the next result to discard the running total, as traced there.
        /// </summary>
        bool rowsAffectedUnknown = false;
        /// <summary>
        /// rowsPresent and firstRowPending together record a row that AdvanceResultSet already
        /// fetched with Next. firstRowPending starts true but has no effect until rowsPresent is
        /// set.
        /// </summary>
        bool rowsPresent = false;
        bool firstRowPending = true;
        /// <summary>
        /// The constructor only stores its arguments. No row is fetched and no column map is built
        /// here; AdvanceResultSet does that later, when NextResult or DefineCoumnDictionary is
        /// called.
        /// </summary>
        internal DataReaderBase(EvdeFen.Sql.IResultSet resultSet, String sourceName, Int32 flags)
        {
            this.resultSet = resultSet;
            this.sourceName = sourceName;
            this.flags = flags;
        }
        /// <summary>
        /// The finalizer closes the reader. Close suppresses finalization, so an explicit Close
        /// prevents a second attempt.
        /// </summary>
        ~DataReaderBase()
        {
            Close();
        }

        /// <summary>
        /// finalClosed is invoked once and then cleared, so a repeated Close neither raises it again
        /// nor touches the result set.
        /// </summary>
        public override void Close()
        {
            bool flag;
            flag = this.finalClosed != null;
            if(flag)
            {
                // The handler runs before the result set is closed, so it still sees isClosed
                // return false.
                this.finalClosed.Invoke(this, System.EventArgs.Empty);
                this.finalClosed = null;
            }

            flag = this.resultSet != null;
            if(flag)
            {
                // Closing the engine result set and nulling the field makes later calls to Read or
                // GetValue throw error 300, "The data reader is closed."
                this.resultSet.Close();
                this.resultSet = null;
            }

            System.GC.SuppressFinalize(this);
        }

        public override bool NextResult()
        {
            bool flag;
            // NextResult on a closed reader throws error 500 with its own message rather than the
            // generic closed text.
            flag = !isClosed();
            if(!flag)
            {
                throw Error(500, "Invalid attempt to call NextResult when reader is closed.", new object[0]);
            }

            // A result set that cannot hold several results returns false at once and leaves the
            // current result's state untouched.
            flag = !(this.resultSet is IMultipleResultSet);
            IMultipleResultSet multipleResultSet;
            if(!flag)
            {
                multipleResultSet = this.resultSet as IMultipleResultSet;
                flag = !multipleResultSet.NextResult();
                if(!flag)
                {
                    // Moving to the next result rebuilds the column types, ordinals, has-rows
                    // state and affected-row count.
                    this.AdvanceResultSet();
                    bool result;
                    result = true;
                    return result;
                }
                else {
                    // At the end of a stored-procedure result sequence, resultSetChanged is raised
                    // before returning false.
                    flag = !(multipleResultSet is EvdeFen.Sql.ISPResultSet) || this.resultSetChanged == null;
                    if(!flag)
                    {
                        // The event receives the engine result set, not this reader, as its
                        // sender, together with a fresh EventArgs.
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

        public override bool Read()
        {
            bool hasRow;
            bool flag;
            // Read on a closed reader throws error 300, "The data reader is closed.", built by
            // Error.
            flag = !(this.resultSet == null);
            if(!flag)
            {
                throw Error(300, null, null);
            }

            // A result set that only carries a non-negative affected-row count has no rows to
            // read, so Read first moves on to the next result.
            flag = this.resultSet.GetMetadata() != null || this.resultSet.GetRowsAffected() < 0;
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
                // AdvanceResultSet already called Next() to find out whether rows exist. The first
                // Read after it must return that row instead of advancing again, or the first row
                // would be skipped.
                flag = !(this.rowsPresent) || !(this.firstRowPending);
                if(!flag)
                {
                    this.firstRowPending = false;
                    this.endOfData = false;
                }
                else {
                    // Once the pending row is used up, each Read asks the engine for the next row.
                    // A false answer sets endOfData, which makes later Reads return false without
                    // calling Next until a new result is advanced.
                    this.endOfData = !(this.resultSet.Next());
                }

                hasRow = !(this.endOfData);
                return hasRow;
            }
        }

        public override System.Collections.IEnumerator GetEnumerator()
        {
            System.Collections.IEnumerator enumerator;
            // DbEnumerator moves by calling Read on this reader, so enumerating consumes rows from
            // the current position and yields each row as a record.
            enumerator = new System.Data.Common.DbEnumerator(this);
            return enumerator;
        }

        public override String GetName(Int32 ordinal)
        {
            // A result without column metadata reports an empty name for every ordinal.
            bool flag;
            flag = !(this.resultSet.GetMetadata() == null);
            String name;
            if(!flag)
            {
                name = string.Empty;
                return name;
            }
            else {
                // GetMetadata returns an array, so an ordinal outside it throws
                // IndexOutOfRangeException rather than a provider error.
                name = this.resultSet.GetMetadata()[ordinal].GetColumnAlias();
                return name;
            }
        }

        /// <summary>
        /// This returns -1 before any result has been advanced, because no ordinals exist yet. An
        /// unknown name throws.
        /// </summary>
        public override Int32 GetOrdinal(String name)
        {
            String key;
            // ToLower uses the current culture both here and in AdvanceResultSet, so the lookup
            // key and the stored aliases are lowered the same way.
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
                    // Failure reports the missing column with the code string "DataException" and
                    // puts the name as given, not lower-cased, in the message.
                    throw Failure("DataException", format, args);
                }
            }
        }

        public override DataTable GetSchemaTable()
        {
            try
            {
                // On a closed reader the null result set fails inside the try, so that case also
                // surfaces as error 400.
                DataTable schemaTable;
                // Any failure while building the schema is rethrown as a provider DbException with
                // error code 400.
                schemaTable = SchemaTable(this.resultSet.GetMetadata(), sourceName);
                return schemaTable;
            }
            catch(System.Exception ex)
            {
                string message;
                message = ex.Message;
                object[] args;
                args = new object[1];
                // Passing the caught exception as the only argument makes Error use it as the
                // inner exception and keep the message as it is, without formatting.
                args[0] = ex;
                throw Error(400, message, args);
            }
        }

        public override object GetValue(Int32 ordinal)
        {
            // Reading requires an open reader that is positioned on a row.
            EnsureReadable();
            object value;
            // The engine returns the raw column value. A null becomes DBNull.Value, and both the
            // type code switch and the extension are skipped for it.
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
                // The code comes from the columnTypes built by AdvanceResultSet, so this needs the
                // current result's column map to exist.
                dataType = columnTypes[ordinal];
                int typeCode;
                typeCode = dataType;
                // Some type codes are normalised through ProviderDefaults before the optional type
                // extension sees the value. Codes 7 and 8 pass through unchanged, as do codes that
                // are not listed.
                switch(typeCode)
                {
                    // Codes 5 and 6 go through ToDateTime: a DateTimeOffset loses its offset and
                    // keeps its clock time, and a string is parsed with the invariant culture.
                    case 5:
                        value = ToDateTime(value);
                        break;
                    case 6:
                        value = ToDateTime(value);
                        break;
                    // Code 17 goes through ToTimeSpan, so a DateTime becomes its time of day; for
                    // example, 14:30 on any day gives 14:30:00.
                    case 17:
                        value = ToTimeSpan(value);
                        break;
                    // Code 9 goes through ToDecimal, which unwraps a BigDecimal into its decimal
                    // Value; any other object is returned unchanged.
                    case 9:
                        value = ToDecimal(value);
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
                    // The extension is asked with the column's own type code, and it receives the
                    // value after normalisation, not the raw engine value.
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

        public override int GetValues(object[] values)
        {
            bool flag;
            flag = !(values == null);
            if(!flag)
            {
                throw new System.ArgumentNullException(XI.u("DataReader values are null.", new object[0]));
            }

            EnsureReadable();
            int count;
            // For example, an array of 3 against a result of 5 columns fills ordinals 0 to 2 and
            // returns 3, and an empty array returns 0 without calling GetValue.
            count = Math.Min(values.Length, FieldCount);
            int index;
            index = 0;
            while(index < count)
            {
                // Only as many columns as both the array and FieldCount allow are filled. The
                // method returns that count.
                values[index] = GetValue(index);
                index++;
            }

            int result;
            result = count;
            return result;
        }
        public override bool IsDBNull(Int32 ordinal)
        {
            bool result;
            // This goes through GetValue, so it needs a readable reader and runs the same
            // conversions, and it reports true when the engine value was null.
            result = (GetValue(ordinal) is System.DBNull);
            return result;
        }
        public override Type GetFieldType(Int32 ordinal)
        {
            System.Type fieldType;
            // FieldType maps unlisted codes to string, so a column of an unknown engine type is
            // still reported, as System.String.
            fieldType = FieldType(columnTypes[ordinal]);
            return fieldType;
        }
        public override String GetDataTypeName(Int32 ordinal)
        {
            Type fieldType;
            fieldType = GetFieldType(ordinal);
            String typeName;
            bool hasType;
            hasType = (fieldType != null);
            if(hasType)
            {
                // The name is the .NET type's assembly-qualified name, unlike the schema table,
                // whose DataTypeName column holds the engine's own type name.
                typeName = fieldType.AssemblyQualifiedName;
            }
            else
            {
                typeName = null;
            }

            return typeName;
        }
        public override bool GetBoolean(Int32 ordinal)
        {
            bool result;
            // Each typed getter passes its type code to GetTypedValue, which throws the
            // invalid-value error 401 when the engine value is null, so callers test IsDBNull
            // first.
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
        public override System.Guid GetGuid(Int32 ordinal)
        {
            object value;
            // The engine value is fetched with code 16 and must be non-null. The type extension is
            // then consulted with code 9 for the Guid conversion.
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

            // Without a conversion from the extension, the value must be a string in Guid format.
            // Any cast or parse failure is reported as the reader's invalid-value error.
            try
            {
                string text;
                text = (System.String)value;
                result = new System.Guid(text);
            }
            catch(System.Exception)
            {
                this.ThrowInvalidValue();
                // ThrowInvalidValue always throws. This assignment exists only so the compiler
                // sees result as assigned.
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
        public override Int64 GetBytes(Int32 ordinal, Int64 dataOffset, byte[] buffer, Int32 bufferOffset, Int32 length)
        {
            byte[] data;
            // The cast needs the engine to hand back a byte array for code 1; any other type
            // throws InvalidCastException before the null check.
            data = (byte[])this.resultSet.GetValue(ordinal, 1);
            bool flag;
            flag = !(data == null);
            if(!flag)
            {
                this.ThrowInvalidValue();
            }

            flag = !(buffer == null);
            long result;
            // A null buffer asks only for the total length of the value, following the
            // DbDataReader convention.
            if(!flag)
            {
                result = data.Length;
                return result;
            }
            else {
                // bufferOffset must index an existing element of buffer, so a zero-length buffer
                // is rejected even when length is 0.
                flag = bufferOffset < buffer.Length && bufferOffset >= 0;
                if(!flag)
                {
                    throw new System.IndexOutOfRangeException("bufferOffset");
                }

                // For example, a buffer of 8 with bufferOffset 5 and length 4 needs 9 slots and
                // throws. Both range errors carry the name bufferOffset.
                flag = buffer.Length >= bufferOffset + length;
                if(!flag)
                {
                    throw new System.IndexOutOfRangeException("bufferOffset");
                }

                // The dataOffset must be non-negative and inside the data. An offset of 0 on empty
                // data is still allowed, so an empty value copies zero bytes instead of throwing.
                flag = dataOffset >= 0 && !(dataOffset >= data.Length && data.Length > 0);
                if(!flag)
                {
                    throw new System.IndexOutOfRangeException("dataOffset");
                }

                // When fewer bytes remain than requested, length shrinks to what is left. For
                // example, 10 bytes of data at offset 6 with length 8 copy 4 bytes and return 4.
                flag = data.Length >= dataOffset + length;
                if(!flag)
                {
                    length = (System.Int32)(data.Length - dataOffset);
                }

                // The returned count is the number of bytes actually copied, after any shrinking
                // of length above.
                System.Buffer.BlockCopy(data, (System.Int32)dataOffset, buffer, bufferOffset, length);
                result = length;
                return result;
            }
        }
        public override Int64 GetChars(Int32 ordinal, Int64 dataOffset, char[] buffer, Int32 bufferOffset, Int32 length)
        {
            bool flag;
            // Unlike GetBytes, a null buffer is an error here, not a request for the value's
            // length.
            flag = !(buffer == null);
            if(!flag)
            {
                throw new System.ArgumentNullException(XI.u("DataReader buffer is null.", new object[0]));
            }

            string text;
            // GetString throws the invalid-value error when the engine value is null, so the empty
            // check below only meets a null that a type extension produced.
            text = this.GetString(ordinal);
            // A null or empty string copies nothing and returns 0.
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
                // The count is limited by the characters left after dataOffset, the room left in
                // the buffer, and length. For example, 10 characters at offset 3 into a buffer of
                // 5 at offset 1 with length 10 copy 4 characters.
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
        internal BigDecimal getBigDecimal(int ordinal)
        {
            BigDecimal result;
            // Code 1002 goes to the engine. When no extension converts the value, the unboxing
            // cast in GetTypedValue needs it to be a BigDecimal already.
            result = this.GetTypedValue<BigDecimal>(ordinal, 1002);
            return result;
        }
        internal System.TimeSpan getTimeSpan(int ordinal)
        {
            System.TimeSpan result;
            result = this.GetTypedValue<System.TimeSpan>(ordinal, 17);
            return result;
        }
        T GetTypedValue<T>(int ordinal, int dataType)
        {
            object value;
            // The requested type code, not the column's own code from columnTypes, is passed to
            // the engine, so these getters do not depend on the column map.
            value = this.resultSet.GetValue(ordinal, dataType);
            bool flag;
            flag = !(value == null);
            if(!flag)
            {
                this.ThrowInvalidValue();
            }

            // A type extension that accepts the column and type takes precedence, and its result
            // is cast directly to T.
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

            // Codes 17 and 6 are normalised the same way as in GetValue, so that the cast to T can
            // succeed.
            int typeCode;
            typeCode = dataType;
            switch(typeCode)
            {
                case 17:
                    value = ToTimeSpan(value);
                    break;
                case 6:
                    value = ToDateTime(value);
                    break;
            }

            // The cast unboxes, so the object must already be exactly T. A boxed int does not
            // unbox as long, and a mismatch throws an InvalidCastException that is not wrapped.
            result = (T)value;
            return result;
        }

        /// <summary>
        /// Guards value reads: a closed reader throws error 300, and a reader past its last row
        /// throws error 302, "No data exists for the row or column."
        /// </summary>
        void EnsureReadable()
        {
            bool flag;
            flag = !(this.resultSet == null);
            if(!flag)
            {
                throw Error(300, null, null);
            }

            flag = !(this.endOfData);
            if(!flag)
            {
                throw Error(302, null, null);
            }
        }

        internal Int32 getFieldCount()
        {
            Int32 count;
            bool flag;
            // A result without metadata reports zero fields.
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

        internal Int32 getRecordsAffected()
        {
            Int32 result;
            // Returns the total that AdvanceResultSet kept over the results visited so far, or the
            // engine's negative count when no positive total existed yet.
            result = totalRowsAffected;
            return result;
        }

        internal Int32 getDepth()
        {
            Int32 result;
            // Returns 0 whatever the current result is.
            result = 0;
            return result;
        }

        internal bool hasRows()
        {
            bool result;
            // Reflects only what AdvanceResultSet found: it stays false until a result has been
            // advanced, and Read does not change it.
            result = this.rowsPresent;
            return result;
        }

        internal bool isClosed()
        {
            bool result;
            // A reader built with a null result set is closed from the start, and otherwise Close
            // is what nulls the field.
            result = this.resultSet == null;
            return result;
        }

        void ThrowInvalidValue()
        {
            // Shared by GetTypedValue, GetGuid and GetBytes for a null or unusable engine value.
            throw Error(401, null, null);
        }

        internal void AdvanceResultSet()
        {
            bool flag;
            flag = !(this.resultSet == null);
            if(!flag)
            {
                this.rowsPresent = false;
            }
            else {
                // Next is called here to learn whether the result has rows. A true answer leaves
                // the engine on the first row, which Read then returns without advancing.
                flag = !(this.resultSet.Next());
                if(!flag)
                {
                    this.rowsPresent = true;
                    this.firstRowPending = true;
                }
                else {
                    this.rowsPresent = false;
                }

                // While the affected count is unknown (negative), the running total is reset, so
                // it restarts from the next known count. Known counts add up across results. An
                // unknown count is stored as-is only when no positive total exists yet. For
                // example, counts 3 then 5 give 8, while -1 at the start gives -1.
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

                // Tracing counts 3, -1, 5: the 3 gives 3; the -1 is unknown and adds nothing,
                // leaving 3; before the 5 the unknown flag resets the total to 0, so the final
                // total is 5.
                rowsAffectedUnknown = affected < 0;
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

                // endOfData is cleared for every new result, even one whose Next returned false,
                // so the next Read asks the engine again.
                this.endOfData = false;
                EvdeFen.Sql.ColumnInfo[] columns;
                columns = this.resultSet.GetMetadata();
                flag = !(columns == null);
                if(!flag)
                {
                    // Without metadata both maps are dropped, so GetOrdinal returns -1 and a later
                    // DefineCoumnDictionary call advances again.
                    columnTypes = null;
                    ordinals = null;
                }
                else {
                    // Column aliases are stored in lower case, and only the first column with a
                    // given alias gets an ordinal. GetOrdinal lower-cases its argument, which
                    // makes lookups case-insensitive and returns the first of any duplicates.
                    columnTypes = new int[columns.Length];
                    ordinals = new System.Collections.Hashtable();
                    int index;
                    index = 0;
                    while(index < columns.Length)
                    {
                        // The type code recorded here is what GetValue switches on and what
                        // GetFieldType maps to a .NET type.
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
        internal void SetTypeExtension(IDataTypeExtension extension)
        {
            // Passing null removes the extension, and values then come back with only the built-in
            // normalisation.
            this.typeExtension = extension;
        }

        public virtual System.Collections.Generic.List<EvdeFen.Sql.SQLWarning> GetWarnings()
        {
            System.Collections.Generic.List<EvdeFen.Sql.SQLWarning> warnings;
            bool flag;
            // Warnings come from the result set only when it implements IWarningsSupport. A closed
            // reader, or one without that support, returns null rather than an empty list.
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

        public virtual void ClearWarnings()
        {
            bool flag;
            // Clearing does nothing on a closed reader or on a result set without warning support.
            flag = this.resultSet == null || !(this.resultSet is EvdeFen.Sql.IWarningsSupport);
            if(!flag)
            {
                ((EvdeFen.Sql.IWarningsSupport)this.resultSet).ClearWarnings();
            }
        }

        /// <summary>Sets how date values are read (the connection's time zone option).</summary>
        internal void SetTimeZoneMode(object timeZoneOption)
        {
            this.timeZoneOption = timeZoneOption;
        }
        object timeZoneOption;

        /// <summary>Builds the name-to-ordinal map of the current result before the first read.</summary>
        internal void DefineCoumnDictionary()
        {
            // Runs only while no map exists, so once a result with columns has been advanced,
            // later calls leave the current row position alone.
            if (this.resultSet != null && ordinals == null)
            {
                AdvanceResultSet();
            }
        }

        static Exception Error(int code, string message, object[] args)
        {
            // The message falls back on the code: 300 and 302 have fixed texts, and any other code
            // gets a generic one; for example, 401 gives "Data reader error 401."
            string text = message ?? (code == 300 ? "The data reader is closed." : code == 302 ? "No data exists for the row or column." : "Data reader error " + code + ".");
            Exception inner = args != null && args.Length > 0 ? args[0] as Exception : null;
            // A first argument that is an exception becomes the inner exception, and the text is
            // used as it is. Other non-empty arguments go to XI.u with the text. The code becomes
            // the OperationException's code string, written with the invariant culture.
            return ProviderException.L(new OperationException(code.ToString(CultureInfo.InvariantCulture), inner == null && args != null && args.Length > 0 ? XI.u(text, args) : text));
        }

        static Exception Failure(string code, string format, object[] args)
        {
            // Unlike Error, the code is given as a string, and the format and args always go to
            // XI.u.
            return ProviderException.L(new OperationException(code, XI.u(format, args)));
        }

        static object ToDateTime(object value)
        {
            // DateTimeOffset.DateTime keeps the clock time and drops the offset. A string that
            // DateTime.Parse rejects throws FormatException, and other types pass through
            // unchanged.
            return value is DateTimeOffset ? ((DateTimeOffset)value).DateTime : value is string ? (object)DateTime.Parse((string)value, CultureInfo.InvariantCulture) : value;
        }

        static object ToTimeSpan(object value)
        {
            // A DateTime keeps only its time of day. TimeSpan.Parse with the invariant culture
            // reads strings such as 14:30:00, and other types pass through unchanged.
            return value is DateTime ? ((DateTime)value).TimeOfDay : value is string ? (object)TimeSpan.Parse((string)value, CultureInfo.InvariantCulture) : value;
        }

        static object ToDecimal(object value)
        {
            // Only a BigDecimal is unwrapped to its Value; every other object passes through
            // unchanged.
            return value is BigDecimal ? (object)((BigDecimal)value).Value : value;
        }

        /// <summary>The .NET type of an engine data type code.</summary>
        static Type FieldType(int dataType)
        {
            // DATE and TIMESTAMP both map to DateTime, and any code that is not listed, including
            // an unknown one, falls back to string.
            switch (dataType)
            {
                case ColumnInfo.DATA_TYPE_BINARY: return typeof(byte[]);
                case ColumnInfo.DATA_TYPE_TINYINT: return typeof(byte);
                case ColumnInfo.DATA_TYPE_BOOLEAN: return typeof(bool);
                case ColumnInfo.DATA_TYPE_DATE:
                case ColumnInfo.DATA_TYPE_TIMESTAMP: return typeof(DateTime);
                case ColumnInfo.DATA_TYPE_DECIMAL: return typeof(decimal);
                case ColumnInfo.DATA_TYPE_DOUBLE: return typeof(double);
                case 9: return typeof(decimal);
                case ColumnInfo.DATA_TYPE_SMALLINT: return typeof(short);
                case ColumnInfo.DATA_TYPE_INTEGER: return typeof(int);
                case ColumnInfo.DATA_TYPE_BIGINT: return typeof(long);
                case ColumnInfo.DATA_TYPE_FLOAT: return typeof(float);
                case ColumnInfo.DATA_TYPE_TIME: return typeof(TimeSpan);
                case ColumnInfo.DATA_TYPE_OBJECT: return typeof(object);
                default: return typeof(string);
            }
        }

        /// <summary>The schema table of a result: one row per column, named after the source.</summary>
        static DataTable SchemaTable(ColumnInfo[] columns, string sourceName)
        {
            // The table always has these thirteen columns, and a null column array gives it no
            // rows.
            DataTable table = new DataTable("SchemaTable");
            table.Columns.Add("ColumnName", typeof(string));
            table.Columns.Add("ColumnOrdinal", typeof(int));
            table.Columns.Add("ColumnSize", typeof(int));
            table.Columns.Add("NumericPrecision", typeof(int));
            table.Columns.Add("NumericScale", typeof(int));
            table.Columns.Add("DataType", typeof(Type));
            table.Columns.Add("DataTypeName", typeof(string));
            table.Columns.Add("AllowDBNull", typeof(bool));
            table.Columns.Add("IsReadOnly", typeof(bool));
            table.Columns.Add("IsKey", typeof(bool));
            table.Columns.Add("IsAutoIncrement", typeof(bool));
            table.Columns.Add("BaseTableName", typeof(string));
            table.Columns.Add("BaseColumnName", typeof(string));
            if (columns != null)
            {
                for (int i = 0; i < columns.Length; i++)
                {
                    ColumnInfo c = columns[i];
                    // Values are given in the same order as the columns were added above, so
                    // adding or moving a schema column needs the same change here. ColumnOrdinal
                    // is the array position, and BaseTableName comes from AL.DefaultIfEmpty over
                    // the column's table name and sourceName.
                    table.Rows.Add(c.GetColumnAlias(), i, c.GetColumnSize(), c.GetPrecision(), c.GetScale(), FieldType(c.GetDataType()), c.GetDataTypeName(), c.GetIsNullable(), c.GetIsReadonly(), c.GetIsKey(), c.GetIsAutoIncrement(), AL.DefaultIfEmpty(c.GetTableName(), sourceName), c.GetColumnName());
                }
            }
            return table;
        }
    }
}

namespace EvdeFen.ADO.NET.Exchange {
	/// <summary>A decimal value with its scale and precision, as the data reader returns it.</summary>
	public sealed class BigDecimal {
		/// <summary>
		/// The wrapped value. Its scale travels inside the decimal itself, so 1.50m and 1.5m give
		/// different scales here.
		/// </summary>
		internal readonly decimal Value;

		public BigDecimal(decimal value) {
			Value = value;
		}

		public int getScale() {
			// Bits 16 to 23 of the fourth GetBits element hold the decimal's scale; for example,
			// 12.340m gives 3.
			return (decimal.GetBits(Value)[3] >> 16) & 0xFF;
		}

		public int getPrecision() {
			// Precision counts the integer digits plus the scale. For example, 123.45m gives 3 + 2
			// = 5, and 12.340m gives 2 + 3 = 5.
			string digits = decimal.Truncate(Math.Abs(Value)).ToString(System.Globalization.CultureInfo.InvariantCulture).TrimStart('0');
			// An integer part of zero trims to an empty string and so counts no digits: 0.05m
			// gives 1 + 2 - 1 = 2, and 0m gives 0.
			return Math.Max(digits.Length, 1) + getScale() - (digits.Length == 0 ? 1 : 0);
		}

		public bool isPositive() {
			// Zero is not positive, so 0m and negative values both give false.
			return Value > 0;
		}

		public string toString() {
			// Decimal formatting keeps the trailing zeros of the scale, so 12.340m prints 12.340,
			// with a dot under the invariant culture.
			return Value.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}

		public override string ToString() {
			// Delegates to toString, so both spellings print the same text.
			return toString();
		}
	}
}
