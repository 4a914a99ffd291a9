namespace ODataProvider
{
	/// <summary>The fault of a request for an entity that is not there (a 404 on an id, or a key-not-found message the table names).</summary>
	internal class ConnectorFaultException : CompileException
	{
		public ConnectorFaultException(string message) : base("KeyNotFound", message) { }
	}
}
