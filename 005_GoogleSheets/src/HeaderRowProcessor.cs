/*
 * Turns the first row of a response into a column-name map and attaches that map to every row, so
 * values can be read by name. While columnMap.A() is zero, ProcessRow treats the row as the
 * header: it reserves ordinal 0 for rows@next and names the columns in order. List values expand
 * into several columns and empty ones get GetDummyName. AddColumn lowercases names unless
 * transform:respectcase is set and numbers duplicates. Later rows reuse the map, which grows for
 * extra values only when hasIndexedColumns is set. OnStart can emit a placeholder row sized to the
 * map.
 */
using System;

namespace GoogleSheets
{
	/// <summary>
	/// For data transformation which takes things in the response and keys it like SQL Server.
	/// </summary>
	internal class HeaderRowProcessor : RowProcessor
	{
		protected internal bool hasIndexedColumns;

		/// <summary>
		/// Does this response contain a header?
		/// </summary>
		private bool headerEnabled;

		private bool pushDummy;

		/// <summary>
		/// Does this operation push a header?
		/// </summary>
		private bool pushesHeader;

		private ObjectMap columnMap;
		private ObjectMap nameCounts;
		private bool respectCase;

		public override void Initialize(IRequestContext a)
		{
			headerEnabled = ErrorContext.ToBool(a.GetInput("header"), false);
			this.pushDummy = ErrorContext.ToBool(a.GetInput("transform:pushdummy"), false);
			columnMap = new ObjectMap();
			nameCounts = new ObjectMap();
			hasIndexedColumns = false;
			this.respectCase = ErrorContext.ToBool(a.GetInput("transform:respectcase"), false);
		}

		public override void ProcessRow(Item a)
		{
			if (columnMap.A() == 0)
			{
				pushesHeader = true;
				int count = 0;

				// Ordinal 0 belongs to rows@next, so the first header value gets ordinal 1.
				columnMap.p("rows@next", count++);

                foreach (object obj in a.GetValues())
                {
                    object column = obj;

                    if (column is string)
                    {
                        column = ErrorContext.aV(ErrorContext.ai((string)column));
                    }

                    // Null or empty headers take GetDummyName(count), which in this class returns
                    // an empty name; subclasses can override it.
                    if (column == null || (column is string && ((string)column).Length == 0))
                    {
                        this.AddColumn(this.GetDummyName(count), count++);
                    }
                    else if (column is ObjectList)
                    {
                        foreach (string s in (ObjectList)column)
                        {
                            this.AddColumn(s, count++);
                        }
                    }
                    else
                    {
                        this.AddColumn((string)column, count++);
                    }
                }
            }
			else
			{
				// Only the header row keeps pushesHeader true; any later row turns it and
				// pushDummy off.
				pushesHeader = false;
				this.pushDummy = false;
			}

			// Extra positions are named by GetColumnName, which returns null here. In this class
			// only Initialize assigns hasIndexedColumns, to false, so subclasses decide whether
			// this runs.
			if (columnMap.A() < a.GetValues().Count && hasIndexedColumns)
			{
				for (int nIndex = columnMap.A(); nIndex < a.GetValues().Count; nIndex++)
				{
					this.AddColumn(this.GetColumnName(nIndex), nIndex);
				}
			}

			// Every row, the header included, gets the same map object.
			a.SetNameMap(columnMap);
		}

		protected internal virtual string GetColumnName(int a)
		{
			return null;
		}

		private void AddColumn(string a, int b)
		{
			if (!respectCase)
			{
				a = a.ToLower();
			}

			// Duplicate checks ignore case even when respectCase is on. Example with respectCase
			// off: Name, name, Name become name, name1, name2. The second finds count 1 and gets
			// name1, and the count for name becomes 2, so the third gets name2.
			if (nameCounts.ContainsKey(a.ToLower()))
			{
				int number = (int)nameCounts.O(a.ToLower());
				string new_key = MakeUniqueName(a, number);
				// Skips suffixes that are already taken, for example by a real column named name1.
				while (nameCounts.ContainsKey(new_key.ToLower()))
				{
					number++;
					new_key = MakeUniqueName(a, number);
				}
				columnMap.p(new_key, b);
				nameCounts.p(a.ToLower(), number + 1);
				nameCounts.p(new_key.ToLower(), number + 1);
			}
			else
			{
				columnMap.p(a, b);
				nameCounts.p(a.ToLower(), 1);
			}
		}

		private string MakeUniqueName(string a, int b)
		{
			return a + b;
		}

		protected internal virtual string GetDummyName(int a)
		{
			string b = "";
			return b;
		}

		/// <summary>
		/// Follows the header input, which defaults to false.
		/// </summary>
		public override bool HasRows()
		{
			return headerEnabled;
		}

		public override bool HasFooter()
		{
			// True only while the latest processed row was the header row.
			return pushesHeader;
		}

		public override bool HasHeader()
		{
			return pushesHeader;
		}

		public override void OnStart(IRequestContext a)
		{
			// When transform:pushdummy is set and no later row has cleared it, the output values
			// become one "a" per map entry, the rows@next slot included.
			if (pushDummy)
			{
				ObjectList a_;
				a_ = new ObjectList();
				for (int nIndex = 0; nIndex < columnMap.Count; nIndex++)
				{
					a_.Add("a");
				}

				a.GetOutputItem().SetValues(a_);
			}
		}
	}
}
