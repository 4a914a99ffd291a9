/*
 * Turns a stream of characters into delimited fields and records, calling the sink's AddValue per
 * field and EndRow per record. Process is a per-character state machine: 0 starts a record, 1
 * starts a field, 2 reads an unquoted field, 3 follows a closing quote, 4 matches a
 * multi-character delimiter, 5 reads inside quotes, 6 has just seen a quote there, 7 skips a
 * comment and 8 follows an escape character. Every Write method feeds Process, and Finish must
 * follow the last chunk.
 */
using System;

namespace GoogleSheets
{
	internal class CsvParser : CharSink, IEncodingSink
	{
		public CsvParser(ICsvSink sink, string delimiter, bool trimValues) : this(sink, delimiter, trimValues, '\0')
		{
		}

		/// <summary>
		/// A lineTerminator of '\0' lets both CR and LF end a record; any other value makes only
		/// that character do so.
		/// </summary>
		public CsvParser(ICsvSink sink, string delimiter, bool trimValues, char lineTerminator)
		{
			if (ErrorContext.fY(delimiter))
			{
				delimiter = ",";
			}
			this.Delimiter = delimiter;
			this.lineTerminator = lineTerminator;
			this.sink = sink;
			this.keepWhitespace = !trimValues;
			this.quoteChar = '"';
			this.escapeChar = '\0';
			this.Reset();
		}

		public void SetComments(bool allow)
		{
			this.allowComments = allow;
		}

		public void SetQuoteChar(char quote)
		{
			this.quoteChar = quote;
		}

		public void SetTrimChar(char escape)
		{
			this.escapeChar = escape;
		}

		public bool HasTrimChar()
		{
			return this.escapeChar > '\0';
		}

		public void SetSink(ICsvSink sink)
		{
			this.sink = sink;
		}

		public void WriteText(string text)
		{
			checked
			{
				int num = 0;
				while (num < text.Length)
				{
					this.Process(text[num]);
					num++;
				}
			}
		}

		public void Write(char[] chars)
		{
			this.WriteSpan(chars, 0, chars.Length);
		}

		public void WriteSpan(char[] chars, int offset, int count)
		{
			checked
			{
				int num = 0;
				while (num < count)
				{
					this.Process(chars[offset + num]);
					num++;
				}
			}
		}

		public void Reset()
		{
			checked
			{
				this.state = 0;
				this.pastFirstRow = false;
				this.ClearField();
			}
		}

		public void Finish()
		{
			checked
			{
				// An open record is closed by feeding one synthetic line end, the configured
				// terminator or LF, so for input a,b with no trailing newline this emits b and
				// calls EndRow.
				if (this.state != 0)
				{
					if (this.lineTerminator != '\0')
					{
						this.Process(this.lineTerminator);
					}
					else
					{
						this.Process('\n');
					}
				}
				// State 5 after that line end means a quoted field was never closed, since inside
				// quotes the line end was only appended to the field.
				if (this.state == 5)
				{
					throw new Exception("The format for the csv file is not correct.");
				}
				this.Reset();
			}
		}

		private void ClearField()
		{
			checked
			{
				this.buffer.t(0);
				this.contentLength = 0;
				this.delimiterPos = 0;
				this.quoted = false;
			}
		}

		private void EmitQuotedField(bool wasQuoted, bool keepSpace)
		{
			if (wasQuoted)
			{
				this.EmitField(false);
				return;
			}
			this.EmitField(!keepSpace);
		}

		private void EmitField(bool trim)
		{
			checked
			{
				if (this.sink != null)
				{
					string text = "";
					if (trim)
					{
						int num = Math.Min(this.contentLength, this.buffer.K());
						if (num > 0)
						{
							text = StringHelper.q(this.buffer, 0, num);
						}
					}
					else
					{
						text = this.buffer.ToString();
					}
					this.sink.AddValue(text);
				}
				this.ClearField();
			}
		}

		private void EndRecord(char c)
		{
			checked
			{
				this.pastFirstRow = true;
				if (this.sink != null)
				{
					this.sink.EndRow();
				}
				this.lastChar = c;
				this.state = 0;
			}
		}

		private void Process(char c)
		{
			checked
			{
				int num = this.state;
				switch (num)
				{
				case 0:
					// CR then LF counts as one line end, so the LF is ignored. CR after CR, or LF
					// after LF, closes a record with no fields, so a blank line yields EndRow
					// without AddValue; a line end as the very first character instead reaches
					// state 1 and emits one empty field first.
					if (this.lastChar == '\r' && c == '\n')
					{
						return;
					}
					if (this.lastChar == '\r' && c == '\r')
					{
						this.EndRecord(c);
						return;
					}
					if (this.lastChar == '\n' && c == '\n')
					{
						this.EndRecord(c);
						return;
					}
					// A '#' opens a comment only before the first record has ended, and a comment
					// line produces no EndRow.
					if (this.allowComments && !this.pastFirstRow && c == '#')
					{
						this.state = 7;
						return;
					}
					this.state = 1;
					this.Process(c);
					break;
				case 1:
					// The delimiter is tested before whitespace, so a tab or space delimiter is
					// not skipped as leading whitespace.
					if (c == this.Delimiter[0])
					{
						this.state = 4;
						this.delimiterPos = 1;
						return;
					}
					if (this.IsLineEnd(c))
					{
						this.EmitField(!this.keepWhitespace);
						this.EndRecord(c);
						return;
					}
					if (this.keepWhitespace && this.IsWhiteSpace(c))
					{
						this.quoted = false;
						this.state = 2;
						this.Process(c);
						return;
					}
					if (this.IsWhiteSpace(c))
					{
						return;
					}
					if (this.HasQuoteChar() && c == this.quoteChar)
					{
						this.quoted = true;
						this.state = 5;
						return;
					}
					this.state = 2;
					this.Process(c);
					break;
				case 2:
					if (this.IsLineEnd(c))
					{
						this.EmitField(!this.keepWhitespace);
						this.EndRecord(c);
						return;
					}
					if (c == this.Delimiter[0])
					{
						this.state = 4;
						this.delimiterPos = 1;
						return;
					}
					this.buffer.Append(c);
					if (!this.IsWhiteSpace(c))
					{
						this.contentLength = this.buffer.K();
					}
					break;
				case 3:
					// After a closing quote, any character other than a delimiter start or a line
					// end is dropped, so "ab"cd, yields ab.
					if (c == this.Delimiter[0])
					{
						this.state = 4;
						this.delimiterPos = 1;
						return;
					}
					if (this.IsLineEnd(c))
					{
						this.EmitQuotedField(this.quoted, this.keepWhitespace);
						this.EndRecord(c);
						return;
					}
					break;
				case 4:
					// The field is emitted only when the character after a complete delimiter
					// arrives. With Delimiter || the input a||b emits a on reaching b; with a|b
					// the partial | goes back into the buffer and the field reads a|b.
					if (this.delimiterPos >= this.Delimiter.Length)
					{
						this.EmitQuotedField(this.quoted, this.keepWhitespace);
						this.state = 1;
						this.Process(c);
						return;
					}
					if (c == this.Delimiter[this.delimiterPos])
					{
						this.delimiterPos++;
						return;
					}
					this.buffer.Append(this.Delimiter.Substring(0, this.delimiterPos));
					this.state = 2;
					this.Process(c);
					break;
				case 5:
					if (this.HasTrimChar())
					{
						if (c == this.escapeChar)
						{
							this.state = 8;
							return;
						}
						if (c != this.quoteChar)
						{
							this.buffer.Append(c);
							return;
						}
						this.quoted = true;
						this.state = 3;
					}
					else
					{
						if (c == this.quoteChar)
						{
							this.state = 6;
							return;
						}
						this.buffer.Append(c);
					}
					break;
				case 6:
					// Two quotes in a row inside a quoted field stand for one literal quote, so
					// "a""b" yields a"b; any other character closes the field and is reprocessed
					// in state 3.
					if (c == this.quoteChar)
					{
						this.buffer.Append(c);
						this.state = 5;
						return;
					}
					this.quoted = true;
					this.state = 3;
					this.Process(c);
					break;
				case 7:
					if (this.IsLineEnd(c))
					{
						this.lastChar = c;
						this.state = 0;
					}
					break;
				case 8:
					if (c != this.quoteChar)
					{
						this.buffer.Append(this.escapeChar);
					}
					this.buffer.Append(c);
					this.state = 5;
					break;
				}
			}
		}

		private bool HasQuoteChar()
		{
			return this.quoteChar > '\0';
		}

		private bool IsLineEnd(char c)
		{
			if (this.lineTerminator > '\0')
			{
				return c == this.lineTerminator;
			}
			return c == '\r' || c == '\n';
		}

		private bool IsWhiteSpace(char c)
		{
			return char.IsWhiteSpace(c);
		}

		public void WriteRange(char[] chars, int offset, int count)
		{
			this.WriteSpan(chars, offset, count);
		}

		public readonly string Delimiter;

		private readonly char lineTerminator;

		private int delimiterPos;

		private char lastChar;

		private bool quoted;

		private bool pastFirstRow;

		private char quoteChar;

		private char escapeChar;

		private int state = 0;

		private bool keepWhitespace = false;

		private bool allowComments = true;

		private ICsvSink sink = null;

		private TextBuilder buffer = new TextBuilder();

		private int contentLength = 0;
	}
}
