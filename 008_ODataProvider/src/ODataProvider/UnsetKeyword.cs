/*
 * Implements the unset keyword. The constructor reads the item, attr and ns attributes into raw
 * values. Execute wraps Apply with the context's bookkeeping, and WriteTo emits equivalent code
 * for a DefaultCodeBuilder. Apply resolves the target item and applies the ns value to it. It then
 * either calls DJ with the attribute name or checks the item name and passes it to context.O.
 */
using System;

namespace ODataProvider {

	sealed class UnsetKeyword : KeywordBase {
		private RawCodeValue itemValue;
		private RawCodeValue attrValue;
		private RawCodeValue namespaceValue;
		private CommentPart element;
		private string keywordName = null;
		public UnsetKeyword(CommentPart node) {
			this.element = node;
			keywordName = Info.u(node);
			KeyEnumerator attributes = this.element.t.m();
			while (attributes.Dn()) {
				ChildNode2 attribute = (ChildNode2)attributes.DS();
				string name = attribute.m();
				string value = attribute.b();
				// Attribute names are matched by TextHelper.EqualsIgnoreCase; any name other than item, attr or
				// ns fails at parse time rather than at run time.
				bool found = !TextHelper.EqualsIgnoreCase(name, "item");
				if (!found) {
					itemValue = new RawCodeValue(value, this.element);
				} else {
					found = !TextHelper.EqualsIgnoreCase(name, "attr");
					if (!found) {
						attrValue = new RawCodeValue(value, this.element);
					} else {
						found = !TextHelper.EqualsIgnoreCase(name, "ns");
						if (!found) {
							this.namespaceValue = new RawCodeValue(value, this.element);
						} else {
							throw new ScriptException(GetKeywordName(), "Unknown attribute \"" + name + "\".", this.element);
						}
					}
				}
			}
		}

		public void Execute(ExecutionContext context) {
			// P and X bracket the run, and X sits in finally so it runs even on failure; a
			// CompileException is reported to context.h and then rethrown.
			context.lC(this.element.E);
			context.P(this);
			try {
				try {
					Apply(this, context);
				} catch (CompileException ex) {
					context.h(this, ex);
					throw;
				}
			} finally {
				context.X(this);
			}
		}

		public static void Apply(UnsetKeyword keyword, ExecutionContext context) {
			PropertyBag item = null;
			string attribute = null;
			int dot;
			NamespaceDeclaration ns;
			// With no item attribute, the target falls back to context.T().
			bool i = keyword.itemValue == null;
			if (!i) {
				item = context.lR(keyword.itemValue.Y(context));
			} else {
				item = context.T();
			}
			i = keyword.attrValue == null;
			if (!i) {
				attribute = keyword.attrValue.Y(context);
				// A dotted attr overrides the item: "order.status" resolves item "order" and
				// attribute "status". Only the first dot splits the value, so "a.b.c" gives item
				// "a" and attribute "b.c".
				i = (dot = attribute.IndexOf('.')) == -1;
				if (!i) {
					item = context.lR(TextHelper.Substring(attribute, 0, dot));
					attribute = TextHelper.Substring(attribute, dot + 1);
				}
			}
			i = keyword.namespaceValue == null || item == null;
			if (!i) {
				ns = new NamespaceDeclaration(keyword.namespaceValue.Y(context));
				// Namespace removal runs before the null check on item, so it is skipped when item
				// does not resolve.
				item.AE(ns.Q, ns.I);
			}
			i = item == null;
			if (!i) {
				i = attribute == null;
				if (!i) {
					item.DJ(attribute);
				} else {
					// With neither attr nor item given, nothing further happens.
					i = keyword.itemValue == null;
					if (!i) {
						// Names beginning with an underscore, such as "_id", are refused with a
						// ScriptException.
						i = !keyword.itemValue.Y(context).StartsWith("_");
						if (!i) {
							throw new ScriptException(keyword.GetKeywordName(), "You cannot delete an item whose name start with _ :" + keyword.itemValue.Y(context), keyword.element);
						}
						context.O(keyword.itemValue.Y(context));
					}
				}
			}
		}

		public string GetKeywordName() {
			string a = keywordName;
			return a;
		}

		public void WriteTo(CodeBuilder builder) {
			bool c = !(builder is DefaultCodeBuilder);
			if (!c) {
				WriteCode((DefaultCodeBuilder)builder);
			} else {
				builder.NotSupported(GetKeywordName());
			}
		}

		private void WriteCode(DefaultCodeBuilder builder) {
			bool c = this.element == null;
			if (!c) {
				builder.AppendComment(this.element).NewLine();
			}
			// The generated call gets the same four values through a constructor call, with the
			// context as its second argument.
			builder.Append("MIRORELUnsetKeyWord.Exec(");
			builder.AppendConstructorCall("MIRORELUnsetKeyWord", new object[] {
				GetKeywordName(), itemValue, attrValue, this.namespaceValue
			}).Append(", ");
			builder.AppendContext().Append(")").EndStatement();
		}

		/// <summary>
		/// The keyword name and its three prefixed spellings, with no aliases.
		/// </summary>
		internal static KeywordInfo Info = new KeywordInfo("unset", "mirorel:unset", "api:unset", "arc:unset", new string[0]);
	}
}
