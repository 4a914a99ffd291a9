/*
 * Holds one SQL statement bound to a connection and drives its exchanges with the server: text
 * queries, prepare, close and batched responses. Bind must come first, since it sets the
 * connection, text and logger that the other calls use. Before a query is sent, ResolveSql expands
 * placeholders into literal values, EncodeIdentifiers rewrites identifiers that contain backticks,
 * and ExecuteCore frames the text, sends it and checks the reply. The logger is null unless
 * logging was enabled at bind time, so every log call is guarded.
 */
using System;
using EvdeFen.Sql;

namespace SshTransport
{
    /// <summary>
    /// This class is the base class for representing MySQL statement.
    /// </summary>
    internal class SqlStatement
	{
		protected internal CharsetMap connection;
		protected internal string sqlText;
		/// <summary>
		/// AddParameter fills this in order. A ? placeholder is matched to it by position, and a
		/// named placeholder by name.
		/// </summary>
		protected internal ParameterCollection<StatementParameter> parameters;
		protected internal SqlLogger logger;
		protected internal SqlTextBuilder resolvedText = new SqlTextBuilder();

		public SqlStatement()
			: base()
		{
			parameters = new ParameterCollection<StatementParameter>();
		}

		/// <summary>
		/// The logger is kept only if it reports logging enabled at this moment. A logger enabled
		/// later is ignored until the next Bind.
		/// </summary>
		public void Bind(CharsetMap connection, string sql, SqlLogger logger)
		{
			this.connection = connection;
			if (logger == null || !logger.IsLoggingEnabled())
			{
				this.logger = null;
			}
			else
			{
				this.logger = logger;
			}

			sqlText = sql;
			resolvedText.Clear();
		}

		public virtual void AddParameter(int kind, int typeId, string name, string nullString)
		{
			StatementParameter param = new StatementParameter(name, kind, typeId, nullString);
			parameters.Add(param);
		}

		/// <summary>
		/// Throws before sending anything if the connection has no messenger. With a result set,
		/// the reply is handed to it. Without one, a single reply packet is read: an OK marker
		/// passes, error code 1053 throws ServerException, other errors throw
		/// SerializationException, and other markers go unchecked. A PacketException is rewrapped
		/// as SerializationException.
		/// </summary>
		public virtual void ExecuteCore(MySqlResultSet rs, bool batchMode)
		{
			if (logger != null)
			{
				logger.Log(2, "Statement", "Execute");
				logger.Log(3, "SQL", sqlText);
			}

			MySqlMessenger packetLayer = connection.GetMessenger();
			if (packetLayer == null)
			{
				throw LocalizedMessages.CreateException("Execute", "The connection is not open.", new object[0]);
			}

			CharsetSettings charset = connection.GetResultCharset();

			try
			{
				PacketWriter writer = new PacketWriter();
				ResolveSql(batchMode);

				resolvedText.eY(EncodeIdentifiers(resolvedText.GetText()));
				if (logger != null)
				{
					logger.Log(3, "Resolved SQL", resolvedText.GetText());
				}

				ProtocolHelper.WriteQueryCommand(resolvedText.GetText(), charset, writer);

				byte[] packet = writer.BuildPacket(0);

				packetLayer.SendRequest(packet, true);
				ResponsePackets buffer = packetLayer.GetCurrentResponse();
				if (rs != null)
				{
					rs.Reset(connection, buffer);
				}
				else
				{
					byte[] response = buffer.ReadNext(true);
					int len = response.Length;
					int marker = ProtocolHelper.ReadPacketMarker(response, len);
					if (marker == 0x00)
					{
					}
					else if (marker == 0xFF)
					{
						ErrorPacket error = PacketParser.ReadErrorPacket(new ByteArrayReader(response), connection.GetServerCapabilities(), connection.GetClientEncoding());
						if (error.GetErrorCode() == 1053)
						{
							throw new ServerException("Statement", error.GetMessage());
						}
						else
						{
							throw new SerializationException("Statement", error.GetMessage());
						}
					}
				}
			}
			catch (PacketException ex)
			{
				throw new SerializationException("Statement", MySqlError.GetExceptionMessage(ex));
			}
		}

		public void Execute(MySqlResultSet rs)
		{
			ExecuteAndClose(rs, false);
		}

		/// <summary>
		/// Unlike ExecuteCore, this path reads the header from rs afterwards, so rs must not be
		/// null here.
		/// </summary>
		public void ExecuteAndClose(MySqlResultSet rs, bool batchMode)
		{
			ExecuteCore(rs, batchMode);
			rs.ReadResultHeader();
		}

		/// <summary>
		/// All parameter sets go out in one request, then one reply packet is read per set, in
		/// order. An OK reply records its affected-row count. An error reply records a
		/// SerializationException without throwing. Any other marker records zero and no exception.
		/// </summary>
		public void ReadResponses(ResponseReader request)
		{
			int numResults = request.GetParameterSetCount();

			BinaryWriterBase anyPacket = request.GetPackets();
			MySqlMessenger packetLayer = connection.GetMessenger();
			ResponsePackets buffer = packetLayer.SendRequest(anyPacket.ToArray(), true);

			if (buffer == null)
			{
				throw new SerializationException("Statement", "No expected response packet from server.");
			}

			System.Text.Encoding encoding = connection.GetClientEncoding();
			int serverCapabilities = connection.GetServerCapabilities();

			for (int i = 0; i < numResults; i++)
			{
				byte[] response = buffer.ReadNext(true);

				int updateCount = 0;
				Exception exception = null;

				int marker = ProtocolHelper.ReadPacketMarker(response, response.Length);
				if (marker == 0x00)
				{
					OkPacket ok = PacketParser.ReadOkPacket(new ByteArrayReader(response), serverCapabilities, encoding);
					updateCount = ok.GetAffectedRows();
				}
				else if (marker == 0xFF)
				{
					ErrorPacket error = PacketParser.ReadErrorPacket(new ByteArrayReader(response), serverCapabilities, encoding);
					exception = new SerializationException("Statement", error.GetMessage());
				}

				request.AddResult(updateCount, exception);
			}
		}

		public void ResetParameters()
		{
			parameters = new ParameterCollection<StatementParameter>();
		}

		/// <summary>
		/// Does nothing when the connection has no messenger. A field count of 0 means success: the
		/// statement id is stored through SetPosition, and the parameter and column counts size the
		/// result's column sets. A count of 0xFF throws the server's error.
		/// </summary>
		public void Prepare(MySqlResultSet result)
		{
			if (logger != null)
			{
				logger.Log(2, "Statement", "Prepare");
				logger.Log(3, "SQL", sqlText);
			}

			MySqlMessenger packetLayer = connection.GetMessenger();
			if (packetLayer != null)
			{
				MemoryBinaryWriter buf = new MemoryBinaryWriter();

				PacketParser.WritePrepare(buf, EncodeIdentifiers(sqlText), connection.GetResultEncoding());

				byte[] packet = PacketParser.FramePacket(buf.ToArray(), 0);

				ResponsePackets buffer = packetLayer.SendRequest(packet, true);
				if (buffer == null)
				{
					throw new SerializationException("Statement", "No expected response packet from server.");
				}

				byte[] response = buffer.ReadNext(true);

				int fieldCount = PacketParser.GetFieldCount(response);

				if (fieldCount == 0x00)
				{
					PrepareOkPacket header = PacketParser.ReadPrepareOkPacket(new ByteArrayReader(response));
					result.SetPosition(header.GetStatementId());
					result.Reset(connection, buffer);
					result.LoadColumnSets(header.GetParameterCount(), header.GetColumnCount());
				}
				else if (fieldCount == 0xFF)
				{
					ErrorPacket error = PacketParser.ReadErrorPacket(new ByteArrayReader(response), connection.GetServerCapabilities(), connection.GetClientEncoding());
					throw new SerializationException("Statement", error.ToDisplayString());
				}
			}
		}

		/// <summary>
		/// Any failure here, including a send error, is rethrown as a localized exception that
		/// carries the statement id and the original message.
		/// </summary>
		public void CloseStatement(int stmtId)
		{
			if (logger != null)
			{
				logger.Log(2, "Statement", "Close");
			}

			try
			{
				MySqlMessenger packetLayer = connection.GetMessenger();
				if (packetLayer != null)
				{
					BinaryWriterBase buf = new MemoryBinaryWriter();

					PacketParser.WriteCloseStatement(buf, stmtId);

					byte[] packet = PacketParser.FramePacket(buf.ToArray(), 0);
					packetLayer.SendRequest(packet, false);
				}
			}
			catch (System.Exception ex)
			{
				throw LocalizedMessages.CreateException("Statement", "Failure closing statement. Statement id: {0}, error: {1}", new object[] { stmtId, SecurityHelpers.GetMessage(ex) });
			}
		}

		/// <summary>
		/// Batch mode rewrites only statements whose first token is SELECT, so that they return no
		/// rows. Other statements fall through to placeholder expansion. Exceptions in either phase
		/// are rewrapped as SerializationException, including the count-mismatch and unknown-name
		/// errors thrown here.
		/// </summary>
		protected internal virtual void ResolveSql(bool batchMode)
		{
			SqlTokenizer tokenizer = new SqlTokenizer(sqlText);
			SqlTextBuilder text = new SqlTextBuilder();

			int index = 0;
			SqlToken token;
			StatementParameter param;

			if (batchMode)
			{
				try
				{
					token = tokenizer.NextToken();
					if (token.Equals("SELECT"))
					{
						while (!tokenizer.EOF())
						{
							token = tokenizer.NextToken();
							// The text through this unquoted WHERE is kept and the original
							// condition is dropped. For example, SELECT a FROM t WHERE x=1 becomes
							// SELECT a FROM t WHERE 0=1. With no WHERE at all, the condition is
							// appended to the full text.
							if (token.Equals("WHERE") && !token.WasQuoted)
							{
								resolvedText.eY(tokenizer.GetStatementText());
								resolvedText.Append(" 0=1");
								return;
							}
						}

						resolvedText.eY(sqlText);
						resolvedText.Append(" WHERE 0=1");
						return;
					}
				}
				catch (System.Exception ex)
				{
					throw new SerializationException("Resolve", MySqlError.GetExceptionMessage(ex));
				}
			}

			// Without parameters, the text is used unchanged, and any placeholders stay as
			// written.
			if (parameters.GetCount() > 0)
			{
				while (!tokenizer.EOF())
				{
					try
					{
						token = tokenizer.NextToken();
						if (token.IsParameter())
						{
							// index counts every placeholder replaced so far, named ones included.
							// So a ? that follows a named placeholder takes the next position, not
							// the first unused parameter.
							if (token.Value.Equals("?"))
							{
								if (index >= parameters.GetCount())
								{
									throw LocalizedMessages.CreateException("Resolve", "The input parameter counts do not match.", new object[0]);
								}

								param = parameters.GetAt(index);
							}
							else
							{
								param = FindParameter(token.Value);
								if (param == null)
								{
									throw LocalizedMessages.CreateException("Resolve", "The parameter '{0}' could not be found.", new object[] { token.Value });
								}
							}

							// The text since the last mark ends with the placeholder itself.
							// Trimming the placeholder's length leaves only the SQL before it.
							int tokenLength = token.Value.Length;

							SqlTextBuilder prefix = new SqlTextBuilder();
							prefix.eY(tokenizer.GetStatementText());
							prefix.KeepRange(0, (prefix.GetLength() - tokenLength));
							
							text.Append(prefix.GetText());

							// A null value text becomes NULL. Each inserted value is followed by a
							// space so it stays apart from the next token.
							string valueText = param.GetValueText();
							if (valueText != null)
							{
								if (param.NeedsQuoting())
								{
									text.Append("'");
									text.Append(EscapeValue(param.GetValueText()));
									text.Append("' ");
								}
								else
								{
									text.Append(param.GetValueText());
									text.Append(" ");
								}
							}
							else
							{
								text.Append("NULL ");
							}

							// Moves the mark past this placeholder so the next prefix does not
							// repeat text already copied.
							tokenizer.MarkStart();
							index++;
						}
					}
					catch (System.Exception ex)
					{
						throw new SerializationException("Resolve", MySqlError.GetExceptionMessage(ex));
					}
				}

				text.Append(tokenizer.GetStatementText());
				resolvedText.eY(text.GetText());
			}
			else
			{
				resolvedText.eY(sqlText);
			}
		}

		/// <summary>
		/// Doubles each single quote and each backslash so the value stays inside single quotes.
		/// O'Neil becomes O''Neil, and C:\x becomes C:\\x. Null or empty input is returned
		/// unchanged.
		/// </summary>
		protected string EscapeValue(string _in)
		{
			int i;
			char c;

			if (SecurityHelpers.IsNullOrEmpty(_in))
			{
				return _in;
			}
			else
			{
				TextBuffer sb = new TextBuffer();
				for (i = 0; i < _in.Length; i++)
				{
					c = _in[i];
					if (c == '\'')
					{
						sb.Append("'");
					}
					else if (c == '\\')
					{
						sb.Append("\\");
					}
					sb.Append(c);
				}
				return sb.ToString();
			}
		}

		private StatementParameter FindParameter(string name)
		{
			string _name;
			int i;
			StatementParameter _param;

			if (parameters != null)
			{
				_name = name;
				if (_name.StartsWith("@"))
				{
					_name = PathHelpers.SubstringFrom(_name, 1);
				}

				for (i = 0; i < parameters.GetCount(); i++)
				{
					_param = parameters.GetAt(i);
					if (PathHelpers.EqualsIgnoreCase(_name, _param.GetName()))
					{
						return _param;
					}
				}
			}

			return null;
		}

        /// <summary>
        /// Copies the SQL unchanged except for identifier tokens that contain a backtick. Each such
        /// token is replaced by a space and the name in backticks, with inner backticks doubled, so
        /// a`b is written as `a``b`. On any exception, the error is logged if a logger is set and
        /// the input is returned unchanged.
        /// </summary>
        public string EncodeIdentifiers(string _sql)
        {
            string result;
            try
            {
                TextBuffer sb = new TextBuffer();
                if (!SecurityHelpers.IsNullOrEmpty(_sql))
                {
                    SqlTokenizer tokenizer = new SqlTokenizer(_sql);
                    int lastTokenEnd = 0;

                    while (!tokenizer.EOF())
                    {
                        int pos = tokenizer.CurrentPosition();
                        SqlToken token = tokenizer.NextToken();
                        if (token.Kind == TokenKind.Identifier && token.Value.IndexOf('`') > -1)
                        {
                            // The text between the previously rewritten token and this one is kept
                            // verbatim, whitespace included.
                            sb.Append(PathHelpers.SubstringBetween(_sql, lastTokenEnd, pos));
                            string name = token.Value.Replace("`", "``");
                            sb.Append(" `").Append(name).Append("`");
                            lastTokenEnd = tokenizer.CurrentPosition();
                        }
                    }

                    if (lastTokenEnd < _sql.Length)
                    {
                        sb.Append(PathHelpers.SubstringBetween(_sql, lastTokenEnd, _sql.Length));
                    }
                }

                result = sb.ToString();
            }
            catch (System.Exception ex)
            {
                if (logger != null)
                {
                    logger.Log(3, "Statement", "EncodeIdentifiers failed." + ex.Message);
                }
                result = _sql;
            }
            return result;
        }
    }
}
