using System;

namespace ODataProvider
{
	/// <summary>
	/// Running one operation from another, under the names the OData operations call: through the
	/// script runtime's context (the operation map of EXEC), as the readable CallWith* members do.
	/// </summary>
	internal partial class CommandArguments
	{
		/// <summary>Runs the operation on the request data; its pushed items go to the caller's receiving method.</summary>
		public void UE(ConnectionCommandBase operation, BuilderState requestData, ScriptSource caller) { this.CallWithCallback(operation, requestData, caller); }

		/// <summary>Runs the operation on the request data; its pushed items are rows of this result.</summary>
		public void LJ(ConnectionCommandBase operation, BuilderState requestData) { this.CallWithInput(operation, requestData); }

		/// <summary>Runs the operation on the request data and gives the items it pushes.</summary>
		public BuilderState[] Ln(ConnectionCommandBase operation, BuilderState requestData)
		{
			BusItemCaller caller = this as BusItemCaller ?? this.Runtime();
			if (caller.GetContext().ScriptStack.Count == 0) caller.GetContext().ScriptStack.Push(operation.GetType().Name);
			return caller.QueryItems(operation, this.Bag(requestData));
		}

		/// <summary>Sets a value the operations called from here share (the page provider, the state store ...).</summary>
		public void Lf(string name, object value) { this.SetContextValue(name, value); }
	}

	internal static partial class ConnectionExtensions2
	{
		/// <summary>GetBoolProperty under the name the OData operations call it.</summary>
		public static bool xy(this SharePointConnection2 connection, string name, bool defaultValue) { return connection.GetBoolProperty(name, defaultValue); }
	}
}
