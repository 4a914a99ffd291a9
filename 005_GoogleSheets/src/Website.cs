/*
 * Represents one website URL with its type and primary flag, and renders it as a gContact:website
 * element or as request fields for ContactEntry. The primary flag is read only by
 * ContactEntry.HasPrimaryWebsite.
 */
using System;
namespace GoogleSheets
{
	internal sealed class Website
	{
		private WebsiteType websiteType;
		private string url = "";
		private bool primary = false;
		public Website(string url, WebsiteType websiteType, bool primary)
		{
			this.url = url;
			this.websiteType = websiteType;
			this.primary = primary;
		}
		/// <summary>
		/// An empty URL yields an empty string. Custom types write the escaped raw label; the
		/// others write GetLabel unescaped as rel. The primary flag is never rendered.
		/// </summary>
		public string ToXml()
		{
			string result;
			bool flag = ErrorContext.IsNullOrEmpty(this.url);
			if (flag)
			{
				result = "";
			}
			else
			{
				flag = this.websiteType.IsCustom();
				if (flag)
				{
					result = string.Concat(new string[]
					{
						"<gContact:website href='",
						System.Security.SecurityElement.Escape(this.url),
						"' label='",
						System.Security.SecurityElement.Escape(this.websiteType.GetRawLabel()),
						"' />"
					});
				}
				else
				{
					result = string.Concat(new string[]
					{
						"<gContact:website href='",
						System.Security.SecurityElement.Escape(this.url),
						"' rel='",
						this.websiteType.GetLabel(),
						"' />"
					});
				}
			}
			return result;
		}
		public WebsiteType GetWebsiteType()
		{
			WebsiteType result = this.websiteType;
			return result;
		}
		public bool IsPrimary()
		{
			bool result = this.primary;
			return result;
		}
		public void WriteFields(IRequestContext context)
		{
			// The key part is the raw label lowercased with hyphens removed, so 'Home-Page' gives
			// website_homepage#. Custom types send the raw label unchanged, not lowercased as in
			// the other sub-records.
			string text = this.websiteType.GetRawLabel().ToLower().Replace("-", "");
			bool flag = this.websiteType.IsCustom();
			if (flag)
			{
				context.AddValue("website_customtype#", this.websiteType.GetRawLabel());
				context.AddValue("website_custom#", this.url);
			}
			else
			{
				context.AddValue("website_" + text + "#", this.url);
			}
		}
	}
}
