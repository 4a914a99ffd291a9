/*
 * Lets SQL objects produce a copy of themselves, returned as Object.
 */
using System;

namespace EvdeFen.Sql
{
    public interface ISqlCloneable
    {
        Object Clone();
    }
}
