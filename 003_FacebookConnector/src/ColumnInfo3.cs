/*
 * Plain column description with public mutable fields; as a struct it is copied on assignment, so
 * editing a copy leaves the original unchanged.
 */
using System;

namespace FacebookConnector
{
    internal struct ColumnInfo3
    {
        public string Name;
        public string Text;
        public string Source;
        public int Size;
        public Type ValueType;
        public string Alias;
    }
}
