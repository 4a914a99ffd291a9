using System;

namespace FacebookConnector
{
    /// <summary>
    /// Resolves a string to a System.Type.
    /// </summary>
    internal interface ITypeResolver
    {
        Type ResolveType(string str);
    }
}
