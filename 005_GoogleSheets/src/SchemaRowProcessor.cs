/*
 * Infers a table schema from response rows and writes one column-description row per column.
 * Initialize reads the scan depth (default 100) and the naming, culture, key and type options.
 * Each ProcessRow records name-to-ordinal pairs and feeds every named value to a
 * ColumnTypeRegistry, while OnRow counts rows for HasRows. OnStart writes the descriptions. The
 * primary key comes first, typed string; the other columns follow in ordinal order or in the
 * registry's order, and rows@next and the key are skipped.
 */
namespace GoogleSheets
{
	internal class SchemaRowProcessor : RowProcessor
	{
		private bool orderByOrdinal;
		private ColumnTypeRegistry registry;
		private KeyIndexMap<int, string> ordinalToName = null; // ordinal to name map 
		private int rowScanDepth;
		private int rowsScanned;
		private string tableName;
		private string primaryKey;
		private bool useSimpleNames;
		private string typeDetectionScheme;
		private KeyIndexMap<string, int> nameToOrdinal = null; // name to ordinal map
		public SchemaRowProcessor()
			: base(false, true)
		{
		}

		public SchemaRowProcessor(bool a)
			: base(false, true)
		{
			this.orderByOrdinal = a;
		}

		public override void Initialize(IRequestContext a)
		{
			this.registry = new ColumnTypeRegistry();
			this.registry.SetAllowTrailing(ErrorContext.ToBool(a.GetInput("PercentageToDecimal"), false));
			this.rowScanDepth = ErrorContext.ToInt(a.GetInput("RowScanDepth"), 100);
			this.rowsScanned = 0;
			this.tableName = a.GetInput("TableName");
			this.useSimpleNames = ErrorContext.ToBool(a.GetInput("UseSimpleNames"), false);
			this.primaryKey = ErrorContext.YI(a.GetInput("PrimaryKey"), "");
			this.typeDetectionScheme = a.GetInput("TypeDetectionScheme");
			this.ordinalToName = new KeyIndexMap<int, string>();
			this.nameToOrdinal = new KeyIndexMap<string, int>();
			string d = a.GetInput("culture");
			if (!ErrorContext.fY(d))
			{
				this.registry.SetCulture(d);
			}
		}

		public override void OnRow(Item a)
		{
			this.rowsScanned++;
		}

		public override void ProcessRow(Item a)
		{
			int e;
			foreach (string s in a.GetNames())
			{
				// Only names present in the row's name map are recorded. A name seen again
				// overwrites its earlier pair, so the last row seen decides its ordinal.
				if (a.GetNameMap().ContainsKey(s) && !ErrorContext.fY(s))
				{
					e = (int)a.GetNameMap()[s];
					this.nameToOrdinal.R(s, e);
					this.ordinalToName.R(e, s);
					this.registry.DetectColumnType(s, a.GetEntry(s));
				}
			}
		}

		public override bool HasRows()
		{
			// OnRow does the counting, so with the default depth of 100 this stays true through
			// the 100th row and turns false at the 101st.
			bool a = this.rowsScanned <= this.rowScanDepth;
			return a;
		}

		public override void OnStart(IRequestContext a)
		{
			// Values already on the output item are scanned as one more row before anything is
			// written.
			if (a.GetOutputItem().GetValues().Count > 0)
			{
				this.ProcessRow(a.GetOutputItem());
			}

			if (!ErrorContext.fY(this.primaryKey))
			{
				// The key column is always typed string and written with ordinal 1, ahead of every
				// detected column.
				TypeInferrer typeResult = new TypeInferrer(this.primaryKey);
				typeResult.SetTypeFromName("string");
				WriteColumn(a, typeResult, 1);
			}

			if (this.orderByOrdinal)
			{
				// The ordinal written is the loop index, not the ordinal stored in the map.
				for (int nIndex = 0; nIndex < this.ordinalToName.B(); nIndex++)
				{
					string str = this.ordinalToName.m(nIndex);
					if (!ErrorContext.EqualsIC(str, "rows@next") && !ErrorContext.EqualsIC(str, this.primaryKey) && str != null)
					{
						WriteColumn(a, this.registry.GetColumns().m(str), nIndex);
					}
				}
			}
			else
			{
				// The registry's column order goes through ErrorContext.aw first, and each column
				// is written with the ordinal recorded for its name.
				string[] parent = ErrorContext.aw(this.registry.GetColumnOrder().ToArray());
				for (int nIndex = 0; nIndex < parent.Length; nIndex++)
				{
					string str = parent[nIndex];
					if (!ErrorContext.EqualsIC(str, "rows@next") && !ErrorContext.EqualsIC(str, this.primaryKey))
					{
						WriteColumn(a, this.registry.GetColumns().m(str), this.nameToOrdinal.m(str));
					}
				}
			}
		}

		private void WriteColumn(IRequestContext context, TypeInferrer column, int ordinal)
		{
			context.GetOutputItem().Remove(null);
			// A TypeDetectionScheme of none makes every column string, whatever was detected.
			string typeDetected = ErrorContext.EqualsIC(this.typeDetectionScheme, "none") ? "string" : column.GetTypeName();
			// With UseSimpleNames the ColumnName output is ErrorContext.fH of the name, while
			// other:internalname always keeps the raw name.
			string sColumnName = this.useSimpleNames ? ErrorContext.fH(column.GetName()) : column.GetName();
			// The key match uses the output name, after any simplification, and ignores case; a
			// match is written with ordinal 1 and IsKey true.
			if (ErrorContext.EqualsIC(sColumnName, this.primaryKey))
			{
				context.AddOutput("ColumnName", sColumnName);
				ordinal = 1;
				context.AddOutput("IsKey", "true");
				// The key is the row (or column) number: a filter on it narrows the range an UPDATE or DELETE writes.
				context.AddOutput("other:filterable", "true");
			}
			else
			{
				context.AddOutput("IsKey", "false");
			}

			context.AddOutput("Ordinal", "" + ordinal);
			context.AddOutput("other:Ordinal", "" + ordinal);
			context.AddOutput("ColumnName", sColumnName);
			context.AddOutput("TableName", this.tableName);
			context.AddOutput("other:internalname", column.GetName());
			// An unknown type falls back to string, and currency is written as decimal with
			// other:iscurrency set to true.
			if (StringHelper.EqualsIgnoreCase(typeDetected, "unknown"))
			{
				typeDetected = "string";
			}
			else if (StringHelper.EqualsIgnoreCase(typeDetected, "currency"))
			{
				typeDetected = "decimal";
				context.AddOutput("other:iscurrency", "true");
			}

			context.AddOutput("DataTypeName", typeDetected);
			context.AddOutput("IsReadOnly", "false");
			context.AddOutput("Description", "autogenerated.");
			context.PushOutput();
		}
	}
}
