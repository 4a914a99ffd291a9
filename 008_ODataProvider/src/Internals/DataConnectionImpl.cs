using System;

namespace ODataProvider
{
	/// <summary>
	/// The data connection of the public connection and command: SharePointConnection2 made for the
	/// provider's framework name, whose statements are made by the provider's statement kinds.
	/// </summary>
	internal sealed class DataConnectionImpl : SharePointConnection2
	{
		public DataConnectionImpl(string format) : base(format)
		{
		}

		public override ExecutionTypes CreateProviderInfo()
		{
			return new ExecutionTypes();
		}
	}
}
