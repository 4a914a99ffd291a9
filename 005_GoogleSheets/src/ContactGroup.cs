/*
 * Holds a contact group's title, links, system flag and extended properties, and renders them as
 * an Atom group entry through ToXml or as request fields through WriteFields. Extended properties
 * are added by AddItem and removed by name through RemoveItem.
 */
using System;
namespace GoogleSheets
{
	internal sealed class ContactGroup : ExtendedPropertyHolder
	{
		private ObjectList items = new ObjectList();
		private string title = "";
		private string selfLink = "";
		private string editLink = "";
		/// <summary>
		/// The links and this flag are sent only by WriteFields; ToXml emits just the title and the
		/// items.
		/// </summary>
		private bool systemGroup = false;
		public void SetTitle(string value)
		{
			this.title = value;
		}
		public string GetTitle()
		{
			string text = this.title;
			return text;
		}
		public bool IsSystemGroup()
		{
			bool result = this.systemGroup;
			return result;
		}
		public void SetSystemGroup(bool value)
		{
			this.systemGroup = value;
		}
		public override void AddItem(string name, string value, ExtendedPropertyType type)
		{
			this.items.Add(new ExtendedProperty(name, value, type));
		}
		/// <summary>
		/// Drops every item whose name matches after lowercasing both sides, by rebuilding the list
		/// so that the survivors keep their order.
		/// </summary>
		public void RemoveItem(string value)
		{
			ObjectList kept = new ObjectList();
			for (int i = 0; i < this.items.Size(); i++)
			{
				ExtendedProperty property = (ExtendedProperty)this.items.Get(i);
				bool flag = !property.GetName().ToLower().Equals(value.ToLower());
				if (flag)
				{
					kept.Add(property);
				}
			}
			this.items.Clear();
			this.items.AddAll(kept);
		}
		public string ToXml()
		{
			TextBuilder builder = new TextBuilder();
			builder.Append("<atom:entry xmlns:atom='http://www.w3.org/2005/Atom' xmlns:gd='http://schemas.google.com/g/2005'>");
			builder.Append("<atom:category scheme='http://schemas.google.com/g/2005#kind' term='http://schemas.google.com/contact/2008#group'/>");
			builder.Append("<atom:title type='text'>" + ErrorContext.EscapeXml(this.title) + "</atom:title>");
			for (int num = 0; num < this.items.Size(); num++)
			{
				builder.Append(((ExtendedProperty)this.items.Get(num)).ToXml());
			}
			builder.Append("</atom:entry>");
			string result = builder.ToString();
			return result;
		}
		public void SetSelfLink(string value)
		{
			this.selfLink = value;
		}
		public string GetSelfLink()
		{
			string result = this.selfLink;
			return result;
		}
		public void SetEditLink(string value)
		{
			this.editLink = value;
		}
		public string GetEditLink()
		{
			string result = this.editLink;
			return result;
		}
		public void WriteFields(IRequestContext context)
		{
			context.AddValue("group", this.GetTitle());
			context.AddValue("selflink", this.GetSelfLink());
			context.AddValue("editlink", this.GetEditLink());
			// String.Concat on a bool yields 'True' or 'False', capitalised as Boolean.ToString
			// gives them.
			context.AddValue("systemgroup", System.String.Concat(this.IsSystemGroup()));
			for (int num = 0; num < this.items.Size(); num++)
			{
				((ExtendedProperty)this.items.Get(num)).WriteProperties(context);
			}
		}
	}
}
