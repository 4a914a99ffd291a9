/*
 * Splits each line into fields of fixed lengths taken from widths, with one AddValue per field and
 * one EndRow per line. Characters accumulate in the current column until its width is reached; the
 * next character emits the field and starts the following column.
 */
namespace GoogleSheets
{
	internal class FixedWidthParser : CharSink
	{
		public void Write(char[] chars)
		{
			this.WriteSpan(chars, 0, chars.Length);
		}

		public void WriteSpan(char[] chars, int offset, int count)
		{
			checked
			{
				int num = offset;
				while (num < offset + count)
				{
					this.Process(chars[num]);
					num++;
				}
			}
		}

		public void Reset()
		{
			checked
			{
				this.buffer.t(0);
				this.column = 0;
				this.rowEnded = false;
			}
		}

		public void Finish()
		{
			checked
			{
				if (this.buffer.K() > 0)
				{
					this.EmitField();
				}
				// A partial field is flushed, and the row is closed unless the last line end
				// already did so.
				if (!this.rowEnded)
				{
					this.EndLine();
				}
			}
		}

		private void EmitField()
		{
			this.sink.AddValue(this.buffer.ToString());
			this.buffer.t(0);
			checked
			{
				this.column++;
			}
		}

		private void EmitNull()
		{
			this.sink.AddValue(null);
			checked
			{
				this.column++;
			}
		}

		private void EndLine()
		{
			this.sink.EndRow();
			this.column = 0;
			this.rowEnded = true;
		}

		private void Process(char c)
		{
			checked
			{
				// Characters past the last column are dropped, and a run of CR and LF characters
				// ends only one row because rowEnded is already set.
				if (c != '\n' && c != '\r')
				{
					if (this.column < this.widths.Length)
					{
						this.rowEnded = false;
						// A width of 0 emits a null value, and the character goes to the next
						// column instead.
						if (this.widths[this.column] == 0)
						{
							this.EmitNull();
							if (this.column < this.widths.Length)
							{
								this.buffer.Append(c);
							}
						}
						else if (this.buffer.K() < this.widths[this.column])
						{
							this.buffer.Append(c);
						}
						else
						{
							this.EmitField();
							if (this.column < this.widths.Length)
							{
								this.buffer.Append(c);
							}
						}
					}
				}
				else if (!this.rowEnded)
				{
					if (this.column < this.widths.Length)
					{
						this.EmitField();
					}
					this.EndLine();
				}
			}
		}

		private ICsvSink sink;

		private int[] widths;

		private int column;

		private TextBuilder buffer;

		private bool rowEnded;
	}
}
