using System;

namespace ODataProvider
{
	/// <summary>
	/// Running one operation from another and getting the items it pushes: through the script
	/// runtime's context (the operation map of EXEC), as the other CallWith* members do.
	/// </summary>
	internal partial class CommandArguments
	{
		/// <summary>Runs the operation on the request data and gives the items it pushes.</summary>
		public BuilderState[] CallForItems(ConnectionCommandBase operation, BuilderState requestData)
		{
			BusItemCaller caller = this as BusItemCaller ?? this.Runtime();
			if (caller.GetContext().ScriptStack.Count == 0) caller.GetContext().ScriptStack.Push(operation.GetType().Name);
			return caller.QueryItems(operation, this.Bag(requestData));
		}
	}
}
