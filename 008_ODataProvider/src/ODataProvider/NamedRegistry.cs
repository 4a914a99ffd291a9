/*
 * Collects items in registration order and keeps each name only once, comparing names
 * case-insensitively, so registering "orders" after "Orders" drops the second item; the dictionary
 * only marks taken names, all mapped to one shared placeholder object.
 */
namespace ODataProvider
{
	using System;
	using System.Collections.Generic;
	
	internal class NamedRegistry<T>
	{
		public void Register(string name, T draft)
		{
			if(!registeredMap.ContainsKey(name)) {
				registeredMap.Add(name, newer_);
				result.Add(draft);
			}
		}
		
		public ValueList<T> GetItems()
		{
			return this.result;
		}
		
		private Dictionary<string, Object> registeredMap = new Dictionary<string, Object>(StringComparer.OrdinalIgnoreCase);
		private ValueList<T> result = new ValueList<T>();
		private static object newer_ = new object();
	}
}
