/*
 * Represents one phone number with its type and primary flag, and renders it as a gd:phoneNumber
 * element or as request fields for ContactEntry. The number is element text rather than an
 * attribute, so it uses EscapeXml.
 */
using System;
namespace GoogleSheets
{
	internal sealed class PhoneNumber
	{
		private string number = "";
		private bool primary = false;
		private PhoneNumberType phoneType = PhoneNumberType.Mobile;
		public PhoneNumber(string number, PhoneNumberType phoneType, bool primary)
		{
			this.number = number;
			this.phoneType = phoneType;
			this.primary = primary;
		}
		/// <summary>
		/// An empty number yields an empty string. Custom types carry an escaped label attribute;
		/// the others carry a rel attribute from GetSchemaValue, written unescaped.
		/// </summary>
		public string ToXml()
		{
			string result;
			bool flag = ErrorContext.IsNullOrEmpty(this.number);
			if (flag)
			{
				result = "";
			}
			else
			{
				flag = this.phoneType.IsCustom();
				if (flag)
				{
					result = string.Concat(new string[]
					{
						"<gd:phoneNumber label='",
						System.Security.SecurityElement.Escape(this.phoneType.GetLabel()),
						"' ",
						this.primary ? "primary='true'" : "",
						">",
						ErrorContext.EscapeXml(this.number),
						"</gd:phoneNumber>"
					});
				}
				else
				{
					result = string.Concat(new string[]
					{
						"<gd:phoneNumber rel='",
						this.phoneType.GetSchemaValue(),
						"' ",
						this.primary ? "primary='true'" : "",
						">",
						ErrorContext.EscapeXml(this.number),
						"</gd:phoneNumber>"
					});
				}
			}
			return result;
		}
		public PhoneNumberType GetPhoneType()
		{
			PhoneNumberType result = this.phoneType;
			return result;
		}
		public bool IsPrimary()
		{
			bool result = this.primary;
			return result;
		}
		public void WriteFields(IRequestContext context)
		{
			// Maps each known type to its request key; the fax and pager keys lack the
			// phonenumber_ prefix. A type matched by no branch falls through to
			// phonenumber_customtype#.
			string text = "";
			bool flag = this.phoneType == PhoneNumberType.Home;
			if (flag)
			{
				text = "phonenumber_home#";
			}
			else
			{
				flag = this.phoneType == PhoneNumberType.Mobile;
				if (flag)
				{
					text = "phonenumber_mobile#";
				}
				else
				{
					flag = this.phoneType == PhoneNumberType.Work;
					if (flag)
					{
						text = "phonenumber_work#";
					}
					else
					{
						flag = this.phoneType == PhoneNumberType.HomeFax;
						if (flag)
						{
							text = "homefax#";
						}
						else
						{
							flag = this.phoneType == PhoneNumberType.WorkFax;
							if (flag)
							{
								text = "workfax#";
							}
							else
							{
								flag = this.phoneType == PhoneNumberType.Pager;
								if (flag)
								{
									text = "pager#";
								}
								else
								{
									flag = this.phoneType == PhoneNumberType.GoogleVoice;
									if (flag)
									{
										text = "phonenumber_googlevoice#";
									}
									else
									{
										text = "phonenumber_customtype#";
									}
								}
							}
						}
					}
				}
			}
			// GoogleVoice always takes the mapped key, whatever IsCustom reports for it. Any other
			// custom type ignores text and sends its lowercased label and its number as a pair. A
			// non-custom type outside the chain sends its number under phonenumber_customtype#.
			flag = (!this.phoneType.IsCustom() || this.phoneType == PhoneNumberType.GoogleVoice);
			if (flag)
			{
				context.AddValue(text, this.number);
			}
			else
			{
				context.AddValue("phonenumber_customtype#", this.phoneType.GetLabel().ToLower());
				context.AddValue("phonenumber_custom#", this.number);
			}
		}
	}
}
