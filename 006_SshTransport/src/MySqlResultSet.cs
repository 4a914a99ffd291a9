/*
 * Reads MySQL query responses packet by packet and exposes them as a forward-only result set.
 * ReadResultHeader consumes OK, error and column-count packets and then the column definitions.
 * Next pulls each row packet into rowBuffer, whose descriptors point into that packet, and
 * ConvertColumnValue decodes a column only when asked. The fields state, hasMoreResults and
 * rowsDone carry progress between calls; the more-results flag (bit 8) decides whether NextResult
 * can advance. Reset must supply the charset map and packet source before any read.
 */
using System;
using System.Text;

using EvdeFen;
using EvdeFen.Sql;

namespace SshTransport
{
  internal class MySqlResultSet : IResultSet, IMultipleResultSet, IResultReader
  {
    // Private fileds
    private IValueConverter converter;
    /// <summary>
    /// Supplies server capabilities, client encoding and per-column charsets; it stays null until
    /// Reset is given one.
    /// </summary>
    private CharsetMap charsetMap;
    private ResponsePackets packets;
    /// <summary>
    /// 0 after a reset, 1 after an OK header, 2 after an error header, 3 once column definitions
    /// are read and rows may follow. Next reads rows only in state 3.
    /// </summary>
    private int state;
    private int rowsAffected;
    private object lastInsertId;
    private bool rowsDone;
    private ColumnMetadata[] parameterColumns;
    private ColumnMetadata[] columns;
    private bool hasMoreResults;
    /// <summary>
    /// Its NullBitmap holds the current row packet and its Parameters hold the per-column
    /// descriptors into it.
    /// </summary>
    protected internal ParameterSet rowBuffer;
    private ColumnInfo[] columnInfos;
    private ColumnInfo[] metadata;
    private QueryContext queryContext;
    /// <summary>
    /// Set when an OK packet with more results came before the current column set within a single
    /// ReadResultHeader call.
    /// </summary>
    private bool hasResult;
    /// <summary>
    /// Index of the last packet in the packet list once column definitions have been read.
    /// </summary>
    private int packetIndex;
    /// <summary>
    /// When true, zero dates and times in requested date, datetime or time columns come back as
    /// null instead of being parsed.
    /// </summary>
    private bool rawMode;
    private MySqlClientConnection connection;
    private int position = -1;

    #region Constructor
    /// <summary>
    /// Reset(null, null) leaves the charset map and packet source null, so Reset must be called
    /// again with real ones before any header or row is read.
    /// </summary>
    public
    MySqlResultSet(QueryContext context, MySqlClientConnection owner)
    {
      Reset(null, null);

      queryContext = context;
      connection = owner;

      if (connection != null)
        converter = connection.GetConfig();
      else
        converter = null;

      hasResult = false;
      rowsDone = false;
      rawMode = false;
    }
    #endregion

    #region IResultSet implementation
    #region Reading methods
    public bool
    Previous()
    {
      throw new SerializationException("MySqlResult", "Moving previous is not supported by current cursor.");
    }

    /// <summary>
    /// Advances to the next row packet and returns true while rows remain. Before each read the
    /// previous packet goes back to its owner, so column values of a row must be read before Next
    /// is called again.
    /// </summary>
    public bool
    Next()
    {
      // Finished, or the last header was not a column set: the buffered packet is handed back and
      // nothing is read.
      if (rowsDone || state != 3)
      {
        if (rowBuffer != null && rowBuffer.NullBitmap != null)
        {
          packets.ReturnToOwner(rowBuffer.NullBitmap);
        }
        return false;
      }
      else
      {
        int columnCount = columns.Length;

        if (columnCount > 0)
        {
          if (rowBuffer.NullBitmap != null)
          {
            packets.ReturnToOwner(rowBuffer.NullBitmap);
          }
          rowBuffer.NullBitmap = null;

          byte[] packet = null;

          int packetLength = 0;

          packet = packets.ReadNext(true);

          packetLength = (packet == null) ? 0 : PacketParser.GetPacketLength(packet);

          try
          {
            int marker = ProtocolHelper.ReadPacketMarker(packet, packetLength);

            // An EOF packet ends the rows; its flags say whether another result follows.
            if (marker == 254)
            {
              FlagsPacket eof = new FlagsPacket();

              ProtocolHelper.ReadEofPacket(packet, -1, eof);

              hasMoreResults = eof.HasFlag(8);

              rowsDone = true;

              return false;
            }

            // An OK packet can also end the rows; it updates the affected count and the insert id,
            // where an id of 0 or less is stored as null.
            if (marker == 0)
            {
              OkPacket ok = PacketParser.ReadOkPacket(new ByteArrayReader(packet), charsetMap.GetServerCapabilities(), charsetMap.GetClientEncoding());

              hasMoreResults = ok.HasStatusFlag(8);

              rowsAffected = ok.GetAffectedRows();

              int insertId = ok.GetLastInsertId();

              if (insertId > 0)
              {
                lastInsertId = insertId;
              }
              else
              {
                lastInsertId = null;
              }

              rowsDone = true;

              return false;
            }

            // An error packet throws: code 1053 raises ServerException, and any other code raises
            // SerializationException with the server text.
            if (marker == 255)
            {
              ErrorPacket error = PacketParser.ReadErrorPacket(new ByteArrayReader(packet), charsetMap.GetServerCapabilities(), charsetMap.GetClientEncoding());

              if (error.GetErrorCode() == 1053)
              {
                throw new ServerException("QueryResult", error.GetMessage());
              }

              throw new SerializationException("QueryResult", error.ToDisplayString());
            }

            // An ordinary row: keep the packet, then let ReadRowOffsets fill each descriptor's
            // offset and size for columnCount columns.
            this.PrepareRow(packet);

            PacketParser.ReadRowOffsets(rowBuffer, packet, columnCount);
          }
          catch (PacketException ex)
          {
            SqlTextBuilder s = new SqlTextBuilder();

            s.eY(LocalizedMessages.FormatMessage("Invalid row packet.", new object[0]));
            s.Append(CryptoWrapException.GetMessage(ex));

            throw new SerializationException("QueryResult", s.GetText());
          }
        }

        // True only when a row packet is now held in the buffer.
        return (rowBuffer.NullBitmap != null);
      }
    }
    #endregion

    #region Reposition methods
    public bool
    Absolute(int position)
    {
      throw new SerializationException("MySqlResult", "Moving absolute is not supported by current cursor.");
    }

    /// <summary>
    /// Drains and discards any remaining rows, ignoring errors, so the connection stays in step
    /// with the server's packet stream. It then releases or flags the connection and resets state
    /// while keeping the same charset map and packet source.
    /// </summary>
    public void
    Close()
    {
      // Skip all remainder rows.
      try
      {
        while (Next()) ;
      }
      catch (Exception)
      {
      }

      if (packets != null)
        packets.ResetReceiverState();

      if (connection != null)
      {
        // In legacy mode the connection is closed and dropped here; otherwise only its state flag
        // is cleared.
        if (connection.IsLegacyMode())
        {
          connection.Close();
          connection = null;
        }
        else
        {
          if (connection.GetStateFlag())
            connection.SetStateFlag(false);
        }
      }

      Reset(charsetMap, packets);
    }

    /// <summary>
    /// Built lazily, once per column set: ReadResultHeader sets metadata to null when new columns
    /// arrive, so the next call rebuilds it. With no columns the result is an empty array.
    /// </summary>
    public ColumnInfo[] GetMetadata()
    {
      if (metadata == null)
      {
        int count = GetColumnCount();

        metadata = new ColumnInfo[count];

        NameMap names = new NameMap();

        for (int i = 0; i < count; i++)
        {
          ColumnMetadata column = columns[i];

          metadata[i] = BuildColumnInfo(names, i, column);
        }
      }

      return metadata;
    }

    /// <summary>
    /// Takes the type from metadata, which must already have been built by GetMetadata; this method
    /// does not build it.
    /// </summary>
    public Object GetValue(int index)
    {
      int type = metadata[index].GetDataType();

      object res = GetValue(index, type);

      return res;
    }

    public Object GetValue(int index, int type)
    {
      object res = ReadColumnValue(index, type);

      return res;
    }
    #endregion

    #region Information methods
    public int GetColumnCount()
    {
      int res = (columns == null) ? 0 : columns.Length;

      return res;
    }

    public void SetPosition(int value)
    {
      position = value;
    }

    public int GetPosition()
    {
      int res = position;

      return res;
    }

    public int GetRowsAffected()
    {
      int res = rowsAffected;

      return res;
    }

    public void AddNextPageWatcher(INextPageWatcher watcher)
    {
    }
    #endregion
    #endregion

    #region IMultipleResultSet implementation
    public object GetLastInsertId()
    {
      object res = lastInsertId;

      return res;
    }
    #endregion

    #region Internal methods
    /// <summary>
    /// Clears the per-result state and swaps in new sources. It does not touch rowsDone, hasResult,
    /// metadata or position.
    /// </summary>
    public void Reset(CharsetMap dataSource, ResponsePackets connection)
    {
      charsetMap = dataSource;

      packets = connection;

      state = 0;

      hasMoreResults = true;

      rowsAffected = 0;

      lastInsertId = null;

      parameterColumns = new ColumnMetadata[0];

      columns = new ColumnMetadata[0];

      rowBuffer = new ParameterSet();

      packetIndex = 0;

      columnInfos = null;
    }

    /// <summary>
    /// True only in state 1, that is, after a header that was an OK packet.
    /// </summary>
    public bool HasPendingRows()
    {
      bool res = (state == 1);

      return res;
    }

    public ColumnMetadata GetFieldInfo(int index)
    {
      ColumnMetadata res = (index > -1 && columns != null && index < columns.Length) ? columns[index] : null;

      return res;
    }
    #endregion

    #region Batch Execution
    /// <summary>
    /// Skips the rest of the current rows, then reads the next header. It returns true only when
    /// that header gave columns whose rows are still unread (code 0). Every failure, including
    /// protocol errors, is rethrown as SerializationException.
    /// </summary>
    public bool NextResult()
    {
      bool res;

      try
      {
        while (Next());

        res = (this.ReadResultHeader() == 0);
      }
      catch (Exception e)
      {
        throw new SerializationException("", CryptoWrapException.GetMessage(e));
      }

      return res;
    }

    public bool IsLastResult()
    {
      bool res = hasResult;

      return res;
    }

    /// <summary>
    /// Takes the next queued or fetched packet and reads a length-encoded integer from its start.
    /// </summary>
    public int ReadServerStatus()
    {
      byte[] packet = packets.DequeueOrFetch(true, true);

      int packetLength = (packet == null) ? 0 : packet.Length;

      int status = ProtocolHelper.ReadLengthEncodedInteger(packet, packetLength);

      return status;
    }

    /// <summary>
    /// Reads the next result header. It returns -1 when no result follows or the expected first row
    /// is missing, 0 when columns are ready and no row has been read yet, and 4 when a preceding OK
    /// packet led here and the first row is already buffered. Example: for an update followed by a
    /// select, the first packet is an OK packet with bit 8 set, so state becomes 1 and hasResult
    /// becomes true. The next packet gives 2 columns, which are read with their EOF, state becomes
    /// 3, and Next loads the first row, so the method returns 4.
    /// </summary>
    public int ReadResultHeader()
    {
      state = 0;

      if (!hasMoreResults)
      {
        return -1;
      }

      hasResult = false;

      int count;

      // OK packets with more results are consumed in a loop, so only the last one's affected rows
      // and insert id are kept.
      while (true)
      {
        byte[] packet = packets.ReadNext(true);

        count = ProtocolHelper.ReadLengthEncodedInteger(packet, -1);

        if (count == 0)
        {
          OkPacket ok = PacketParser.ReadOkPacket(new ByteArrayReader(packet), charsetMap.GetServerCapabilities(), charsetMap.GetClientEncoding());

          state = 1;

          rowsAffected = ok.GetAffectedRows();

          int insertId = ok.GetLastInsertId();

          if (insertId > 0)
          {
            lastInsertId = insertId;
          }
          else
          {
            lastInsertId = null;
          }

          hasMoreResults = ok.HasStatusFlag(8);

          // An OK packet without the more-results bit ends the response.
          if (!hasMoreResults)
          {
            return -1;
          }

          hasResult = true;
        }
        else if (count == 255)
        {
          // Errors throw in every case; a code of 1053 becomes ServerException, and a failure to
          // parse the packet becomes SerializationException.
          state = 2;

          ErrorPacket error = new ErrorPacket();
          try
          {
            error = PacketParser.ReadErrorPacket(new ByteArrayReader(packet), charsetMap.GetServerCapabilities(), charsetMap.GetClientEncoding());
            if (error.GetErrorCode() == 1053)
            {
              throw new ServerException("QueryResult", error.GetMessage());
            }
          }
          catch (PacketException s)
          {
            throw new SerializationException("QueryResult", MySqlError.GetExceptionMessage(s));
          }

          throw new SerializationException("QueryResult", error.ToDisplayString());
        }
        else if (count == 251)
        {
          // A column count of 251 is rejected as an unsupported local-infile request.
          throw LocalizedMessages.CreateException("QueryResult", "The packet '{0}' is not supported.", new object[] { "Protocol::LOCAL_INFILE_Data" });
        }
        else
        {
          break;
        }
      }

      // Only a negative count reaches the else branch, because 0 is handled inside the loop.
      if (count > 0)
      {
        columns = ReadColumns(count);

        // Clearing the descriptors makes PrepareRow allocate new ones sized for the new column
        // count.
        rowBuffer.ClearParameters();

        metadata = null;

        state = 3;

        // Records where the column definitions end in the packet list; GetLastColumnIndex returns
        // this index.
        packetIndex = packets.GetPackets().Count - 1;
      }
      else
      {
        throw LocalizedMessages.CreateException("QueryResult", "Invalid column count.", new object[0]);
      }

      rowsDone = false;

      // The first row is read here so that OnFieldsLoaded can capture it, which the
      // stored-procedure subclass relies on.
      if (hasResult)
      {
        metadata = GetMetadata();

        if (Next())
        {
          OnFieldsLoaded();
          return 4;
        }
        else
          return -1;
      }
      else
      {
        return 0;
      }
    }

    public int GetLastColumnIndex()
    {
      int res = packetIndex;

      return res;
    }

    /// <summary>
    /// Parameter definitions are read before column definitions, in the order their packets arrive.
    /// A count of 0 reads no packets and gives an empty array.
    /// </summary>
    public void LoadColumnSets(int parameterCount, int columnCount)
    {
      parameterColumns = ReadColumns(parameterCount);

      columns = ReadColumns(columnCount);

      rowBuffer.ClearParameters();
    }

    public void SetRawMode(bool val)
    {
      rawMode = val;
    }

    /// <summary>
    /// Hook called by ReadResultHeader right after the first row is buffered, before it returns 4.
    /// </summary>
    protected internal virtual void OnFieldsLoaded()
    { }
    #endregion

    #region Conversion methods
    /// <summary>
    /// Maps one column definition to a ColumnInfo, deriving size, precision and scale from the
    /// column type and its byte length. The names argument is not read.
    /// </summary>
    private ColumnInfo BuildColumnInfo(NameMap names, int index, ColumnMetadata column)
    {
      string tableName = column.tableName;

      string label, name, originalTable, alias, catalog, schema;

      // The table name goes into label or name depending on the protocol setting, and label ??
      // name picks whichever one is set.
      if (ProtocolHelper.IsEnabled)
      {
        label = tableName;
        name = "";
      }
      else
      {
        label = null;
        name = tableName;
      }

      originalTable = column.originalTableName;

      alias = column.columnAlias;

      catalog = column.catalogName;

      schema = column.schemaName;

      // An empty catalog falls back to the schema name.
      if (SecurityHelpers.IsNullOrEmpty(catalog))
      {
        catalog = schema;
      }

      CharsetSettings charset = column.GetCharsetSettings();

      int dataType = PacketParser.GetDataType(column.columnType, column.columnLength, column.IsUnsigned(), column.IsBinary());

      int size = column.columnLength, precision, scale = 0;

      // Fixed-width integer codes get a digit count plus one for the sign when signed; for
      // example, code 3 signed gives size 11 and unsigned gives 10.
      switch (column.columnType)
      {
        case 1:
          scale = 0;
          size = 3 + ((column.IsUnsigned()) ? 0 : 1);
          precision = size;
          break;
        case 2:
          scale = 0;
          size = 5 + ((column.IsUnsigned()) ? 0 : 1);
          precision = size;
          break;
        case 9:
          scale = 0;
          size = 7 + ((column.IsUnsigned()) ? 0 : 1);
          precision = size;
          break;
        case 3:
          scale = 0;
          size = 10 + ((column.IsUnsigned()) ? 0 : 1);
          precision = size;
          break;
        case 8:
          scale = 0;
          size = 19 + ((column.IsUnsigned()) ? 0 : 1);
          precision = size;
          break;
        // Precision is the length minus one for the decimal point and minus one more when signed;
        // for example, length 12 signed with 2 decimals gives precision 10 and scale 2.
        case 0:
        case 246:
          precision = size;
          if (!column.IsUnsigned())
          {
            precision--;
          }

          precision--;
          scale = column.decimals;
          break;
        case 4:
        case 5:
          precision = size;
          scale = column.decimals;
          break;
        case 16:
          precision = size;
          scale = 0;
          break;
        // Character codes divide the byte length by the charset's GetColumnCount value; for
        // example, 30 divided by 3 gives size 10.
        case 15:
        case 247:
        case 248:
        case 253:
        case 254:
          size /= charset.GetColumnCount();
          precision = size;
          break;
        case 7:
        case 10:
        case 11:
        case 12:
        case 13:
        case 17:
        case 18:
        case 19:
          precision = size;
          scale = column.decimals;
          break;
        // A negative length is treated as unbounded. Only non-binary, non-blob columns are divided
        // by the charset value.
        case 252:
          if (size < 0)
            size = int.MaxValue;

          if (column.IsBinary() || column.IsBlob())
            precision = size;
          else
            precision = size /= charset.GetColumnCount();

          scale = 0;
          break;
        case 249:
        case 250:
        case 251:
          if (size < 0)
          {
            size = int.MaxValue;
          }

          precision = size;
          scale = 0;
          break;
        // Code 255 gets a fixed size and precision of 25 and scale -1.
        case 255:
          precision = size = 25;
          scale = -1;
          break;
        default:
          precision = size;
          scale = 0;
          break;
      }

      // The list alternates keys and values, and the loop below copies them in pairs; an unpaired
      // trailing entry would be skipped.
      ParameterCollection<string> properties = new ParameterCollection<string>();
      string systemType = PacketParser.GetSystemTypeName(column.columnType, column.columnLength, column.IsUnsigned(), column.IsBinary());

      properties.Add("SystemDataType");
      properties.Add(systemType);
      properties.Add("IsUnsigned");
      properties.Add(column.IsUnsigned() ? "true" : "false");
      properties.Add("ProviderType");
      properties.Add("" + column.GetMySqlType());

      global::SharePointProvider.RequestParameters extra = new global::SharePointProvider.RequestParameters();
      for (int i = 0; i + 1 < properties.Count; i += 2)
        extra.Add(properties[i], properties[i + 1]);

      // Nullability is taken as the inverse of IsNotNull, and IsAutoIncrement fills two positions.
      return new ColumnInfo(index, null, catalog, schema, originalTable, label ?? name, alias, alias, dataType, size, precision, scale, systemType, false, false, false, !column.IsNotNull(), column.IsAutoIncrement(), column.IsPrimaryKey(), column.IsAutoIncrement(), null, null, extra);
    }

    protected internal object ReadColumnValue(int k, int type)
    {
      return ConvertColumnValue(rowBuffer, k, type);
    }

    /// <summary>
    /// Decodes column k of a row. For binary requests (type 1) it copies the raw bytes. For all
    /// other types it decodes text with the column's encoding and hands it to the converter, or to
    /// the date and time parsers below.
    /// </summary>
    protected internal object ConvertColumnValue(ParameterSet row, int k, int type)
    {
      FieldDescriptor data = row.Parameters[k];
      string value = null;

      if (type != 1)
      {
        if (data.Size > -1)
        {
          // Code 16 is decoded as a big-endian integer and turned into decimal text; every other
          // code is decoded as text.
          if (data.TypeCode == 16)
            value = "" + BinaryReaderBase.BytesToBigEndianInteger(row.NullBitmap, data.Offset, data.Size);
          else if (data.TypeCode == 12 || data.TypeCode == 7)
            value = data.TextEncoding.GetString(row.NullBitmap, data.Offset, data.Size);
          else
            value = data.TextEncoding.GetString(row.NullBitmap, data.Offset, data.Size);
        }

        // A NULL column returns null at once, except for codes 12 and 7, whose null value goes on
        // so the zero-date check can still treat it.
        if (value == null && data.TypeCode != 12 && data.TypeCode != 7)
        {
          return null;
        }
      }
      else if (data.Size < 0)
      {
        // A binary request for a NULL column returns null.
        return null;
      }

      int serverLength = -1;

      switch (type)
      {
        // These types pass the column's decimals to the converter as its length.
        case 7:
        case 8:
        case 15:
          serverLength = GetFieldInfo(k).decimals;
          break;
        case 1:
          byte[] res = new byte[data.Size];

          ArrayUtil.Copy(row.NullBitmap, data.Offset, res, 0, data.Size);

          return res;
        // Time values skip the converter and are parsed directly, unless raw mode maps a zero time
        // to null.
        case 17:
          if (rawMode)
          {
            if (IsZeroDate(value, data.TypeCode))
              return null;
          }

          return ParseTime(value);
        // For date requests, code 13 is parsed as a year alone and code 10 by ParseDate; if
        // ParseDate fails, the converter is tried instead.
        case 5:
          if (rawMode)
          {
            if (IsZeroDate(value, data.TypeCode))
              return null;
          }

          if (data.TypeCode == 13)
          {
            return DateTimeHelper.ParseExact(value, "yyyy");
          }
          else if (data.TypeCode == 10)
          {
            try
            {
              return ParseDate(value);
            }
            catch (Exception)
            {
              break;
            }
          }
          break;
        case 6:
          if (rawMode)
          {
            if (IsZeroDate(value, data.TypeCode))
              return null;
          }

          if (data.TypeCode == 10)
          {
            try
            {
              return ParseDate(value);
            }
            catch (Exception)
            {
              break;
            }
          }
          break;
        // If conversion fails here, the result falls back to whether any text was present.
        case 3:
          {
            try
            {
              return converter.Convert(value, type, serverLength);
            }
            catch (Exception)
            {
              return value != null;
            }
          }
      }

      return converter.Convert(value, type, serverLength);
    }

    protected internal ColumnInfo[] GetColumnInfos()
    {
      ColumnInfo[] res = columnInfos;

      return res;
    }

    protected internal void SetColumnInfos(ColumnInfo[] infos)
    {
      columnInfos = infos;
    }

    /// <summary>
    /// A null value gives null. The last two fields and any fraction after the final dot are read
    /// by position, and whatever precedes them becomes the day count. Any parse failure becomes a
    /// localized format error.
    /// </summary>
    private static object ParseTime(string value)
    {
      int d = 0;
      int h = 0;
      int m = 0;
      int s = 0;
      int dot = -1;
      int total_len = 0;

      if (value == null)
      {
        return null;
      }

      try
      {
        total_len = value.Length;

        dot = value.LastIndexOf('.');

        if (dot > 0 && dot < total_len - 1)
        {
          s = Int32.Parse(PathHelpers.SubstringFrom(value, dot + 1));
          m = Int32.Parse(PathHelpers.SubstringBetween(value, dot - 2, dot));
          h = Int32.Parse(PathHelpers.SubstringBetween(value, dot - 5, dot - 3));
          d = Int32.Parse(PathHelpers.SubstringBetween(value, 0, dot - 6));
        }
        else
        {
          m = Int32.Parse(PathHelpers.SubstringFrom(value, total_len - 2));
          h = Int32.Parse(PathHelpers.SubstringBetween(value, total_len - 5, total_len - 3));
          d = Int32.Parse(PathHelpers.SubstringBetween(value, 0, total_len - 6));
        }

        // A negative day count or a leading minus makes every component negative, so the parts all
        // carry one sign.
        if (d < 0 || value[0] == '-')
        {
          h = -h;
          m = -m;
          s = -s;
        }

        return new TimeSpan(0, d, h, m, s);
      }
      catch (Exception)
      {
        throw LocalizedMessages.CreateException("Parse", "The data format of the value '{0}' is invalid for type '{1}'.", new object[] { value, "Time" });
      }
    }

    /// <summary>
    /// Reads the year, month and day from fixed character positions, so the text must start with a
    /// four-digit year and two-digit month and day, each separated by one character. Any failure
    /// becomes a localized format error.
    /// </summary>
    private static DateTimeHelper ParseDate(string value)
    {
      try
      {
        int year = Int32.Parse(PathHelpers.SubstringBetween(value, 0, 4));
        int m = Int32.Parse(PathHelpers.SubstringBetween(value, 5, 7));
        int d = Int32.Parse(PathHelpers.SubstringBetween(value, 8, 10));

        DateTimeHelper result = new DateTimeHelper(year, m, d);

        return result;
      }
      catch (Exception)
      {
        throw LocalizedMessages.CreateException("Parse", "The data format of the value '{0}' is invalid for type '{1}'.", new object[] { value, "Date" });
      }
    }
    #endregion

    #region Protocol methods
    /// <summary>
    /// Reads one definition packet per column and attaches the charset found by code page. After at
    /// least one column it also reads the closing EOF packet and updates hasMoreResults from bit 8.
    /// </summary>
    private ColumnMetadata[] ReadColumns(int columnCount)
    {
      ParameterCollection<ColumnMetadata> list = new ParameterCollection<ColumnMetadata>();

      Encoding encoding = charsetMap.GetClientEncoding();

      for (int i = 0; i < columnCount; i++)
      {
        byte[] packet = packets.ReadNext(true);

        int packetLength = (packet == null) ? 0 : packet.Length;

        // A missing or empty packet where a definition is expected throws.
        if (packetLength == 0)
        {
          throw LocalizedMessages.CreateException("QueryResult", "No expected response packet from server.", new object[0]);
        }

        try
        {
          BinaryReaderBase reader = new ByteArrayReader(packet);

          ColumnMetadata column = PacketParser.ReadColumnDefinition(reader, encoding, false);

          column.SetCharsetSettings(charsetMap.GetCharsetByCodePage(column.characterSet));

          list.Add(column);
        }
        catch (PacketException ex)
        {
          throw new SerializationException("QueryResult", MySqlError.GetExceptionMessage(ex));
        }
      }

      if (columnCount > 0)
      {
        try
        {
          byte[] eofPacket = packets.ReadNext(true);

          int eofLength = (eofPacket == null) ? 0 : eofPacket.Length;

          FlagsPacket eof = new FlagsPacket();

          ProtocolHelper.ReadEofPacket(eofPacket, eofLength, eof);

          hasMoreResults = (eof.GetServerFlags() & 8) > 0;
        }
        catch (PacketException ex)
        {
          throw new SerializationException("QueryResult", MySqlError.GetExceptionMessage(ex));
        }
      }

      return list.ToArray(typeof(ColumnMetadata));
    }

    /// <summary>
    /// Stores the packet as the current row. Descriptors are filled only when the buffer has none,
    /// which happens once per column set after ClearParameters. Offsets and sizes are filled later
    /// by ReadRowOffsets.
    /// </summary>
    private void PrepareRow(byte[] packet)
    {
      rowBuffer.NullBitmap = packet;

      if (rowBuffer.HasNoParameters())
      {
        rowBuffer.AllocateParameters(columns.Length);

        Encoding encoding = charsetMap.GetClientEncoding();

        for (int i = 0; i < columns.Length; i++)
        {
          ColumnMetadata column = columns[i];

          FieldDescriptor field = rowBuffer.Parameters[i];

          field.TypeCode = column.columnType;

          CharsetSettings charset = column.GetCharsetSettings();

          // A column without its own charset is decoded with the client encoding.
          if (charset == null)
            field.TextEncoding = encoding;
          else
            field.TextEncoding = charset.GetEncoding();
        }
      }
    }

    /// <summary>
    /// True when the value is null or equals the zero value for its type code, ignoring case. For
    /// example, code 10 with "0000-00-00" gives true. An unlisted code with non-null text gives
    /// false.
    /// </summary>
    private bool IsZeroDate(string value, int mysql_type)
    {
      string zeroValue = null;

      switch (mysql_type)
      {
        case 13:
          zeroValue = "0000";
          break;
        case 10:
          zeroValue = "0000-00-00";
          break;
        case 11:
        case 19:
          zeroValue = "00:00:00";
          break;
        case 7:
        case 12:
        case 17:
        case 18:
          zeroValue = "0000-00-00 00:00:00";
          break;
        default:
          break;
      }

      if (value != null && (zeroValue == null || !PathHelpers.EqualsIgnoreCase(value, zeroValue)))
      {
        return false;
      }
      else
      {
        return true;
      }
    }
    #endregion
  }

  #region Derivatives
  /// <summary>
  /// Adds stored-procedure output access: the first row buffered by ReadResultHeader is kept as the
  /// output row, and its columns are described as parameters.
  /// </summary>
  internal class MySqlStoredProcResultSet : MySqlResultSet, ISPResultSet
  {
    ParameterSet outputRow;
    ParameterCollection parameterInfos;

    #region ISPResultSet implementation
    public MySqlStoredProcResultSet( QueryContext context, MySqlClientConnection owner ) : base(context, owner )
    { }

    /// <summary>
    /// Returns null unless the last header set hasResult.
    /// </summary>
    public SpParameterInfo[] GetOutputParameters()
    {
      if ( this.IsLastResult() )
      {
        EnsureParameterInfos();

        return parameterInfos.ToArray();
      }
      else
      {
        return null;
      }
    }

    /// <summary>
    /// Looks up the parameter by name and decodes that position of the captured row. It returns
    /// null when no row was captured or the name is unknown.
    /// </summary>
    public object GetOutputValue(string name, int type)
    {
      if ( outputRow != null )
      {
        EnsureParameterInfos();

        int idx = parameterInfos.IndexOf(name);

        if ( idx > -1 )
        {
          return ConvertColumnValue(outputRow, idx, type);
        }
      }

      return null;
    }

    public object GetReturnValue(int index)
    {
      object res = null;

      return res;
    }

    /// <summary>
    /// Keeps a clone of the row buffer exactly as it is when the first row arrives.
    /// </summary>
    protected internal override void OnFieldsLoaded()
    {
      if ( rowBuffer != null)
      {
        outputRow = rowBuffer.Clone();
      }
    }
    #endregion

    /// <summary>
    /// Builds the parameter list once from the current metadata, one entry per column. Errors are
    /// swallowed, and because the collection already exists, a partly built list is never rebuilt.
    /// </summary>
    private void
    EnsureParameterInfos ()
    {
      if (parameterInfos == null)
      {
        parameterInfos = new ParameterCollection();

        try
        {
          ColumnInfo[] columnInfos = this.GetMetadata();

          for ( int i = 0; i < columnInfos.Length; i++ )
          {
            ColumnInfo col = columnInfos[i];

            parameterInfos.Add(
              new SpParameterInfo(
                  i, "", null, null, null, col.GetColumnName(), 4,
                  col.GetDataType(), col.GetColumnSize(), col.GetPrecision(), col.GetScale(),
                  false, true, col.GetDataTypeName(), null, null
                  )
            );
          }
        }
        catch ( Exception )
        { }
      }
    }
  }
  #endregion
}
