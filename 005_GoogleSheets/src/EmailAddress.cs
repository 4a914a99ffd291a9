/*
 * Represents one email address with a label type and a primary flag, and renders it as a gd:email
 * element or as request fields for ContactEntry.
 */
using System;
namespace GoogleSheets
{
	internal sealed class EmailAddress
	{
		private bool primary = false;
		private string address = "";
		private EmailAddressType labelType = EmailAddressType.Home;
		public EmailAddress(string address, EmailAddressType labelType, bool primary)
		{
			this.address = address;
			this.primary = primary;
			this.labelType = labelType;
		}
		/// <summary>
		/// An empty address yields an empty string, so ContactEntry adds nothing for it. Custom
		/// types get an escaped label attribute; the others get a rel attribute from
		/// GetSchemaValue, written unescaped. Without the primary flag, a space is left before
		/// '/&gt;'.
		/// </summary>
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
				flag = this.labelType.IsCustom();
				if (flag)
				{
					result = string.Concat(new string[]
					{
						"<gd:email label='",
						System.Security.SecurityElement.Escape(this.labelType.GetLabel()),
						"' address='",
						System.Security.SecurityElement.Escape(this.address),
						"' ",
						this.primary ? "primary='true'" : "",
						"/>"
					});
				}
				else
				{
					result = string.Concat(new string[]
					{
						"<gd:email rel='",
						this.labelType.GetSchemaValue(),
						"' address='",
						System.Security.SecurityElement.Escape(this.address),
						"' ",
						this.primary ? "primary='true'" : "",
						"/>"
					});
				}
			}
			return result;
		}
		public EmailAddressType GetLabelType()
		{
			EmailAddressType result = this.labelType;
			return result;
		}
		public bool IsPrimary()
		{
			bool result = this.primary;
			return result;
		}
		/// <summary>
		/// Unlike ToXml, this does not skip an empty address. A non-custom label 'Work' would give
		/// the key email_work#. A primary address is also sent under primaryemail.
		/// </summary>
		public void WriteFields(IRequestContext context)
		{
			bool flag = this.labelType.IsCustom();
			if (flag)
			{
				context.AddValue("email_customtype#", this.labelType.GetLabel().ToLower());
				context.AddValue("email_custom#", this.address);
			}
			else
			{
				context.AddValue("email_" + this.labelType.GetLabel().ToLower() + "#", this.address);
			}
			flag = this.IsPrimary();
			if (flag)
			{
				context.AddValue("primaryemail", this.address);
			}
		}
	}
}
