/*
 * Implements the validate keyword, also spelled assert. The constructor collects the item, attr,
 * code and message attributes and requires item or attr. Validate resolves the item and an
 * optional attribute on it. If the item does not resolve, or an attribute is named and its check
 * fails, it throws a ScriptException. That exception carries the given code or a default one, and
 * the given message or a default one. Execute and WriteTo mirror UnsetKeyword: they bracket the
 * run with context bookkeeping or emit a generated call.
 */
using System;

namespace ODataProvider {

	sealed class ValidateKeyword : KeywordBase {
		internal static KeywordInfo Info;

		static ValidateKeyword() {
			Info = new KeywordInfo("validate", "mirorel:validate", "api:validate", "arc:validate", new string[] {
				"assert"
			});
		}

		protected internal CommentPart Element;
		private string keywordName = null;

		protected internal RawCodeValue ItemValue = null;

		protected internal RawCodeValue AttrValue = null;

		protected internal RawCodeValue CodeValue = null;

		protected internal RawCodeValue MessageValue = null;
		public ValidateKeyword(CommentPart node) {
			this.Element = node;
			keywordName = Info.u(node);
			KeyEnumerator attributes = this.Element.t.m();
			bool o;
			while (attributes.Dn()) {
				ChildNode2 attribute = (ChildNode2)attributes.DS();
				string name = attribute.m();
				string value = attribute.b();
				// Names are lowercased first, so matching ignores case. Item and code must match
				// exactly. Any name starting with "attr" (such as "attribute") sets AttrValue, and
				// names starting with "desc" or "mes" (such as "description" or "message") set the
				// message.
				name = name.ToLower();
				o = !name.Equals("item");
				if (!o) {
					this.ItemValue = new RawCodeValue(value, this.Element);
				} else {
					o = !name.StartsWith("attr");
					if (!o) {
						this.AttrValue = new RawCodeValue(value, this.Element);
					} else {
						o = !name.Equals("code");
						if (!o) {
							CodeValue = new RawCodeValue(value, this.Element);
						} else {
							o = !name.StartsWith("desc") && !name.StartsWith("mes");
							if (!o) {
								this.MessageValue = new RawCodeValue(value, this.Element);
							} else {
								throw new ScriptException(GetKeywordName(), "Unknown attribute " + name + ".", this.Element);
							}
						}
					}
				}
			}
			// Code or message alone is rejected at parse time.
			o = this.AttrValue != null || this.ItemValue != null;
			if (!o) {
				throw new ScriptException(GetKeywordName(), "Attribute 'item' or 'attr' must be specified for " + GetKeywordName() + ".", this.Element);
			}
		}

		public void Execute(ExecutionContext context) {
			context.lC(this.Element.E);
			context.P(this);
			try {
				try {
					Validate(this, context);
				} catch (CompileException ex) {
					context.h(this, ex);
					throw;
				}
			} finally {
				context.X(this);
			}
		}

		public static void Validate(ValidateKeyword keyword, ExecutionContext context) {
			bool valid = true;
			string attribute = "";
			string itemName = "";
			PropertyBag item = null;
			bool o = keyword.ItemValue == null;
			if (!o) {
				itemName = keyword.ItemValue.Y(context);
				item = context.lR(itemName);
			}
			o = keyword.AttrValue == null;
			if (!o) {
				attribute = keyword.AttrValue.Y(context);
				// A dotted attr such as "order.status" sets itemName "order" and attribute
				// "status", overriding any item value. Without a dot and without item, the item
				// comes from context.i().
				int dot = attribute.IndexOf('.');
				o = dot < 0;
				if (!o) {
					itemName = TextHelper.Substring(attribute, 0, dot);
					item = context.lR(itemName);
					attribute = TextHelper.Substring(attribute, dot + 1);
				} else {
					o = !(keyword.ItemValue == null);
					if (!o) {
						item = context.i();
					}
				}
			}
			// Valid starts true and turns false if the item did not resolve.
			o = !valid || item != null;
			if (!o) {
				valid = false;
			}
			// The attribute checks run only when ScriptHelper.h is false for the attribute name.
			// Without attr, the name stays empty. Once they run, item.F(attribute) must be
			// positive and ScriptHelper.h must be false for item.m(attribute).
			o = !valid || ScriptHelper.h(attribute);
			if (!o) {
				o = !valid || item.F(attribute) > 0;
				if (!o) {
					valid = false;
				}
				o = !valid;
				if (!o) {
					valid = !ScriptHelper.h(item.m(attribute));
				}
			}
			o = valid;
			if (!o) {
				// The error code defaults to the keyword name as written, for example
				// "mirorel:validate".
				string code = keyword.GetKeywordName();
				o = keyword.CodeValue != null;
				if (o) {
					code = keyword.CodeValue.Y(context);
				}
				// Default text names the attribute when there is one, otherwise the item: a
				// failing "order.status" gives "The status setting is required.", and item "order"
				// alone gives "The order setting is required."
				string message = "The ";
				o = !ScriptHelper.h(attribute);
				if (!o) {
					message += itemName;
				} else {
					message += attribute;
				}
				message += " setting is required.";
				// A message attribute replaces the whole default text rather than adding to it.
				o = keyword.MessageValue != null;
				if (o) {
					message = keyword.MessageValue.Y(context);
				}
				throw new ScriptException(code, message, keyword.Element);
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
			bool c = this.Element == null;
			if (!c) {
				builder.AppendComment(this.Element).NewLine();
			}
			// Same shape as the unset output, but with five constructor values: name, item, attr,
			// code and message.
			builder.Append("MIRORELValidateKeyWord.Exec(");
			builder.AppendConstructorCall("MIRORELValidateKeyWord", new object[] {
				GetKeywordName(), this.ItemValue, this.AttrValue, CodeValue, this.MessageValue
			}).Append(", ");
			builder.AppendContext().Append(")").EndStatement();
		}
	}
}
