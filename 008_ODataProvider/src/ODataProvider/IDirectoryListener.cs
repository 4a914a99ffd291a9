namespace ODataProvider
{
	/// <summary>Receives the groups, roles and users DirectoryClient reads, and its status lines.</summary>
	internal interface IDirectoryListener
	{
		void xt(string description, string id, string name, string extra1, string extra2);
		void J(string description, bool hidden, string id, string name, long permissionMask, string type);
		void U(string email, string id, bool isDomainGroup, bool isSiteAdmin, string loginName, string name, string notes, string sid);
		void IL(int code, string text);
	}
}
