/*
 * Base class for per-row transformations. The two constructor flags answer HasHeader and
 * HasFooter, and both are false by default. HasRows defaults to true, and OnStart, Initialize and
 * OnRow are empty hooks. Subclasses must implement ProcessRow.
 */
using System.Diagnostics.CodeAnalysis;
using EvdeFen.Sql;

namespace GoogleSheets
{
    internal abstract class RowProcessor : IValueWriter
    {
        private bool hasHeader;
        private bool hasFooter;

        public RowProcessor()
            : this(false, false)
        {
        }

        public RowProcessor(bool a, bool b)
        {
            this.hasHeader = a;
            this.hasFooter = b;
        }

        public virtual void OnStart(IRequestContext a)
        {
        }

        public virtual void Initialize(IRequestContext a)
        {
        }

        public virtual void OnRow(Item a)
        {
        }

        public virtual bool HasRows()
        {
            return true;
        }

        public virtual bool HasHeader()
        {
            bool a = this.hasHeader;
            return a;
        }

        public virtual bool HasFooter()
        {
            bool a = this.hasFooter;
            return a;
        }

        public abstract void ProcessRow(Item row);
    }
}
