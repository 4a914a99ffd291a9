/*
 * Represents one instant-messaging address with its protocol and primary flag, and renders it as a
 * gd:im element or as request fields for ContactEntry.
 */
using System;
namespace GoogleSheets
{
	internal sealed class InstantMessage
	{
		/// <summary>
		/// Never assigned after construction, so every non-custom IM uses the rel schema value of
		/// EmailAddressType.Other.
		/// </summary>
		private EmailAddressType relType = EmailAddressType.Other;
		private string address = "";
		private ImProtocol protocol = ImProtocol.GoogleTalk;
		private bool primary = false;
		public InstantMessage(string address, ImProtocol protocol, bool primary)
		{
			this.address = address;
			this.protocol = protocol;
			this.primary = primary;
		}
		public string ToXml()
		{
			string result;
			bool flag = ErrorContext.IsNullOrEmpty(this.address);
			if (flag)
			{
				result = "";
			}
			else
			{
				flag = this.protocol.IsCustom();
				if (flag)
				{
					// A custom protocol's escaped label is written twice, as both protocol and
					// label; primary='true' is inserted only when the flag is set.
					result = string.Concat(new string[]
					{
						"<gd:im address='",
						System.Security.SecurityElement.Escape(this.address),
						"' protocol='",
						System.Security.SecurityElement.Escape(this.protocol.GetLabel()),
						"' ",
						this.primary ? "primary='true'" : "",
						" label='",
						System.Security.SecurityElement.Escape(this.protocol.GetLabel()),
						"' />"
					});
				}
				else
				{
					result = string.Concat(new string[]
					{
						"<gd:im address='",
						System.Security.SecurityElement.Escape(this.address),
						"' protocol='",
						this.protocol.GetSchemaValue(),
						"' ",
						this.primary ? "primary='true'" : "",
						" rel='",
						this.relType.GetSchemaValue(),
						"' />"
					});
				}
			}
			return result;
		}
		public ImProtocol GetProtocol()
		{
			ImProtocol result = this.protocol;
			return result;
		}
		public bool IsPrimary()
		{
			bool result = this.primary;
			return result;
		}
		public void WriteFields(IRequestContext context)
		{
			// The key part is the label lowercased with underscores removed; for example,
			// 'Foo_Bar' gives im_foobar#. The primary flag is not sent to the request.
			string b = this.protocol.GetLabel().ToLower().Replace("_", "");
			bool flag = this.protocol.IsCustom();
			if (flag)
			{
				context.AddValue("im_customtype#", this.protocol.GetLabel().ToLower());
				context.AddValue("im_custom#", this.address);
			}
			else
			{
				context.AddValue("im_" + b + "#", this.address);
			}
		}
	}
}
