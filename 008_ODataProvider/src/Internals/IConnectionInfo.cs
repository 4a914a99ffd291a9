using System;

namespace ODataProvider
{
	/// <summary>
	/// The data connection as information about itself (SharePointConnection2 takes this role; none of its members is called yet).
	/// </summary>
	internal interface IConnectionInfo
	{
	}
}
