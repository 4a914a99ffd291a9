using System;
using System.Globalization;

namespace GoogleSheets {
	/// <summary>
	/// A node of the formatter library's expressions (expr(expression, values...)): g parses an
	/// expression with the part's Tokenizer (numbers, 'text' and "text" when option 1 is given,
	/// true/false, @n for the n-th value, parentheses, unary - and !, and the operators of
	/// BinaryOperation by their precedence), h evaluates it on the values.
	/// </summary>
	internal abstract class ExpressionNode {
		/// <summary>Flags: 1 text is allowed (the parse option), 2 the operand of LIKE or MATCHES (its value stays text).</summary>
		protected internal int b;

		private readonly int position;

		protected ExpressionNode(int position) { this.position = position; }

		protected internal abstract object Evaluate(string[] args);

		public virtual int GetPrecedence() { return position; }

		/// <summary>Whether text operands may be combined.</summary>
		protected internal bool O() { return (b & 1) != 0; }

		protected internal static bool t(object value) { return value is double || value is int || value is long || value is decimal; }
		protected internal static double K(object value) { return Convert.ToDouble(value, CultureInfo.InvariantCulture); }

		/// <summary>The value of the expression on the values, as text.</summary>
		public string h(string[] values) {
			object result = Evaluate(values);
			return t(result) ? ErrorContext.fa(K(result)) : Convert.ToString(result, CultureInfo.InvariantCulture);
		}

		/// <summary>Parses an expression; throws ParseException with the position (from 1) where it fails.</summary>
		public static ExpressionNode g(string expression, int options) {
			Parser parser = new Parser(new Tokenizer(expression, options), options);
			ExpressionNode node = parser.Parse(0);
			if (parser.token != null) throw new ParseException(parser.tokens.GetPosition(), "Unexpected token.");
			return node;
		}

		private static int Code(string op) {
			switch (op) {
				case "**": return 21;
				case "*": return 31;
				case "/": return 32;
				case "%": return 33;
				case "\\": return 34;
				case "+": return 41;
				case "-": return 42;
				case "<": return 51;
				case "<=": return 52;
				case ">=": return 53;
				case ">": return 54;
				case "==": return 61;
				case "!=": return 62;
				case "=~": return 63;
				case "=#": return 64;
				case "&": return 71;
				case "^": return 81;
				case "|": return 91;
				case "&&": return 101;
				case "||": return 111;
				default: return -1;
			}
		}

		private sealed class Parser {
			internal readonly Tokenizer tokens;
			private readonly int options;
			internal string token;
			private int kind;

			public Parser(Tokenizer tokens, int options) { this.tokens = tokens; this.options = options; Next(); }

			private void Next() { token = tokens.ReadToken(); kind = tokens.GetTokenKind(); if (token != null && token.Length == 0 && kind != 3) token = null; }

			/// <summary>Operators binding tighter than the level (a code's tens) are taken; equal levels group to the left.</summary>
			public ExpressionNode Parse(int level) {
				ExpressionNode left = Primary();
				while (token != null && kind == 1) {
					int code = Code(token);
					if (code < 0) break;
					if (level != 0 && code / 10 >= level) break;
					int at = tokens.GetPosition();
					Next();
					ExpressionNode right = Parse(code / 10);
					left = new BinaryOperation(code, right, left, at);
					left.b = options;
				}
				return left;
			}

			private ExpressionNode Primary() {
				int at = tokens.GetPosition() + 1;
				if (token == null) throw new ParseException(at, "Missing operand.");
				string text = token;
				int textKind = kind;
				Next();
				if (textKind == 1) {
					if (text == "(") {
						ExpressionNode inner = Parse(0);
						if (token != ")") throw new ParseException(tokens.GetPosition() + 1, "Missing ')'.");
						Next();
						return inner;
					}
					if (text == "-" || text == "!") return new Unary(text[0], Primary(), at);
					throw new ParseException(at, "Unexpected operator.");
				}
				ExpressionNode value = new Operand(text, textKind == 3, at);
				value.b = options;
				return value;
			}
		}

		/// <summary>A number, a text, or @n (the n-th value, from 1).</summary>
		private sealed class Operand : ExpressionNode {
			private readonly string text;
			private readonly bool isText;
			public Operand(string text, bool isText, int position) : base(position) {
				this.text = text;
				this.isText = isText;
				double number;
				if (!isText && !text.StartsWith("@") && !double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out number)) throw new ParseException(position, "Unknown operand.");
			}
			protected internal override object Evaluate(string[] args) {
				string value = text;
				if (!isText && text.StartsWith("@")) {
					int index = ErrorContext.ToInt(text.Substring(1), 0);
					if (index < 1 || args == null || index > args.Length) throw new ParameterMissingException("No value for " + text + ".");
					value = args[index - 1];
				} else if (isText) {
					return text;
				}
				double number;
				if ((b & 2) == 0 && double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out number)) return number;
				return value ?? "";
			}
		}

		/// <summary>- (negation) or ! (not) of a number.</summary>
		private sealed class Unary : ExpressionNode {
			private readonly char op;
			private readonly ExpressionNode operand;
			public Unary(char op, ExpressionNode operand, int position) : base(position) { this.op = op; this.operand = operand; }
			protected internal override object Evaluate(string[] args) {
				object value = operand.Evaluate(args);
				if (!t(value)) return "#Error!";
				return op == '-' ? -K(value) : (K(value) > 0d ? 0 : 1);
			}
		}
	}
}
