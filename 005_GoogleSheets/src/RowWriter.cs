/*
 * Forwards each parsed row to the request context's output item. The first EndRow turns the
 * collected values into a column map through BuildHeader; each later row is written with
 * SetIndexed, SetNameMap, SetValues and PushOutput, and an ApiException from that write is kept in
 * Error rather than thrown.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace GoogleSheets
{
	internal class RowWriter : ICsvSink
	{
		public RowWriter(IRequestContext context) : this(context, false)
		{
		}

		public RowWriter(IRequestContext context, bool addRowNumber) : this(context, addRowNumber, false, null)
		{
		}

		public RowWriter(IRequestContext context, bool addRowNumber, bool generateNames, string prefix)
		{
			this.context = context;
			this.values = new ObjectList();
			checked
			{
				this.rowNumber = 0;
				this.addRowNumber = addRowNumber;
				this.generateNames = generateNames;
				this.prefix = prefix;
			}
		}

		public void AddValue(string value)
		{
			this.values.Add(value);
		}

		public void EndRow()
		{
			checked
			{
				if (!this.BuildHeader())
				{
					if (this.addRowNumber)
					{
						// The counter is incremented before use, so the first data row gets 1,
						// stored under the rows@next column that BuildHeader adds after the last
						// header column.
						this.values.Add(string.Concat(unchecked(this.rowNumber = this.rowNumber + 1)));
					}
					try
					{
						Item writer = this.context.GetOutputItem();
						unchecked
						{
							writer.SetIndexed(true);
							writer.SetNameMap(this.columnMap);
							writer.SetValues(this.values);
							this.context.PushOutput();
						}
					}
					catch (ApiException ex)
					{
						this.Error = ex;
					}
				}
				this.values = new ObjectList();
			}
		}

		private bool BuildHeader()
		{
			checked
			{
				if (this.columnMap == null)
				{
					this.columnMap = new ObjectMap();
					int num = 0;
					IEnumerator enumerator = this.values.GetEnumerator();
					try
					{
						while (enumerator.MoveNext())
						{
							string text = enumerator.Current.ToString();
							unchecked
							{
								// Name steps run in order: lower-casing, normalizer.Y, replacement
								// by Col plus the position when generateNames is set, then the
								// prefix; with prefix p_ and generated names the third column
								// becomes p_Col2.
								if (this.LowerCaseNames)
								{
									text = text.ToLower();
								}
								if (this.normalizer != null)
								{
									text = this.normalizer.Y(text);
								}
								if (this.generateNames)
								{
									text = "Col" + num;
								}
								if (this.prefix != null)
								{
									text = this.prefix + text;
								}
								this.columnMap.p(text, num++);
							}
						}
					}
					finally
					{
						IDisposable disposable = enumerator as IDisposable;
						if (disposable != null)
						{
							disposable.Dispose();
						}
					}
					if (this.addRowNumber)
					{
						this.columnMap.p("rows@next", num);
					}
					// With generated names the first row is not a header, so false is returned and
					// EndRow writes it as data.
					return !this.generateNames;
				}
				return false;
			}
		}

		private string prefix;

		private IRequestContext context;

		private ObjectMap columnMap;

		private ObjectList values;

		private bool addRowNumber;

		private bool generateNames;

		private int rowNumber;

		private NameNormalizer normalizer;

		public ApiException Error;

		protected internal bool LowerCaseNames = true;
	}
}
