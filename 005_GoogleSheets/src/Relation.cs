/*
 * Represents a named relation with its type, and renders it as a gContact:relation element or as
 * request fields for ContactEntry.
 */
using System;
namespace GoogleSheets
{
	internal sealed class Relation
	{
		private string name = "";
		private RelationType relationType = RelationType.Spouse;
		public Relation(string name, RelationType relationType)
		{
			this.name = name;
			this.relationType = relationType;
		}
		/// <summary>
		/// An empty name yields an empty string. Custom types write the escaped GetValue as label;
		/// the others write GetLabel unescaped as rel. The name is element text, escaped with
		/// EscapeXml.
		/// </summary>
		public string ToXml()
		{
			string result;
			bool flag = ErrorContext.IsNullOrEmpty(this.name);
			if (flag)
			{
				result = "";
			}
			else
			{
				flag = this.relationType.IsCustom();
				if (flag)
				{
					result = string.Concat(new string[]
					{
						"<gContact:relation label='",
						System.Security.SecurityElement.Escape(this.relationType.GetValue()),
						"'>",
						ErrorContext.EscapeXml(this.name),
						"</gContact:relation>"
					});
				}
				else
				{
					result = string.Concat(new string[]
					{
						"<gContact:relation rel='",
						this.relationType.GetLabel(),
						"'>",
						ErrorContext.EscapeXml(this.name),
						"</gContact:relation>"
					});
				}
			}
			return result;
		}
		public RelationType GetRelationKind()
		{
			RelationType result = this.relationType;
			return result;
		}
		public void WriteFields(IRequestContext context)
		{
			// Hyphens are removed from the value, so 'a-b' gives the key relation_ab#. Custom
			// types send that stripped value as relation_customtype#.
			string b = this.relationType.GetValue().Replace("-", "");
			bool flag = this.relationType.IsCustom();
			if (flag)
			{
				context.AddValue("relation_customtype#", b);
				context.AddValue("relation_custom#", this.name);
			}
			else
			{
				context.AddValue("relation_" + b + "#", this.name);
			}
		}
	}
}
