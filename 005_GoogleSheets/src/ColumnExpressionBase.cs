/*
 * Common base for column expressions that are themselves operands. It holds the alias, an optional
 * inner expression that answers the flag queries, a list of attached objects matched by reference,
 * and caches for column metadata and for an operand that bypasses evaluation. GetOperand returns
 * the cached operand when one is set and otherwise calls the subclass's CreateOperand.
 * GetColumnInfo builds metadata once through CreateColumnInfo and returns a copy with the
 * requested index. Two expressions match when their aliases pass ErrorContext.EqualsIC and their
 * sources match pairwise, in order.
 */
using EvdeFen.Sql;
using System;
using System.Collections.Generic;

namespace GoogleSheets
{
	internal abstract class ColumnExpressionBase : ValueOperand, IColumnExpression, IExpressionNode
	{
		/// <summary>
		/// Delegate for IsNullable, IsStatic and the other flag queries; may be null.
		/// </summary>
		private IColumnExpression inner;

		/// <summary>
		/// Objects registered with Attach; ContainsObject compares against them by reference.
		/// </summary>
		private ExpressionList<object> attached = new ExpressionList<object>();

		private string alias;

		private EvdeFen.Sql.ColumnInfo columnInfo;

		/// <summary>
		/// When not null, GetOperand returns this instead of evaluating.
		/// </summary>
		private IOperand cachedOperand = null;

		protected ColumnExpressionBase(string a, IColumnExpression b) : base(null)
		{
			this.inner = b;
			this.alias = a;
		}

		/// <summary>
		/// Two expressions without sources are equivalent, and one with sources never matches one
		/// without. Otherwise the counts must agree and each pair must match in order, recursing
		/// through MatchesExpression.
		/// </summary>
		public static bool AreEquivalent(IColumnExpression first, IColumnExpression second)
		{
			ExpressionList<IColumnSource> firstSources = first.GetSources();
			ExpressionList<IColumnSource> secondSources = second.GetSources();
			bool result;
			if ((firstSources == null) ^ (secondSources == null))
			{
				result = false;
			}
			else
			{
				if (firstSources == null && secondSources == null)
				{
					result = true;
				}
				else
				{
					if (firstSources.GetCount() != secondSources.GetCount())
					{
						result = false;
					}
					else
					{
						result = true;
						for (int num = 0; num < firstSources.GetCount(); num++)
						{
							IColumnSource expectation = firstSources.ItemAt(num);
							IColumnSource value = secondSources.ItemAt(num);
							if (!((IColumnExpression)expectation).MatchesExpression((IColumnExpression)value))
							{
								result = false;
								break;
							}
						}
					}
				}
			}
			return result;
		}

		protected abstract EvdeFen.Sql.ColumnInfo CreateColumnInfo(int index, int mode);

		public abstract void ReplaceSource(IColumnSource oldSource, IColumnSource newSource);

		public abstract ExpressionList<IColumnSource> GetSources();

		public abstract bool IsResolved();

		public abstract string GetTextName();

		public abstract void Prepare(IParameterSink sink);

		public abstract IOperand Finish(IOperandList operands);

		public abstract IColumnExpression[] GetOperands();

		public abstract int GetPosition();

		public abstract int GetWidth();

		/// <summary>
		/// Placeholder metadata with type -99 and zero sizes; a null text name becomes an empty
		/// string.
		/// </summary>
		protected EvdeFen.Sql.ColumnInfo BuildColumnInfo(int index)
		{
			string text = GetTextName();
			if (text == null)
			{
				text = "";
			}
			EvdeFen.Sql.ColumnInfo result = new EvdeFen.Sql.MetaInfo(index, "", "", text, text, GetAlias(), GetDisplayName(), -99, 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null);
			return result;
		}

		protected abstract IOperand CreateOperand(IOperandList operands);

		public void SetCachedOperand(IOperand operand)
		{
			this.cachedOperand = operand;
		}

		public IOperand GetCachedOperand()
		{
			IOperand result = this.cachedOperand;
			return result;
		}

		/// <summary>
		/// The first call fixes the metadata using its index and mode. Later calls only re-index a
		/// copy, so passing a different mode has no effect.
		/// </summary>
		public EvdeFen.Sql.ColumnInfo GetColumnInfo(int index, int mode)
		{
			if (this.columnInfo == null)
			{
				this.columnInfo = CreateColumnInfo(index, mode);
			}
			EvdeFen.Sql.ColumnInfo result = EvdeFen.Sql.MetaInfo.CreateFrom(index, this.columnInfo.GetTableName(), this.columnInfo.GetTableAlias(), this.columnInfo.GetColumnName(), this.columnInfo.GetColumnAlias(), this.columnInfo);
			return result;
		}

		public string GetAlias()
		{
			string result = this.alias;
			return result;
		}

		public IColumnExpression GetInner()
		{
			IColumnExpression result = this.inner;
			return result;
		}

		public void Attach(object item)
		{
			this.attached.Add(item);
		}

		public void Detach(object item)
		{
			this.attached.Remove(item);
		}

		/// <summary>
		/// Reference comparison; a null item is never contained.
		/// </summary>
		public bool ContainsObject(object item)
		{
			bool result;
			if (item == null)
			{
				result = false;
			}
			else
			{
				ItemEnumerator<object> enumerator = this.attached.CreateEnumerator();
				try
				{
					while (enumerator.MoveNext())
					{
						object current = enumerator.Current;
						if (item == current)
						{
							result = true;
							return result;
						}
					}
				}
				finally
				{
					if (enumerator != null)
					{
						((IDisposable)enumerator).Dispose();
					}
				}
				result = false;
			}
			return result;
		}

		/// <summary>
		/// Returns true as soon as any item is attached. A null or empty list, or no attached item,
		/// gives false.
		/// </summary>
		public bool ContainsAllObjects(ExpressionList<object> items)
		{
			bool result;
			if (items == null)
			{
				result = false;
			}
			else
			{
				ItemEnumerator<object> enumerator = items.CreateEnumerator();
				try
				{
					while (enumerator.MoveNext())
					{
						object expectation = enumerator.Current;
						if (ContainsObject(expectation))
						{
							result = true;
							return result;
						}
					}
				}
				finally
				{
					if (enumerator != null)
					{
						((IDisposable)enumerator).Dispose();
					}
				}
				result = false;
			}
			return result;
		}

		public bool MatchesExpression(IColumnExpression other)
		{
			bool result;
			if (!ErrorContext.EqualsIC(GetAlias(), other.GetAlias()))
			{
				result = false;
			}
			else
			{
				result = AreEquivalent(this, other);
			}
			return result;
		}

		/// <summary>
		/// A cached operand takes precedence over evaluation, whatever list is passed.
		/// </summary>
		public IOperand GetOperand(IOperandList operands)
		{
			IOperand result;
			if (this.cachedOperand != null)
			{
				result = this.cachedOperand;
			}
			else
			{
				result = CreateOperand(operands);
			}
			return result;
		}

		public virtual void SetPosition(int position)
		{
		}

		public virtual void SetWidth(int width)
		{
		}

		public virtual string GetDisplayName()
		{
			string result = GetAlias();
			return result;
		}

		/// <summary>
		/// This and the flag queries below return false without an inner expression and otherwise
		/// ask the inner one.
		/// </summary>
		public virtual bool IsNullable()
		{
			bool result = this.GetInner() != null && this.GetInner().IsNullable();
			return result;
		}

		public virtual bool IsStatic()
		{
			bool result = this.GetInner() != null && this.GetInner().IsStatic();
			return result;
		}

		public virtual bool IsDistinct()
		{
			bool result = this.GetInner() != null && this.GetInner().IsDistinct();
			return result;
		}

		public virtual bool IsAggregating()
		{
			bool result = this.GetInner() != null && this.GetInner().IsAggregating();
			return result;
		}

		public virtual bool IsOrdered()
		{
			bool result = this.GetInner() != null && this.GetInner().IsOrdered();
			return result;
		}

		public virtual bool IsDescending()
		{
			bool result = this.GetInner() != null && this.GetInner().IsDescending();
			return result;
		}

		public virtual bool IsSorted()
		{
			bool result = this.GetInner() != null && this.GetInner().IsSorted();
			return result;
		}

		public virtual void Bind(IQueryContext context)
		{
		}
	}
}
