/*
 * DbException that carries an integer code, puts the code in brackets in front of the message, and
 * saves and restores the code during serialization under the key "code".
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;
using System.Data.Common;

namespace System.Data.CData.SharePoint {
  [Serializable]
	public class SharePointException : DbException {
		new internal int code;

		public SharePointException(int code, String message) :
			base("[" + code + "] " + message) {
			this.code = code;
		}

		public SharePointException(int code, String message, Exception innerException) :
			base("[" + code + "] " + message, innerException) {
			this.code = code;
		}

		protected SharePointException(SerializationInfo info, StreamingContext ctxt) :
			base(info, ctxt) {
			// Expects the "code" entry that GetObjectData writes.
			code = (int)info.GetValue("code", typeof(int));
		}

		[
			SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)
		]
		override public void GetObjectData(SerializationInfo info, StreamingContext context) {
			info.AddValue("code", code);

			base.GetObjectData(info, context);
		}

	}

}
