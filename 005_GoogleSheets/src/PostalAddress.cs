/*
 * Represents a postal address with a formatted form, optional street, postcode, city, region and
 * country parts, a type and a primary flag. It renders as a gd:structuredPostalAddress element or
 * as request fields for ContactEntry.
 */
using System;
namespace GoogleSheets
{
	internal sealed class PostalAddress
	{
		/// <summary>
		/// Typed with EmailAddressType, so addresses share the label and schema values used for
		/// emails.
		/// </summary>
		private EmailAddressType addressType = EmailAddressType.Home;
		private string formattedAddress = "";
		private string street = "";
		private string postcode = "";
		private string city = "";
		private string region = "";
		private string country = "";
		private bool primary = false;
		public PostalAddress(string formattedAddress, string street, string postcode, string city, string region, string country, EmailAddressType addressType, bool primary)
		{
			this.formattedAddress = formattedAddress;
			this.street = street;
			this.postcode = postcode;
			this.city = city;
			this.region = region;
			this.country = country;
			this.addressType = addressType;
			this.primary = primary;
		}
		/// <summary>
		/// Only the formatted address is rendered; the street, postcode, city, region and country
		/// parts appear only in WriteFields. An empty formatted address yields an empty string.
		/// </summary>
		public string ToXml()
		{
			string result;
			bool flag = ErrorContext.IsNullOrEmpty(this.formattedAddress);
			if (flag)
			{
				result = "";
			}
			else
			{
				flag = this.addressType.IsCustom();
				if (flag)
				{
					result = string.Concat(new string[]
					{
						"<gd:structuredPostalAddress label='",
						System.Security.SecurityElement.Escape(this.addressType.GetLabel()),
						"' ",
						this.primary ? "primary='true'" : "",
						"><gd:formattedAddress>",
						ErrorContext.EscapeXml(this.formattedAddress),
						"</gd:formattedAddress></gd:structuredPostalAddress>"
					});
				}
				else
				{
					result = string.Concat(new string[]
					{
						"<gd:structuredPostalAddress rel='",
						this.addressType.GetSchemaValue(),
						"' ",
						this.primary ? "primary='true'" : "",
						"><gd:formattedAddress>",
						ErrorContext.EscapeXml(this.formattedAddress),
						"</gd:formattedAddress></gd:structuredPostalAddress>"
					});
				}
			}
			return result;
		}
		public EmailAddressType GetAddressType()
		{
			EmailAddressType result = this.addressType;
			return result;
		}
		public bool IsPrimary()
		{
			bool result = this.primary;
			return result;
		}
		/// <summary>
		/// Always sends six values, including null or empty parts, since AddAddress passes null for
		/// the structured ones. Custom types use fixed address_custom keys plus a lowercased type
		/// label. A non-custom label 'Work' gives address_work#, address_work_street#,
		/// address_work_postcode#, and so on.
		/// </summary>
		public void WriteFields(IRequestContext context)
		{
			bool flag = this.addressType.IsCustom();
			string text;
			if (flag)
			{
				context.AddValue("address_customtype#", this.addressType.GetLabel().ToLower());
				context.AddValue("address_custom#", this.formattedAddress);
				context.AddValue("address_custom_street#", this.street);
				context.AddValue("address_custom_postcode#", this.postcode);
				context.AddValue("address_custom_city#", this.city);
				context.AddValue("address_custom_region#", this.region);
				context.AddValue("address_custom_country#", this.country);
			}
			else
			{
				text = "address_" + this.addressType.GetLabel().ToLower() + "#";
				context.AddValue(text, this.formattedAddress);
				text = "address_" + this.addressType.GetLabel().ToLower() + "_street#";
				context.AddValue(text, this.street);
				text = "address_" + this.addressType.GetLabel().ToLower() + "_postcode#";
				context.AddValue(text, this.postcode);
				text = "address_" + this.addressType.GetLabel().ToLower() + "_city#";
				context.AddValue(text, this.city);
				text = "address_" + this.addressType.GetLabel().ToLower() + "_region#";
				context.AddValue(text, this.region);
				text = "address_" + this.addressType.GetLabel().ToLower() + "_country#";
				context.AddValue(text, this.country);
			}
		}
	}
}
