/*
 * Operand list that represents a group of values and carries a group hash, a nesting depth and an
 * instance id. Items added through AddFlattened or the copy constructor are flattened by one
 * level. Descend makes a flattened copy one level deeper with the same hash, and AddAndHash
 * appends another list while mixing its hash into this one. GetHashCode is computed from the items
 * and is separate from the stored hash that GetHash returns.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace GoogleSheets
{
	internal class ExpressionSet : ExpressionList<IOperand>, IOperandList, IList<IOperand>, ICollection<IOperand>, IEnumerable<IOperand>, IEnumerable
	{
		private int hash;

		private int depth = 1;

		/// <summary>
		/// Numbered in construction order from the static counter below.
		/// </summary>
		private int instanceId = ExpressionSet.nextId++;

		private static int nextId = 0;

		private static long Modulus = 4294967291L;

		private ExpressionSet(int hash, int depth)
		{
			this.hash = hash;
			this.depth = depth;
		}

		public ExpressionSet(int hash) : this(hash, 1)
		{
		}

		/// <summary>
		/// Copies the source's items, flattened, along with its hash, and uses the given depth.
		/// </summary>
		protected ExpressionSet(IOperandList source, int depth)
		{
			using (IEnumerator<IOperand> enumerator = source.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					IOperand current = enumerator.Current;
					this.AddFlattened(current);
				}
			}
			this.hash = source.GetHash();
			this.depth = depth;
		}

		public int GetHash()
		{
			int result = this.hash;
			return result;
		}

		public int GetDepth()
		{
			int result = this.depth;
			return result;
		}

		protected virtual ExpressionSet CreateChild()
		{
			ExpressionSet result = new ExpressionSet(this, this.depth + 1);
			return result;
		}

		public IOperandList Descend()
		{
			IOperandList result = this.CreateChild();
			return result;
		}

		/// <summary>
		/// Flattens one level only: an IOperandList's elements are added one by one, but lists
		/// nested inside it are added as single elements.
		/// </summary>
		public virtual void AddFlattened(IOperand operand)
		{
			if (operand is IOperandList)
			{
				using (IEnumerator<IOperand> enumerator = ((IOperandList)operand).GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						IOperand current = enumerator.Current;
						this.Add(current);
					}
					return;
				}
			}
			this.Add(operand);
		}

		public void Prepend(IOperand operand)
		{
			this.InsertAt(0, operand);
		}

		/// <summary>
		/// Combines item hashes as h = 31·h + item hash, starting at 1, with null counted as 0 and
		/// overflow wrapping. Example: hashes 5 and 7 give 36, then 1123.
		/// </summary>
		public override int GetHashCode()
		{
			int num = 1;
			ItemEnumerator<IOperand> enumerator = this.CreateEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					object current = enumerator.Current;
					num = 31 * num + ((current == null) ? 0 : current.GetHashCode());
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((IDisposable)enumerator).Dispose();
				}
			}
			return num;
		}

		/// <summary>
		/// Values at or above Modulus are returned unchanged. Smaller values are squared modulo
		/// Modulus and, when above half of Modulus, the result is Modulus minus that square.
		/// Example: 3 gives 9.
		/// </summary>
		private long Scramble(long v)
		{
			long result;
			if (v >= ExpressionSet.Modulus)
			{
				result = v;
			}
			else
			{
				long num = v * v % ExpressionSet.Modulus;
				result = ((v > ExpressionSet.Modulus / 2L) ? (ExpressionSet.Modulus - num) : num);
			}
			return result;
		}

		/// <summary>
		/// Same formula as GetHashCode, but seeded with the stored hash plus 1, so the result
		/// depends on both the group hash and the items.
		/// </summary>
		public int ComputeHash()
		{
			int num = this.hash + 1;
			ItemEnumerator<IOperand> enumerator = this.CreateEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					object current = enumerator.Current;
					num = 31 * num + ((current == null) ? 0 : current.GetHashCode());
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((IDisposable)enumerator).Dispose();
				}
			}
			return num;
		}

		/// <summary>
		/// Appends other's items, flattened, and adds to this hash a doubly scrambled form of
		/// other's hash, offset by 1000000 between the two passes.
		/// </summary>
		public void AddAndHash(IOperandList other)
		{
			using (IEnumerator<IOperand> enumerator = other.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					IOperand current = enumerator.Current;
					this.AddFlattened(current);
				}
			}
			this.hash += (int)this.Scramble(this.Scramble((long)other.GetHash()) + 1000000L);
		}

		public object GetHashObject()
		{
			object result = this.GetHashCode();
			return result;
		}

		public int GetInstanceId()
		{
			int result = this.instanceId;
			return result;
		}
	}
}
