/*
 * Abstract select-list column that carries a name, an alias, a table and an optional source
 * expression, and produces a value for each row. BindParameters runs once and turns a source
 * expression into a fixed value with matching metadata: either a query parameter looked up by name
 * or an evaluated constant. ApplyColumnInfo later supplies the row ordinal and the real metadata.
 * ResolveValue then reads the row cell at that ordinal when there is no source expression.
 * Position and the Check flags are handled by the owning node when one is set.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SharePointProvider
{
	internal abstract class ColumnExpression : IColumnNode, ISqlNode, JoinNode, IConnectionState, IEntry
	{
		public static string ConstantMarker = "@Const@";

		/// <summary>
		/// Owning node. When it is set, the owner handles position and answers the Check flags.
		/// </summary>
		private JoinNode owner;

		/// <summary>
		/// Holds the fixed value set by BindParameters, or the last row value read by ResolveValue.
		/// GetValue, CompareTo, IsEmpty and GetKeyHash all read it.
		/// </summary>
		private IEntry value;

		/// <summary>
		/// When this is null, the value comes from the row rather than from an expression.
		/// </summary>
		private SqlExpression sourceExpression;

		private string name;

		private string alias;

		private string tableAlias;

		private SqlTable table;

		private ColumnInfo columnInfo;

		private SqlExpression expression;

		/// <summary>
		/// Row column index set by ApplyColumnInfo or SetOrdinal; -1 means none has been set yet.
		/// </summary>
		private int ordinal = -1;

		/// <summary>
		/// Index used by ResolveByIndex; -1 means unset.
		/// </summary>
		private int valueIndex = -1;

		/// <summary>
		/// Used only when there is no owner.
		/// </summary>
		private int position = -1;

		/// <summary>
		/// Makes BindParameters do its work only on the first call.
		/// </summary>
		private bool parametersBound = false;

		private bool isPseudo = false;

		protected ColumnExpression(SqlExpression expression, SqlExpression sourceExpression, string name, SqlTable table, string alias, string tableAlias, JoinNode owner)
		{
			this.sourceExpression = sourceExpression;
			this.expression = expression;
			this.name = name;
			this.table = table;
			this.alias = alias;
			// An explicit table alias takes priority over the table's own alias. If neither
			// exists, the alias stays null.
			this.tableAlias = ((tableAlias == null) ? ((table == null) ? null : table.GetAlias()) : tableAlias);
			this.owner = owner;
		}

		/// <summary>
		/// The subclass makes the copy through CloneWith, and the value, indexes and expression are
		/// then copied across. This method does not copy parametersBound, isPseudo or columnInfo.
		/// </summary>
		public IColumnNode CloneAt(int index, SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup group)
		{
			ColumnExpression clone = this.CloneWith(index, group);
			clone.value = this.value;
			clone.valueIndex = this.valueIndex;
			clone.position = this.position;
			clone.ordinal = this.ordinal;
			clone.expression = this.expression;
			return clone;
		}

		public abstract int GetOrdinal();

		public abstract void SetSourceColumn(IColumnNode column);

		public abstract SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup GetTypeInfo();

		private ColumnInfo CreateColumnInfo(string columnName, int dataType, int size)
		{
			ColumnInfo result = new ColumnInfo("", "", columnName, this.GetColumnAlias(), dataType, size);
			return result;
		}

		public void SetOwnerValue(object ownerValue)
		{
		}

		/// <summary>
		/// Compares by reference identity with the wrapped expression, not by value equality.
		/// </summary>
		public bool MatchesExpression(object candidate)
		{
			return candidate != null && this.expression == candidate;
		}

		/// <summary>
		/// Returns true at the first candidate that is the same expression object. A null list
		/// gives false.
		/// </summary>
		public bool MatchesAny(ItemList<object> candidates)
		{
			bool result;
			if (candidates == null)
			{
				result = false;
			}
			else
			{
				using (ItemEnumerator<object> current = candidates.Iterate())
				{
					object candidate;
					while (current.MoveNext())
					{
						candidate = current.Current;
						bool flag = this.MatchesExpression(candidate);
						if (flag)
						{
							result = true;
							return result;
						}
					}
				}
				result = false;
			}
			return result;
		}

		public bool IsParameterExpression()
		{
			return CacheEligibility.IsParameter(this.sourceExpression);
		}

		public SqlExpression GetExpression()
		{
			return this.expression;
		}

		protected void SetName(string name)
		{
			this.name = name;
		}

		/// <summary>
		/// A null or empty table alias leaves the previous tableAlias unchanged.
		/// </summary>
		public void SetTable(SqlTable table)
		{
			this.table = table;
			bool flag = table != null && table.GetAlias() != null && table.GetAlias().Length > 0;
			if (flag)
			{
				this.tableAlias = table.GetAlias();
			}
		}

		public string GetName2()
		{
			return this.name;
		}

		public SqlTable GetTable()
		{
			return this.table;
		}

		public string GetColumnAlias()
		{
			return this.alias;
		}

		public string GetTableAlias()
		{
			return this.tableAlias;
		}

		/// <summary>
		/// Each Check method returns false when there is no owner, and otherwise returns the
		/// owner's answer.
		/// </summary>
		public bool CheckAggregate()
		{
			return this.GetOwner() != null && this.GetOwner().CheckAggregate();
		}

		public bool CheckOrdered()
		{
			return this.GetOwner() != null && this.GetOwner().CheckOrdered();
		}

		public bool CheckDistinct()
		{
			return this.GetOwner() != null && this.GetOwner().CheckDistinct();
		}

		public virtual bool HasExpression()
		{
			return this.sourceExpression != null;
		}

		public bool CheckFiltered()
		{
			return this.GetOwner() != null && this.GetOwner().CheckFiltered();
		}

		public bool CheckGrouped()
		{
			return this.GetOwner() != null && this.GetOwner().CheckGrouped();
		}

		public bool CheckLimited()
		{
			return this.GetOwner() != null && this.GetOwner().CheckLimited();
		}

		public JoinNode GetOwner()
		{
			return this.owner;
		}

		public object GetValue()
		{
			return this.value.GetValue();
		}

		public void SetValueCore(object newValue)
		{
		}

		private QueryParameter FindParameter(string parameterName, IQueryProvider provider)
		{
			IList<QueryParameter> list = provider.ListParameters();
			bool flag = list == null || list.Count == 0;
			if (flag)
			{
				throw new Exception("Parameters not assigned");
			}
			flag = (parameterName[0] == '@' || (parameterName[0] == '?' && parameterName.Length > 1));
			if (flag)
			{
				parameterName = SplitHelper.SubstringFrom(parameterName, 1);
			}
			using (IEnumerator<QueryParameter> enumerator = list.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					QueryParameter current = enumerator.Current;
					string currentName = current.GetName();
					flag = (currentName[0] == '@' || (currentName[0] == '?' && currentName.Length > 1));
					if (flag)
					{
						currentName = SplitHelper.SubstringFrom(currentName, 1);
					}
					flag = StringUtil.EqualsIgnoreCase(parameterName, currentName);
					if (flag)
					{
						return current;
					}
				}
			}
			throw new Exception("Parameter '" + parameterName + "' not found");
		}

		public void SetCore(object newValue)
		{
		}

		/// <summary>
		/// After the first call this does nothing. With no source expression, only the pseudo flag
		/// is refreshed. A parameter expression takes its value from the provider's matching
		/// parameter. Any other expression is evaluated once, and its value is stored typed by its
		/// SQL value type, with the string form kept alongside.
		/// </summary>
		public virtual void BindParameters(IQueryProvider provider)
		{
			bool flag = this.parametersBound;
			if (!flag)
			{
				flag = this.HasExpression();
				if (flag)
				{
					flag = this.IsParameterExpression();
					if (flag)
					{
						SqlValueExpression sqlValueExpression = (SqlValueExpression)this.sourceExpression;
						string text = sqlValueExpression.GetParameterName();
						QueryParameter queryParameter = this.FindParameter(text, provider);
						ValueEntry entry = new ValueEntry(queryParameter.GetOriginalValue(), queryParameter.GetValueAsString());
						this.value = entry;
						string text2 = entry.ToString();
						// The recorded size is the length of the value's string form, so a value
						// that prints as '42' gives size 2.
						this.columnInfo = this.CreateColumnInfo(queryParameter.GetName(), queryParameter.GetDataType(), text2.Length);
					}
					else
					{
						SqlValue sqlValue = this.sourceExpression.Evaluate();
						// '<null>' is the text used when the value has nothing to print.
						string text3 = sqlValue.GetValueAsString("<null>");
						flag = (sqlValue.GetValueType() == SqlValueType.BOOLEAN);
						if (flag)
						{
							// A null original stays null instead of becoming the default passed to
							// the getter (false, null or 0.0).
							this.value = new ValueEntry((sqlValue.GetOriginalValue() != null) ? (object)sqlValue.GetValueAsBool(false) : null, text3);
						}
						else
						{
							flag = (sqlValue.GetValueType() == SqlValueType.DATETIME);
							if (flag)
							{
								this.value = new ValueEntry((sqlValue.GetOriginalValue() != null) ? sqlValue.GetValueAsDate(null) : null, text3);
							}
							else
							{
								flag = (sqlValue.GetValueType() == SqlValueType.NUMBER);
								if (flag)
								{
									this.value = new ValueEntry((sqlValue.GetOriginalValue() != null) ? (object)sqlValue.GetValueAsDouble(0.0) : null, text3);
								}
								else
								{
									flag = (sqlValue.GetValueType() == SqlValueType.NULL);
									if (flag)
									{
										this.value = ValueEntry.Null;
									}
									else
									{
										flag = (sqlValue.GetValueType() == SqlValueType.STRING);
										if (flag)
										{
											this.value = new ValueEntry(sqlValue.GetValueAsString(null), text3);
										}
										else
										{
											this.value = new ValueEntry(sqlValue.GetOriginalValue(), text3);
										}
									}
								}
							}
						}
						string text5 = this.GetColumnAlias();
						// Without an alias, the constant's own text names the column, so SELECT 5
						// yields a column named '5'.
						flag = (text5 == null || text5.Length == 0);
						if (flag)
						{
							text5 = text3;
						}
						this.columnInfo = this.CreateColumnInfo(text5, sqlValue.GetDataType(), text3.Length);
					}
				}
				// Once the pseudo flag is set it stays set. Metadata whose ISPSEUDOCOLUMN extra
				// info is 'true' also sets it.
				this.isPseudo = (this.isPseudo || (this.columnInfo != null && StringUtil.EqualsIgnoreCase(this.columnInfo.GetExtraInfo("ISPSEUDOCOLUMN"), "true")));
				this.parametersBound = true;
			}
		}

		/// <summary>
		/// A pseudo column with no ordinal returns the null entry. A column with a source
		/// expression returns its bound value. Otherwise the row cell at the ordinal is read,
		/// cached in value and returned; if there is no ordinal, the null entry is returned.
		/// </summary>
		public virtual IEntry ResolveValue(Row row)
		{
			IEntry result;
			bool flag = !this.IsPseudoColumn() || this.ordinal >= 0;
			if (flag)
			{
				flag = this.HasExpression();
				if (!flag)
				{
					flag = (this.ordinal < 0);
					if (flag)
					{
						result = ValueEntry.Null;
						return result;
					}
					this.value = row.ItemAt(this.ordinal);
				}
				result = this.value;
			}
			else
			{
				result = ValueEntry.Null;
			}
			return result;
		}

		public virtual IEntry ResolveByIndex(Row row)
		{
			// A null row, an unset index or an index past the end gives null, so index 3 on a row
			// of 3 items gives null.
			return (this.valueIndex < 0 || row == null || row.Count <= this.valueIndex) ? null : row.ItemAt(this.valueIndex);
		}

		public int CompareTo(IEntry other)
		{
			// A missing value sorts first: null vs. null gives 0, null vs. a value gives
			// -2147483647, and a value vs. null gives 2147483647.
			return (this.value == null) ? ((other == null) ? 0 : -2147483647) : ((other == null) ? 2147483647 : this.value.CompareTo(other));
		}

		public void SetOrdinal(int ordinal)
		{
			this.ordinal = ordinal;
		}

		public int GetOrdinal2()
		{
			return this.ordinal;
		}

		public void SetValueIndex(int index)
		{
			this.valueIndex = index;
		}

		public int GetValueIndex()
		{
			return this.valueIndex;
		}

		/// <summary>
		/// When an owner exists, the write goes to it, so the local position only matters for
		/// columns without an owner.
		/// </summary>
		public void SetPosition(int position)
		{
			bool flag = this.GetOwner() != null;
			if (flag)
			{
				this.GetOwner().SetPosition(position);
			}
			else
			{
				this.position = position;
			}
		}

		public int GetPosition()
		{
			int num = (this.GetOwner() != null) ? this.GetOwner().GetPosition() : this.position;
			return num;
		}

		public bool IsEmpty()
		{
			return this.value == null || this.value.IsEmpty();
		}

		/// <summary>
		/// A missing value hashes to the default provider's null hash.
		/// </summary>
		public int GetKeyHash()
		{
			return (this.value == null) ? HashProvider.Defaults.Instance.NullHash() : this.value.GetKeyHash();
		}

		public virtual void SetSource(ISqlNode parent, ISqlNode child)
		{
		}

		public virtual ItemList<ISqlNode> GetChildren()
		{
			return null;
		}

		public virtual bool Equals(IColumnNode other)
		{
			return StringUtil.EqualsIgnoreCase(this.GetName2(), other.GetName2()) && StringUtil.EqualsIgnoreCase(this.GetTable().GetAlias(), other.GetTable().GetAlias());
		}

		public string GetDisplayName()
		{
			return this.GetName2();
		}

		public SqlExpression GetSourceExpression()
		{
			return this.sourceExpression;
		}

		/// <summary>
		/// The column acts as its own single owner in this array.
		/// </summary>
		public JoinNode[] GetOwnersArray()
		{
			JoinNode[] result = new JoinNode[]
			{
				this
			};

			return result;
		}

		public abstract string GetSqlText();

		public virtual ColumnInfo GetColumnInfoAt(int index)
		{
			// Pairs the index with the metadata built by BindParameters or ApplyColumnInfo.
			return new ColumnInfo(index, this.columnInfo);
		}

		protected abstract ColumnExpression CloneWith(int index, SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup group);

		/// <summary>
		/// A '*' column first takes the real column's name and alias, so the rebuilt metadata
		/// carries them. Everything is copied from info except the table name, table alias, display
		/// name and column alias, which come from this column.
		/// </summary>
		public void ApplyColumnInfo(int ordinal, ColumnInfo info)
		{
			bool flag = StringUtil.EqualsIgnoreCase(this.GetName2(), "*");
			if (flag)
			{
				this.name = info.GetColumnName();
				this.alias = info.GetColumnAlias();
			}
			this.ordinal = ordinal;
			this.columnInfo = new ColumnInfo(info.GetOrdinal(), info.GetId(), info.GetCatalogName(), info.GetSchemaName(), this.GetTable().GetName(), this.GetTableAlias(), this.GetDisplayName(), this.GetColumnAlias(), info.GetDataType(), info.GetColumnSize(), info.GetPrecision(), info.GetScale(), info.GetDataTypeName(), info.GetIsDbGenerated(), info.GetIsOwnedByDB(), info.GetIsHidden(), info.GetIsNullable(), info.GetIsReadonly(), info.GetIsKey(), info.GetIsAutoIncrement(), info.GetDescription(), info.GetReference(), info.GetExtraInfo());
		}

		public virtual bool IsPseudoColumn()
		{
			return this.isPseudo;
		}

		public void SetPseudo(bool pseudo)
		{
			this.isPseudo = pseudo;
		}
	}
}
