/*
 * Asks the SharePoint Permissions SOAP service for the permissions on one object and passes each
 * entry to the owner when it implements IPermissionCallback. GetPermissionCollection reads the
 * member id, login, mask and two member flags for each entry, and ForwardPermission hands them on.
 */
using System.Security.Cryptography;

using ODataProvider;

namespace ODataProvider
{
	internal sealed class PermissionsClient : SharePointSoapClient
	{
		private IPermissionCallback callbackTarget = null;
		public PermissionsClient(object owner, object context) : base(owner, context)
		{
			if (owner is IPermissionCallback)
			{
				callbackTarget = (IPermissionCallback) owner;
			}
			try
			{
				this.GetCurrentNodeName();
			}
			catch (DirectoryException)
			{
			}
		}
		public void GetCurrentNodeName()
		{
		}
		public void GetPermissionCollection(string objectName, string objectType)
		{
			ByteBuffer resultPath = new ByteBuffer();
			ByteBuffer path = new ByteBuffer();
			ByteBuffer memberId = new ByteBuffer();
			ByteBuffer login = new ByteBuffer();
			RestoreSession();
			BuildSoapRequest("GetPermissionCollection", "directory/", resultPath);
			this.AddEscapedParameter("objectName", objectName);
			this.AddEscapedParameter("objectType", objectType);
			ExecuteMethod(PermissionsService.l());
			path.O(resultPath.l());
			path.K("/GetPermissionCollection/Permissions");
			((SoapClientMessage) this).SelectNode(path.l());
			int count = ((SoapClientMessage) this).GetItemCount();
			// Entries are selected by 1-based index. When UserLogin is empty, GroupName is used
			// instead, so group entries still carry a name.
			for (int i = 0; i < count; i++)
			{
				memberId.X();
				login.X();
				path.O(resultPath.l());
				path.K("/GetPermissionCollection/Permissions/[");
				path.P(i + 1);
				path.K("]");
				((SoapClientMessage) this).SelectNode(path.l());
				memberId.K(GetResultString("MemberID"));
				login.K(GetResultString("UserLogin"));
				int mask = GetIntResult("Mask");
				bool memberIsUser = GetBooleanResult("MemberIsUser");
				bool memberGlobal = GetBooleanResult("MemberGlobal");
				if (login.b() == 0)
				{
					login.K(GetResultString("GroupName"));
				}
				ForwardPermission(memberId.l(), mask, memberIsUser, memberGlobal, login.l());
			}
			qq();
		}
		/// <summary>
		/// Does nothing when the owner does not implement IPermissionCallback.
		/// </summary>
		public void ForwardPermission(string aa, int ab, bool ac, bool ad, string ae)
		{
			if (callbackTarget != null)
			{
				callbackTarget.xk(aa, ab, ac, ad, ae);
			}
		}
		public override void OnStringValue(int aa, string ab)
		{
			if (callbackTarget != null)
			{
				callbackTarget.IQ(aa, ab);
			}
		}
		/// <summary>
		/// Adds no settings of its own; every name goes to the base class.
		/// </summary>
		protected internal override string ResolveAttribute(ODataProvider.IParameterSource aa)
		{
			return base.ResolveAttribute(aa);
		}
	}
}
