/*
 * Resolves a name to a System.Type through one method and to an object through another.
 */
using System;

namespace RssDataProvider
{
	internal interface ITypeResolver {
		Type ResolveType(string name);
		object ResolveValue(string name);
	}
}
