/*
 * Evaluates one SQL aggregate over a column source through a nested accumulator that Prepare picks
 * from the aggregate's alias. ReplaceSource sets the source and turns a '*' argument into a
 * constant 1. Prepare chooses the accumulator, Accumulate binds it to a state slot in an operand
 * list, and CreateOperand feeds each row's value into that state. Finish reads the state back from
 * the list and projects the result. Null values are dropped before any accumulator sees them, and
 * the result's column metadata comes from the accumulator's type code, so Prepare must run before
 * column info is requested.
 */
using EvdeFen.Sql;
using System;
using System.Diagnostics.Contracts;

namespace GoogleSheets
{
	internal sealed class AggregateColumn : ColumnExpressionBase, IAggregateFunction, IColumnSource, IColumnExpression, IExpressionNode, IOperand
	{
		/// <summary>
		/// Base for every accumulator: it holds the current group's state and the slot in the
		/// operand list where that state lives. Subclasses override Accumulate to fold one value,
		/// Project to shape the final result, CreateState to choose the state type, and GetDataType
		/// to report the result type.
		/// </summary>
		private abstract class Accumulator
		{
			/// <summary>
			/// Type info of the aggregated source; null for the count-all accumulators, which makes
			/// the base GetDataType return -99.
			/// </summary>
			private EvdeFen.Sql.ColumnInfo columnInfo;

			/// <summary>
			/// Set by Initialize; Aggregate folds into it, so Initialize has to run first for each
			/// group.
			/// </summary>
			private AccumulatorState state;

			/// <summary>
			/// Slot of the state in the operand list; Result reads from this slot rather than from
			/// the state field.
			/// </summary>
			private int index;

			public abstract IOperand Accumulate(AccumulatorState state, IOperand value);

			protected Accumulator(EvdeFen.Sql.ColumnInfo columnInfo)
			{
				this.columnInfo = columnInfo;
			}

			/// <summary>
			/// By default the accumulated state is itself the result.
			/// </summary>
			public virtual IOperand Project(AccumulatorState state)
			{
				return state;
			}

			/// <summary>
			/// When the list is long enough, reuses the AccumulatorState already at index, so a
			/// group's state carries across calls; otherwise it starts a fresh state with a null
			/// value. The cast throws if that slot holds another operand type. The skip flag is not
			/// used here.
			/// </summary>
			public virtual AccumulatorState CreateState(IOperandList operands, int index, bool skip)
			{
				AccumulatorState result = (operands.Count > index) ? ((AccumulatorState)operands.ItemAt(index)) : new AccumulatorState(null);
				return result;
			}

			/// <summary>
			/// Null references and null operands leave the state untouched, so every aggregate
			/// ignores nulls. COUNT(*) still counts every row because it is fed the constant One.
			/// </summary>
			public IOperand Aggregate(IOperand value)
			{
				IOperand result;
				if (value == null || value.IsNull())
				{
					result = this.state;
				}
				else
				{
					result = this.Accumulate(this.state, value);
				}
				return result;
			}

			/// <summary>
			/// The list must hold an AccumulatorState at the stored index when Finish runs, because
			/// the cast below depends on it.
			/// </summary>
			public IOperand Result(IOperandList operands)
			{
				AccumulatorState current = (AccumulatorState)operands.ItemAt(this.index);
				IOperand result = this.Project(current);
				return result;
			}

			/// <summary>
			/// Returns -99 without column info, and the source column's type code otherwise.
			/// </summary>
			public virtual int GetDataType()
			{
				int result = (this.columnInfo == null) ? -99 : this.columnInfo.GetDataType();
				return result;
			}

			/// <summary>
			/// Records the slot and picks or creates the state that later values fold into.
			/// </summary>
			public void Initialize(IOperandList operands, int index, bool skip)
			{
				this.index = index;
				this.state = this.CreateState(operands, index, skip);
			}
		}

		/// <summary>
		/// Used for any alias Prepare doesn't recognise: values are ignored and the state keeps the
		/// value it was created with.
		/// </summary>
		private sealed class PassThroughAccumulator : AggregateColumn.Accumulator
		{
			public PassThroughAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			public override IOperand Accumulate(AccumulatorState state, IOperand value)
			{
				return state;
			}
		}

		private class SumAccumulator : AggregateColumn.Accumulator
		{
			public SumAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			/// <summary>
			/// The first non-null value becomes the running total, widened first: Int and Short
			/// become long, Byte becomes int, and other types stay as they are. Later values are
			/// added through OperandOps.Add. Every value raises the state's count, which
			/// CountAccumulator divides by. Example: Int values 3, 4, 5 give 3L, then 7, then 12,
			/// with a count of 3.
			/// </summary>
			public override IOperand Accumulate(AccumulatorState state, IOperand value)
			{
				if (state.IsNull())
				{
					object current = value.GetValue();
					if (value.GetDataTypeCode() == OperandOps.DataType.Int.GetCode())
					{
						current = (long)((int)current);
					}
					else
					{
						if (value.GetDataTypeCode() == OperandOps.DataType.Short.GetCode())
						{
							current = (long)((short)current);
						}
						else
						{
							if (value.GetDataTypeCode() == OperandOps.DataType.Byte.GetCode())
							{
								current = (int)((byte)current);
							}
						}
					}
					state.ReadOnlySet(current);
				}
				else
				{
					state.ReadOnlySet(OperandOps.Add(state, value).GetValue());
				}
				state.Increment();
				return state;
			}

			/// <summary>
			/// Widens the source type code for the total: 2 becomes 11, 10 and 11 become 12, and
			/// any other code, including -99, passes through.
			/// </summary>
			public override int GetDataType()
			{
				int num = base.GetDataType();
				int result;
				switch (num)
				{
				case 2:
					result = 11;
					break;
				case 10:
				case 11:
					result = 12;
					break;
				default:
					result = num;
					break;
				}
				return result;
			}
		}

		/// <summary>
		/// Serves the Avg alias. It sums like SumAccumulator, and Project divides the total by
		/// GetCount. Subclasses change the divisor through GetCount and the final conversion
		/// through ToObject.
		/// </summary>
		private class CountAccumulator : AggregateColumn.SumAccumulator
		{
			/// <summary>
			/// -99 marks the type as not yet computed; once it is set, GetDataType returns it
			/// without asking the source again.
			/// </summary>
			private int cachedDataType = -99;

			public CountAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			/// <summary>
			/// Divisor for Project: the number of non-null values that reached Accumulate.
			/// </summary>
			protected virtual long GetCount(AccumulatorState state)
			{
				long result = state.GetCount();
				return result;
			}

			protected virtual object ToObject(IOperand value)
			{
				object result = value.GetValue();
				return result;
			}

			/// <summary>
			/// A null state means no non-null value arrived, so the result stays null. Otherwise
			/// the quotient overwrites the state, which from then on holds the average instead of
			/// the total. Example: a total of 12 over a count of 3 leaves 4.
			/// </summary>
			public override IOperand Project(AccumulatorState state)
			{
				IOperand result;
				if (state == null || state.IsNull())
				{
					result = state;
				}
				else
				{
					IOperand quotient = OperandOps.Divide(state, this.GetCount(state));
					state.ReadOnlySet(this.ToObject(quotient));
					result = state;
				}
				return result;
			}

			/// <summary>
			/// Keeps 7 when the widened Sum type is 7 and uses 8 for every other code. Example:
			/// source code 2 widens to 11 in SumAccumulator and so reports 8.
			/// </summary>
			public override int GetDataType()
			{
				int result;
				if (this.cachedDataType != -99)
				{
					result = this.cachedDataType;
				}
				else
				{
					int num = base.GetDataType();
					this.cachedDataType = ((num == 7) ? 7 : 8);
					result = this.cachedDataType;
				}
				return result;
			}
		}

		/// <summary>
		/// Keeps one numeric value per group in a TypedAccumulatorState and, on projection, stamps
		/// the state with CountAccumulator's result type; it never divides and never counts.
		/// </summary>
		private sealed class FirstValueAccumulator : AggregateColumn.CountAccumulator
		{
			/// <summary>
			/// Both flags live on the accumulator, not on the state, and Initialize doesn't reset
			/// them. The numeric check made on the first non-null value therefore holds for all
			/// later groups too.
			/// </summary>
			private bool isNumeric = false;

			private bool isFirst = true;

			public FirstValueAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			/// <summary>
			/// Same reuse rule as the base, but a fresh state is a TypedAccumulatorState, which
			/// Project casts to.
			/// </summary>
			public override AccumulatorState CreateState(IOperandList operands, int index, bool skip)
			{
				AccumulatorState result = (operands.Count > index) ? ((AccumulatorState)operands.ItemAt(index)) : new TypedAccumulatorState();
				return result;
			}

			/// <summary>
			/// The first non-null value decides whether anything is stored. With a numeric type,
			/// every value overwrites the state with the operand itself, not its raw value, so the
			/// group ends with its latest value. A non-numeric first value leaves the state as
			/// created.
			/// </summary>
			public override IOperand Accumulate(AccumulatorState state, IOperand value)
			{
				if (this.isFirst && !value.IsNull())
				{
					int num = value.GetDataTypeCode();
					this.isNumeric = (num == OperandOps.DataType.Long.GetCode() || num == OperandOps.DataType.Decimal.GetCode() || num == OperandOps.DataType.Double.GetCode() || num == OperandOps.DataType.Int.GetCode() || num == OperandOps.DataType.Float.GetCode() || num == OperandOps.DataType.Byte.GetCode() || num == OperandOps.DataType.Short.GetCode());
					this.isFirst = false;
				}
				if (this.isNumeric)
				{
					state.ReadOnlySet(value);
				}
				return state;
			}

			/// <summary>
			/// Null states pass through unchanged; otherwise the state's type is set to
			/// GetDataType, which is 7 or 8.
			/// </summary>
			public override IOperand Project(AccumulatorState state)
			{
				IOperand result;
				if (state == null || state.IsNull())
				{
					result = state;
				}
				else
				{
					TypedAccumulatorState typedState = (TypedAccumulatorState)state;
					typedState.SetDataType(this.GetDataType());
					result = state;
				}
				return result;
			}
		}

		/// <summary>
		/// Population variance. Accumulate keeps a running mean and a running sum of squared
		/// deviations in the state, and Project divides that sum by the count.
		/// </summary>
		private class VarianceAccumulator : AggregateColumn.CountAccumulator
		{
			public VarianceAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			/// <summary>
			/// A fresh state is a CountingAccumulatorState, which Accumulate casts to in order to
			/// read and store the mean.
			/// </summary>
			public override AccumulatorState CreateState(IOperandList operands, int index, bool skip)
			{
				AccumulatorState result = (operands.Count > index) ? ((AccumulatorState)operands.ItemAt(index)) : new CountingAccumulatorState(null);
				return result;
			}

			/// <summary>
			/// Updates the mean step by step. With n as the new count and delta = value − mean, it
			/// sets mean += delta / n and adds delta × (value − new mean) to the state. The first
			/// value sets the mean to itself and adds 0. Example: 2 and 4 leave mean 3 and sum 2;
			/// adding 6 gives delta 3, mean 4, second difference 2, sum 8. Both differences must be
			/// boxed decimals for the casts below.
			/// </summary>
			public override IOperand Accumulate(AccumulatorState state, IOperand value)
			{
				CountingAccumulatorState countingState = (CountingAccumulatorState)state;
				long num = countingState.GetCount();
				num += 1L;
				IOperand mean = countingState.GetMean();
				IOperand expectation = OperandOps.Subtract(value, mean);
				mean = OperandOps.Add(mean, OperandOps.Divide(expectation, num));
				countingState.SetMean(mean);
				IOperand deviation = OperandOps.Subtract(value, mean);
				object first = expectation.GetValue();
				object actual = deviation.GetValue();
				IOperand product = new ValueOperand((decimal)first * (decimal)actual);
				state.ReadOnlySet(state.IsNull() ? product.GetValue() : OperandOps.Add(state, product).GetValue());
				state.Increment();
				return state;
			}

			/// <summary>
			/// base.Project divides the sum by GetCount and applies ToObject. When the result type
			/// is 8, the decimal is then converted to double. Example: a sum of 8 over 3 values
			/// gives 8/3.
			/// </summary>
			public override IOperand Project(AccumulatorState state)
			{
				base.Project(state);
				int num = this.GetDataType();
				if (num == 8 && !state.IsNull())
				{
					state.ReadOnlySet((double)((decimal)state.GetValue()));
				}
				return state;
			}

			protected override object ToObject(IOperand value)
			{
				object result = value.GetValue();
				return result;
			}
		}

		/// <summary>
		/// Divides by n − 1 instead of n; for 2, 4, 6 the sum 8 gives 4.
		/// </summary>
		private class SampleVarianceAccumulator : AggregateColumn.VarianceAccumulator
		{
			public SampleVarianceAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			protected override long GetCount(AccumulatorState state)
			{
				long result = state.GetCount() - 1L;
				return result;
			}
		}

		/// <summary>
		/// Square root of the sample variance, computed through double and returned as decimal; 2,
		/// 4, 6 give 2. A null quotient yields null.
		/// </summary>
		private sealed class SampleStdDevAccumulator : AggregateColumn.SampleVarianceAccumulator
		{
			public SampleStdDevAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			protected override object ToObject(IOperand value)
			{
				object result;
				if (value.IsNull())
				{
					result = null;
				}
				else
				{
					decimal d = (decimal)value.GetValue();
					result = (decimal)Math.Sqrt((double)d);
				}
				return result;
			}
		}

		/// <summary>
		/// Square root of the population variance, computed through double; 2, 4, 6 give the root
		/// of 8/3.
		/// </summary>
		private sealed class StdDevAccumulator : AggregateColumn.VarianceAccumulator
		{
			public StdDevAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			protected override object ToObject(IOperand value)
			{
				decimal d = (decimal)value.GetValue();
				object result = (decimal)Math.Sqrt((double)d);
				return result;
			}
		}

		/// <summary>
		/// Counts rows for the Count and CountBig aliases whatever the value type. The state starts
		/// at 0 instead of null, so a freshly created state with no rows projects as 0.
		/// </summary>
		private class CountAllAccumulator : AggregateColumn.Accumulator
		{
			/// <summary>
			/// Taken from Initialize; when true, Accumulate leaves the count untouched.
			/// </summary>
			private bool skip;

			public CountAllAccumulator() : base(null)
			{
			}

			protected virtual object ToCountValue(AccumulatorState state)
			{
				// Stores the count as int; the long variant overrides this.
				object result = (int)state.GetCount();
				return result;
			}

			public override AccumulatorState CreateState(IOperandList operands, int index, bool skip)
			{
				this.skip = skip;
				AccumulatorState result = (operands.Count > index) ? ((AccumulatorState)operands.ItemAt(index)) : new AccumulatorState(0);
				return result;
			}

			/// <summary>
			/// Increments first and then copies the count into the state's value, so the value
			/// always equals the current count.
			/// </summary>
			public override IOperand Accumulate(AccumulatorState state, IOperand value)
			{
				IOperand result;
				if (this.skip)
				{
					result = state;
				}
				else
				{
					state.Increment();
					state.ReadOnlySet(this.ToCountValue(state));
					result = state;
				}
				return result;
			}

			/// <summary>
			/// Fixed code 11 whatever the source; the long variant reports 12.
			/// </summary>
			public override int GetDataType()
			{
				int result = 11;
				return result;
			}
		}

		private sealed class CountAllLongAccumulator : AggregateColumn.CountAllAccumulator
		{
			protected override object ToCountValue(AccumulatorState state)
			{
				object result = state.GetCount();
				return result;
			}

			public override int GetDataType()
			{
				int result = 12;
				return result;
			}
		}

		/// <summary>
		/// The first value seeds the state, and later values replace it only when the state
		/// compares greater. Ties keep the earlier value. Example: 5, 2, 7 leave 2.
		/// </summary>
		private sealed class MinAccumulator : AggregateColumn.Accumulator
		{
			public MinAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			public override IOperand Accumulate(AccumulatorState state, IOperand value)
			{
				IOperand chosen = state.IsNull() ? value : ((state.CompareTo(value) > 0) ? value : state);
				state.ReadOnlySet(chosen.GetValue());
				return state;
			}
		}

		/// <summary>
		/// The first value seeds the state, and later values replace it only when the state
		/// compares less. Ties keep the earlier value. Example: 5, 2, 7 leave 7.
		/// </summary>
		private sealed class MaxAccumulator : AggregateColumn.Accumulator
		{
			public MaxAccumulator(EvdeFen.Sql.ColumnInfo columnInfo) : base(columnInfo)
			{
			}

			public override IOperand Accumulate(AccumulatorState state, IOperand value)
			{
				IOperand chosen = state.IsNull() ? value : ((state.CompareTo(value) < 0) ? value : state);
				state.ReadOnlySet(chosen.GetValue());
				return state;
			}
		}

		/// <summary>
		/// Chosen by Prepare and null until then, so Accumulate, CreateOperand and CreateColumnInfo
		/// all depend on Prepare having run.
		/// </summary>
		private AggregateColumn.Accumulator accumulator;

		/// <summary>
		/// Parsed formula column; supplies the display name and is attached to this expression.
		/// </summary>
		private EvdeFen.Sql.SqlFormulaColumn formulaColumn;

		/// <summary>
		/// Argument of the aggregate; set only through ReplaceSource.
		/// </summary>
		private IColumnSource source;

		private int position;

		private int width;

		private EvdeFen.Sql.ColumnInfo aggregateColumnInfo;

		/// <summary>
		/// Operand list last passed to Accumulate; GetLastWindow returns it.
		/// </summary>
		private IOperandList lastOperands;

		/// <summary>
		/// Set when ReplaceSource swaps in a constant for '*'. From then on ReplaceSource ignores
		/// new sources and CreateOperand feeds ConstantValue.One.
		/// </summary>
		private bool isStar = false;

		/// <summary>
		/// The column's name becomes the alias that Prepare matches against aggregate names. The
		/// formula column is attached so ContainsObject can find it.
		/// </summary>
		public AggregateColumn(EvdeFen.Sql.SqlFormulaColumn column, IColumnExpression inner) : base(column.GetColumnName(), inner)
		{
			this.formulaColumn = column;
			Attach(column);
		}

		/// <summary>
		/// Binds the accumulator to a group's state slot; call it once per group before any rows
		/// are fed in.
		/// </summary>
		public void Accumulate(IOperandList operands, int index, bool skip)
		{
			this.accumulator.Initialize(operands, index, skip);
			this.lastOperands = operands;
		}

		/// <summary>
		/// Prepares the source first and then picks the accumulator by alias. The two count aliases
		/// are checked before the '*' test, so only they accept '*', and every other alias with '*'
		/// throws. Unrecognised aliases fall through to the pass-through accumulator.
		/// </summary>
		public override void Prepare(IParameterSink sink)
		{
			Contract.Assert(this.source != null);
			((IColumnExpression)this.source).Prepare(sink);
			if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.Count))
			{
				this.accumulator = new AggregateColumn.CountAllAccumulator();
			}
			else
			{
				if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.CountBig))
				{
					this.accumulator = new AggregateColumn.CountAllLongAccumulator();
				}
				else
				{
					if (this.isStar)
					{
						throw new Exception("Aggregate function " + GetAlias().ToUpper() + " cannot contain '*' argument");
					}
					if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.Avg))
					{
						this.accumulator = new AggregateColumn.CountAccumulator(this.source.GetColumnInfo(-1, 0));
					}
					else
					{
						if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.Var))
						{
							this.accumulator = new AggregateColumn.SampleVarianceAccumulator(this.source.GetColumnInfo(-1, 0));
						}
						else
						{
							if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.VarP))
							{
								this.accumulator = new AggregateColumn.VarianceAccumulator(this.source.GetColumnInfo(-1, 0));
							}
							else
							{
								if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.StDev))
								{
									this.accumulator = new AggregateColumn.SampleStdDevAccumulator(this.source.GetColumnInfo(-1, 0));
								}
								else
								{
									if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.StDevP))
									{
										this.accumulator = new AggregateColumn.StdDevAccumulator(this.source.GetColumnInfo(-1, 0));
									}
									else
									{
										if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.Min))
										{
											this.accumulator = new AggregateColumn.MinAccumulator(this.source.GetColumnInfo(-1, 0));
										}
										else
										{
											if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.Max))
											{
												this.accumulator = new AggregateColumn.MaxAccumulator(this.source.GetColumnInfo(-1, 0));
											}
											else
											{
												if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.Sum))
												{
													this.accumulator = new AggregateColumn.SumAccumulator(this.source.GetColumnInfo(-1, 0));
												}
												else
												{
													if (ErrorContext.EqualsIC(GetAlias(), AggregateNames.FirstValue))
													{
														this.accumulator = new AggregateColumn.FirstValueAccumulator(this.source.GetColumnInfo(-1, 0));
													}
													else
													{
														this.accumulator = new AggregateColumn.PassThroughAccumulator(this.source.GetColumnInfo(-1, 0));
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Each row contributes ConstantValue.One for '*' or the source's operand otherwise. The
		/// accumulator's state is returned as this row's operand.
		/// </summary>
		protected override IOperand CreateOperand(IOperandList operands)
		{
			IOperand value = this.isStar ? ConstantValue.One : ((IColumnExpression)this.source).GetOperand(operands);
			IOperand result = this.accumulator.Aggregate(value);
			return result;
		}

		public override IOperand Finish(IOperandList operands)
		{
			IOperand result = this.accumulator.Result(operands);
			return result;
		}

		/// <summary>
		/// oldSource is not consulted, so any source replaces the current one. A StarColumn named
		/// '*' is swapped for a constant-1 ValueColumn that carries this aggregate's alias.
		/// </summary>
		public override void ReplaceSource(IColumnSource oldSource, IColumnSource newSource)
		{
			if (!this.isStar)
			{
				if (newSource != null && newSource is StarColumn)
				{
					if (ErrorContext.EqualsIC(((StarColumn)newSource).GetName(), "*"))
					{
						this.isStar = true;
						newSource = new ValueColumn(new EvdeFen.Sql.SqlValueExpression(EvdeFen.Sql.SqlValueType.NUMBER, "1"), this, this.GetAlias());
					}
				}
				this.source = newSource;
			}
		}

		/// <summary>
		/// Null until a source is set; AreEquivalent then matches this only against another
		/// expression without sources.
		/// </summary>
		public override ExpressionList<IColumnSource> GetSources()
		{
			ExpressionList<IColumnSource> result;
			if (this.source == null)
			{
				result = null;
			}
			else
			{
				ExpressionList<IColumnSource> sources = new ExpressionList<IColumnSource>();
				sources.Add(this.source);
				result = sources;
			}
			return result;
		}

		public override int GetHashCode()
		{
			int result = base.GetHashCode();
			return result;
		}

		public override bool IsResolved()
		{
			bool result = this.source != null && ((IColumnExpression)this.source).IsResolved();
			return result;
		}

		public override bool IsNullable()
		{
			return false;
		}

		public override bool IsAggregating()
		{
			return true;
		}

		public override string GetTextName()
		{
			string result = this.source.GetTextName();
			return result;
		}

		/// <summary>
		/// True for CountAccumulator and its subclasses, which covers the average, variance,
		/// standard deviation and first-value accumulators but not the count-all ones.
		/// </summary>
		public bool IsCountAccumulator()
		{
			bool result = this.accumulator != null && this.accumulator is AggregateColumn.CountAccumulator;
			return result;
		}

		/// <summary>
		/// Compares the alias with the literal "COUNT" directly, whichever accumulator was chosen.
		/// </summary>
		public bool IsCountFunction()
		{
			bool result = ErrorContext.EqualsIC(GetAlias(), "COUNT");
			return result;
		}

		/// <summary>
		/// Prefers the formula column's own alias and falls back to the name SqlApiHelpers builds
		/// for the formula.
		/// </summary>
		public override string GetDisplayName()
		{
			string alias = formulaColumn.GetAlias();
			string result = ErrorContext.IsNullOrEmpty(alias) ? SqlApiHelpers.GetFormulaColumnName(formulaColumn) : alias;
			return result;
		}

		public override int GetPosition()
		{
			return this.position;
		}

		public override void SetPosition(int position)
		{
			this.position = position;
		}

		public override int GetWidth()
		{
			return this.width;
		}

		public override void SetWidth(int width)
		{
			this.width = width;
		}

		public override IColumnExpression[] GetOperands()
		{
			IColumnExpression[] operands = new IColumnExpression[1];
			operands[0] = this;
			return operands;
		}

		/// <summary>
		/// Built once from the accumulator's type code, with scale, precision and column size taken
		/// from DataTypeNames, empty table and column names, and this alias and display name. Later
		/// calls return the same object even for a different index.
		/// </summary>
		protected override EvdeFen.Sql.ColumnInfo CreateColumnInfo(int index, int mode)
		{
			EvdeFen.Sql.ColumnInfo result;
			if (this.aggregateColumnInfo != null)
			{
				result = this.aggregateColumnInfo;
			}
			else
			{
				int num = this.accumulator.GetDataType();
				int scale = DataTypeNames.GetScale(num);
				int precision = DataTypeNames.GetPrecision(num);
				int num2 = DataTypeNames.GetColumnSize(num, scale);
				this.aggregateColumnInfo = new EvdeFen.Sql.MetaInfo(index, "", "", "", "", GetAlias(), GetDisplayName(), num, 0, scale, num2, precision, false, false, false, true, true, false, false, null, null, null);
				result = this.aggregateColumnInfo;
			}
			return result;
		}

		public bool IsWindowed()
		{
			return false;
		}

		public bool IsCorrelated()
		{
			return false;
		}

		public IOperandList GetLastWindow()
		{
			IOperandList result = this.lastOperands;
			return result;
		}
	}
}
