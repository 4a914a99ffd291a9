/*
 * Evaluates parsed expressions against string rows, splits expression text into tokens, infers and
 * sizes column types from sample values, caches recent lookups, and buffers bytes for incremental
 * text decoding. BinaryOperation evaluates its two operand nodes and takes a numeric or a text
 * path. Tokenizer hands out one token per ReadToken call and records its kind for GetTokenState;
 * bad operators are reported through ParseException. FieldTypeCache keeps one FieldTypeDetector
 * per column name; Detect only ever clears type flags, so a column's type narrows as values
 * arrive, and GetTypeName reports the first flag still set. All detectors share one static
 * ValueParser guarded by a lock, and Utf8ByteBuffer returns decoded text while holding back an
 * unfinished trailing byte sequence.
 */
namespace RssDataProvider
{
    using System;
    using System.Globalization;
    using System.Text.RegularExpressions;

/// <summary>
/// Combines two operand nodes under one of the integer operator codes below. The same codes are
/// matched in both EvaluateNumbers and EvaluateStrings, so a new operator must be added to the
/// switch for each path it supports.
/// </summary>
internal sealed class BinaryOperation : ExpressionNode
{
    private const int OpPower = 21;
    private const int OpMultiply = 31;
    private const int OpDivide = 32;
    private const int OpModulo = 33;
    private const int OpIntegerDivide = 34;
    private const int OpAdd = 41;
    private const int OpSubtract = 42;
    private const int OpLess = 51;
    private const int OpLessOrEqual = 52;
    private const int OpGreaterOrEqual = 53;
    private const int OpGreater = 54;
    private const int OpEqual = 61;
    private const int OpNotEqual = 62;
    private const int OpLike = 63;
    private const int OpMatches = 64;
    private const int OpBitAnd = 71;
    private const int OpBitXor = 81;
    private const int OpBitOr = 91;
    private const int OpAnd = 101;
    private const int OpOr = 111;

    private int operatorCode;
    private ExpressionNode rightOperand;
    private ExpressionNode leftOperand;
    /// <summary>
    /// The right operand comes before the left in the parameter list, so callers must pass them in
    /// that order.
    /// </summary>
    public BinaryOperation(int operatorCode, ExpressionNode right, ExpressionNode left, int precedence) : base(precedence) 
	{
		rightOperand = right;
		leftOperand = left;
		this.operatorCode = operatorCode;
	}
    /// <summary>
    /// Evaluates the right operand first, then the left. When both results pass ExpressionNode.f,
    /// they are converted with ExpressionNode.j and handled numerically. Otherwise any numeric side
    /// is formatted with JsonText.FromDouble and both go to the text path. For example, with left 2
    /// and right "x", and "x" failing f, OpAdd yields the concatenation of FromDouble(2) and "x".
    /// </summary>
    protected internal override object Evaluate(string[] row)
	{
		if (operatorCode == OpLike || operatorCode == OpMatches)
		{
			// For LIKE and MATCHES, bit 2 is set in W on both operands before they are evaluated,
			// so it is already in place during their Evaluate calls.
			rightOperand.W |= 2;
			leftOperand.W |= 2;
		}
		object rightValue = rightOperand.Evaluate(row);
		object leftValue = leftOperand.Evaluate(row);
		if (ExpressionNode.f(rightValue) && ExpressionNode.f(leftValue))
		{
			return EvaluateNumbers(ExpressionNode.j(rightValue), ExpressionNode.j(leftValue));
		}
		// This check is reached only when at least one side is not numeric; if V does not hold,
		// the error text is returned and the text path is skipped.
		if (!this.V())
		{
			return "#Error!";
		}
		return EvaluateStrings(
			ExpressionNode.f(rightValue) ? JsonText.FromDouble(ExpressionNode.j(rightValue)) : rightValue.ToString(),
			ExpressionNode.f(leftValue) ? JsonText.FromDouble(ExpressionNode.j(leftValue)) : leftValue.ToString());
	}
    /// <summary>
    /// Comparisons return 1 or 0 as ints, and addition returns a concatenated string. Ordering uses
    /// string.CompareTo, which is culture-aware, so "10" &lt; "9" yields 1 because the text is
    /// compared, not the number. Equality uses ordinal string.Equals. Operators with no text case,
    /// such as power or the bitwise ones, fall to the error text.
    /// </summary>
    private object EvaluateStrings(string right, string left)
	{
		switch (operatorCode)
		{
		case OpAdd:
			return left + right;
		case OpLess:
			return left.CompareTo(right) < 0 ? 1 : 0;
		case OpLessOrEqual:
			return left.CompareTo(right) > 0 ? 0 : 1;
		case OpGreaterOrEqual:
			return left.CompareTo(right) < 0 ? 0 : 1;
		case OpGreater:
			return left.CompareTo(right) > 0 ? 1 : 0;
		case OpEqual:
			return left.Equals(right) ? 1 : 0;
		case OpNotEqual:
			return left.Equals(right) ? 0 : 1;
		case OpLike:
			// The left side is the text and the right side is the pattern passed to
			// TextComparer.MatchesLike.
			return TextComparer.MatchesLike(left, right) ? 1 : 0;
		case OpMatches:
			// A new Regex is built from the right side on every call and searched for anywhere in
			// the left side, since Match is unanchored. An invalid pattern throws from the Regex
			// constructor, and nothing here catches it.
			return new Regex(right).Match(left).Success ? 1 : 0;
		case OpAnd:
			try
			{
				// AND and OR first try parsing both sides as booleans. If that throws, any value
				// that is not empty by JsonText.IsNullOrEmpty counts as true.
				return JsonText.ToBoolean(left, false) && JsonText.ToBoolean(right, false) ? 1 : 0;
			}
			catch (Exception)
			{
				return !JsonText.IsNullOrEmpty(left) && !JsonText.IsNullOrEmpty(right) ? 1 : 0;
			}
		case OpOr:
			try
			{
				return JsonText.ToBoolean(left, false) || JsonText.ToBoolean(right, false) ? 1 : 0;
			}
			catch (Exception)
			{
				return !JsonText.IsNullOrEmpty(left) || !JsonText.IsNullOrEmpty(right) ? 1 : 0;
			}
		default:
			return "#Error!";
		}
	}
    /// <summary>
    /// Arithmetic follows double rules, so dividing by zero gives infinity or NaN rather than
    /// throwing. Integer division truncates toward zero: 7 / 2 gives 3 and -7 / 2 gives -3. Bitwise
    /// operators truncate each side to int first, so 5.9 &amp; 3 is 5 &amp; 3 = 1. AND and OR count
    /// only values above zero as true, so -1 counts as false.
    /// </summary>
    private object EvaluateNumbers(double right, double left)
	{
		switch (operatorCode)
		{
		case OpPower:
			return Math.Pow(left, right);
		case OpMultiply:
			return left * right;
		case OpDivide:
			return left / right;
		case OpModulo:
			return left % right;
		case OpIntegerDivide:
			return (int) (left / right);
		case OpAdd:
			return left + right;
		case OpSubtract:
			return left - right;
		case OpLess:
			return left < right ? 1 : 0;
		case OpLessOrEqual:
			return left <= right ? 1 : 0;
		case OpGreaterOrEqual:
			return left >= right ? 1 : 0;
		case OpGreater:
			return left > right ? 1 : 0;
		case OpEqual:
			return left == right ? 1 : 0;
		case OpNotEqual:
			return left == right ? 0 : 1;
		case OpBitAnd:
			return (int) left & (int) right;
		case OpBitXor:
			return (int) left ^ (int) right;
		case OpBitOr:
			return (int) left | (int) right;
		case OpAnd:
			return left > 0d && right > 0d ? 1 : 0;
		case OpOr:
			return left > 0d || right > 0d ? 1 : 0;
		default:
			return "#Error!";
		}
	}
    /// <summary>
    /// Reports the left operand's precedence, not the value passed to this node's constructor.
    /// </summary>
    public override int GetPrecedence()
	{
		return leftOperand.GetPrecedence();
	}
}

/// <summary>
/// Splits expression text into operand, operator and quoted string tokens, one per ReadToken call.
/// The position and the kind of the last token persist between calls, and GetTokenState reads that
/// kind after each call.
/// </summary>
internal sealed class Tokenizer
{
    private const int TokenNone = -1;
    private const int TokenOperator = 1;
    private const int TokenOperand = 2;
    private const int TokenString = 3;

    private const int QuoteNone = 0;
    private const int QuoteSingle = 1;
    private const int QuoteDouble = 2;
    private const int EscapeSingle = 3;
    private const int EscapeDouble = 4;

    /// <summary>
    /// Option bit that turns on quote handling; without it, quote characters are treated as
    /// operator characters.
    /// </summary>
    private const int QuotedStrings = 1;

    private string text;
    private int position;
    private int tokenState;
    
    private int options = 0;
    public Tokenizer(string expression, int options)
	{
		text = JsonText.CheckNull(expression);
		this.position = 0;
		this.tokenState = TokenNone;
		this.options = options;
	}
    public bool HasMoreCharacters()
	{
		return !JsonText.IsNullOrEmpty(text) && this.position < text.Length;
	}
    /// <summary>
    /// Returns null once the text is used up. Whitespace outside quotes is skipped. An operand
    /// stops at the first operator character without consuming it, so that character starts the
    /// next call. For "a&lt;=3", the calls return "a", "&lt;=" and "3". Reaching the end returns
    /// whatever was collected, which is empty if only whitespace remained.
    /// </summary>
    public string ReadToken()
	{
		if (!HasMoreCharacters())
		{
			return null;
		}
		this.tokenState = TokenNone;
		JsonBuilder token = new JsonBuilder();
		int quoteState = QuoteNone;
		for (; this.position < text.Length; this.position++)
		{
			char c = text[this.position];
			if ((this.options & QuotedStrings) != 0)
			{
				// quoteState is local and starts at QuoteNone on every call. A quote therefore
				// opens string mode even in the middle of a token, and the quoted characters join
				// that same token.
				if (quoteState == QuoteNone)
				{
					if (c == '\'')
					{
						quoteState = QuoteSingle;
					}
					else if (c == '"')
					{
						quoteState = QuoteDouble;
					}
					if (quoteState != QuoteNone)
					{
						continue;
					}
				}
				else
				{
					// A backslash is dropped and makes the next character literal, so 'it\'s'
					// yields it's and a doubled backslash yields one backslash. An unterminated
					// quote runs to the end of the text and returns what was collected.
					if (c == '\\' && quoteState != EscapeSingle && quoteState != EscapeDouble)
					{
						quoteState = quoteState == QuoteSingle ? EscapeSingle : EscapeDouble;
					}
					else
					{
						if ((quoteState == QuoteSingle && c == '\'') || (quoteState == QuoteDouble && c == '"'))
						{
							this.position++;
							// The token counts as a string only if nothing else started it; in
							// ab'cd', which yields abcd, the state stays operand.
							if (this.tokenState == TokenNone)
							{
								this.tokenState = TokenString;
							}
							return token.ToString();
						}
						if (quoteState == EscapeSingle)
						{
							quoteState = QuoteSingle;
						}
						if (quoteState == EscapeDouble)
						{
							quoteState = QuoteDouble;
						}
						token.Append(c);
					}
					continue;
				}
			}
			if (char.IsWhiteSpace(c))
			{
				continue;
			}
			if (char.IsDigit(c) || c == '.' || c == '@')
			{
				if (this.tokenState == TokenNone)
				{
					this.tokenState = TokenOperand;
				}
				if (this.tokenState == TokenOperand)
				{
					// A leading decimal point gets a zero in front, so ".5" becomes "0.5".
					if (c == '.' && token.Length() == 0)
					{
						token.Append('0');
					}
					token.Append(c);
				}
				else if (this.tokenState == TokenOperator)
				{
					return token.ToString();
				}
			}
			else if (char.IsLetter(c))
			{
				if (this.tokenState == TokenNone)
				{
					this.tokenState = TokenOperand;
				}
				if (token.Length() > 0)
				{
					token.Append(c);
				}
				else
				{
					// true and false are matched case-insensitively, and only at the start of a
					// token; they return "1" and "0" while the state stays operand.
					if (MatchKeyword("true"))
					{
						return "1";
					}
					if (MatchKeyword("false"))
					{
						return "0";
					}
					token.Append(c);
				}
			}
			else
			{
				if (this.tokenState == TokenNone)
				{
					this.tokenState = TokenOperator;
				}
				if (this.tokenState == TokenOperator)
				{
					token.Append(c);
					switch (c)
					{
					case '*':
						TryAppendNext(token, '*');
						break;
					case '<':
						TryAppendNext(token, '=');
						break;
					case '>':
						TryAppendNext(token, '=');
						break;
					case '=':
						// A bare '=' is rejected. It must be followed by '=', '~' or '#',
						// otherwise a ParseException reports position + 1.
						if (!TryAppendNext(token, '=') && !TryAppendNext(token, '~') && !TryAppendNext(token, '#'))
						{
							throw new ParseException(this.position + 1, "Unknown operator.");
						}
						break;
					case '!':
						TryAppendNext(token, '=');
						break;
					case '&':
						TryAppendNext(token, '&');
						break;
					case '|':
						TryAppendNext(token, '|');
						break;
					}
					// Steps past the operator's last character; TryAppendNext has already moved
					// onto the second character when it matched.
					this.position++;
					return token.ToString();
				}
				if (this.tokenState == TokenOperand)
				{
					return token.ToString();
				}
			}
		}
		return token.ToString();
	}
    public int GetPosition()
	{
		return this.position;
	}
    public int GetTokenState()
	{
		return this.tokenState;
	}
    /// <summary>
    /// Compares the text from the current position, lowercased, against the keyword. On a match,
    /// position moves past the keyword so the next call resumes after it; otherwise position is
    /// left unchanged.
    /// </summary>
    private bool MatchKeyword(string keyword)
	{
		int length = keyword.Length;
		if (text.Length < this.position + length)
		{
			return false;
		}
		if (!StringHelper.Substring(text, this.position, this.position + length).ToLower().Equals(keyword.ToLower()))
		{
			return false;
		}
		this.position += length;
		return true;
	}
    /// <summary>
    /// Looks one character ahead. On a match it appends that character and moves position onto it,
    /// so the caller's single increment then clears both characters.
    /// </summary>
    private bool TryAppendNext(JsonBuilder token, char expected)
	{
		if (this.position + 1 >= text.Length || text[this.position + 1] != expected)
		{
			return false;
		}
		token.Append(expected);
		this.position++;
		return true;
	}
}    

/// <summary>
/// Carries the position in the expression where tokenizing failed; SetPosition lets a caller change
/// it after the exception is created.
/// </summary>
internal class ParseException : Exception 
{
    private int position;
    public ParseException(int position, string message):base(message)
	{
		this.position = position;
	}
    public ParseException(int position, string message, Exception inner):base(message, inner)
	{
		this.position = position;
	}
    public int GetPosition()
	{
		return position;
	}
    public void SetPosition(int position)
	{
		this.position = position;
	}
}

internal class StaticHelpers
{
    /// <summary>
    /// The private constructor is the only member, so no instance can be made from outside the
    /// class.
    /// </summary>
    private StaticHelpers()
	{
	}
}

/// <summary>
/// Keeps keys and values in parallel lists at matching indexes, with the most recently used entry
/// at index 0. Every operation locks on keys, which guards both lists together. The default
/// capacity is 20.
/// </summary>
internal class LruCache<TKey, TValue>
{
    private int capacity;
    private ColumnList<TKey> keys;
    private ColumnList<TValue> values;
    public LruCache() : this(20){}
    public LruCache(int capacity)
	{
		this.capacity = capacity;
		this.keys = new ColumnList<TKey>(capacity);
		values = new ColumnList<TValue>(capacity);
	}
    public bool ContainsKey(TKey key)
	{
		lock (keys)
		{
			return this.keys.Contains(key);
		}
	}
    /// <summary>
    /// A hit moves the entry to the front. A missing key throws FtpException, so callers test
    /// ContainsKey first.
    /// </summary>
    public TValue Get(TKey key)
	{
		lock (keys)
		{
			int index = this.keys.IndexOf(key);
			if (index < 0)
			{
				throw new FtpException("LRUCache", "Invalid key.");
			}
			TValue value = values.Get(index);
			this.keys.RemoveAt(index);
			values.RemoveAt(index);
			this.keys.InsertAt(key, 0);
			values.InsertAt(value, 0);
			return value;
		}
	}
    /// <summary>
    /// An existing key is removed first, so a key is never stored twice and no eviction is needed.
    /// Otherwise, when the cache is full, the last entry is evicted. With capacity 2: put A and put
    /// B give [B, A]; get A gives [A, B]; put C evicts B, leaving [C, A].
    /// </summary>
    public void Put(TKey key, TValue value)
	{
		lock (keys)
		{
			int index = this.keys.IndexOf(key);
			if (index >= 0)
			{
				this.keys.RemoveAt(index);
				values.RemoveAt(index);
			}
			else if (this.keys.Size() == capacity)
			{
				this.keys.RemoveAt(this.keys.Size() - 1);
				values.RemoveAt(values.Size() - 1);
			}
			this.keys.InsertAt(key, 0);
			values.InsertAt(value, 0);
		}
	}
}

/// <summary>
/// Holds one detector per column name and the detection settings applied when a detector is
/// created.
/// </summary>
internal class FieldTypeCache
{
    private ColumnMap<string, FieldTypeDetector> detectors;
    private ItemList<string> columnNames;
    public FieldTypeCache() : this(false) 
	{}
    public FieldTypeCache(bool trackLength) : this(true, true, true, true, true, true, true, trackLength) 
	{}
	private string culture = "";
	private string[] formats = new string[0];
	private bool detectBoolean = true;
	private bool detectCurrency = true;
	private bool detectDate = true;
	private bool detectDateTime = true;
	private bool detectDouble = true;
	private bool detectInteger = true;
	private bool detectLong = true;
	private bool percentAllowed = false;
	private bool trackLength = false;
    public FieldTypeCache(bool detectBoolean, bool detectCurrency, bool detectDate, bool detectDateTime, bool detectDouble, bool detectInteger, bool detectLong, bool trackLength)
	{
		detectors = new ColumnMap<string, FieldTypeDetector>();
		this.columnNames = new ItemList<string>();
		this.detectBoolean = detectBoolean;
		this.detectCurrency = detectCurrency;
		this.detectDate = detectDate;
		this.detectDateTime = detectDateTime;
		this.detectDouble = detectDouble;
		this.detectInteger = detectInteger;
		this.detectLong = detectLong;
		this.trackLength = trackLength;
	}
    /// <summary>
    /// Columns that have never been seen report "unknown"; GetFieldSize reports -1 for them.
    /// </summary>
    public string GetTypeName(string column)
	{
		if (detectors.ContainsKey(column))
		{
			return detectors.Get(column).GetTypeName();
		}
		return "unknown";
	}
    public int GetFieldSize(string column)
	{
		if (detectors.ContainsKey(column))
		{
			return detectors.Get(column).GetSize();
		}
		return -1;
	}
    /// <summary>
    /// The first value for a column creates a detector with this cache's settings and records the
    /// column name. Later values go to the existing detector, which can only narrow the type.
    /// </summary>
    public string Infer(string column, string value)
	{
		if (detectors.ContainsKey(column))
		{
			return detectors.Get(column).Detect(value);
		}
		FieldTypeDetector detector = new FieldTypeDetector(column, detectBoolean, detectCurrency, detectDate, detectDateTime, detectDouble, detectInteger, detectLong, trackLength);
		detector.SetPercentAllowed(percentAllowed);
		if (!JsonText.IsNullOrEmpty(culture))
		{
			detector.SetCulture(culture);
		}
		if (formats.Length > 0)
		{
			detector.SetFormats(formats);
		}
		string type = detector.Detect(value);
		detectors.Put(column, detector);
		// Only Infer adds to columnNames; columns created by SetDeclaredType are not listed here.
		this.columnNames.Add(column);
		return type;
	}
    public void SetDeclaredType(string column, string declaredType)
	{
		if (detectors.ContainsKey(column))
		{
			detectors.Get(column).SetDeclaredType(declaredType);
		}
		else
		{
			// A detector created here uses the single-argument constructor, so it has every
			// detection flag on and ignores this cache's culture, formats and percent setting.
			// Values passed to Infer later can still clear the declared flag, for example turning
			// a declared integer into string.
			FieldTypeDetector detector = new FieldTypeDetector(column);
			detector.SetDeclaredType(declaredType);
			detectors.Put(column, detector);
		}
	}
}

/// <summary>
/// Starts with the type flags chosen in the constructor, and each non-empty value passed to Detect
/// clears the flags it cannot fit. Null or empty values change nothing, so a column of only empty
/// values stays "unknown".
/// </summary>
internal class FieldTypeDetector 
{
	private string name;
	private char decimalSeparator;
	private char groupSeparator;
    public FieldTypeDetector(string name) : this(name, false){}
    public FieldTypeDetector(string name, bool trackLength):this(name, true, true, true, true, true, true, true, trackLength){}
	private bool isBoolean = false;
	private bool isCurrency = false;
	private bool isDate = false;
	private bool isDateTime = false;
	private bool isDouble = false;
	private bool isInteger = false;
	private bool isLong = false;
	private bool isUnknown = true;
	private bool percentAllowed = false;
	private bool trackLength = false;
	private int maxLength = -1;
	/// <summary>
	/// Set only when date or datetime detection is on; DetectDate clears it after its first
	/// successful parse.
	/// </summary>
	private bool checkCommaPrefix = false;
	private char minusSign = '-';
	private char plusSign = '+';
	private char[] dateSeparators = new char[]{'/', '-', ':', ' ', '.'};
	private string culture = CultureInfo.InvariantCulture.ToString();
	private char percentSign = '%';
	private string[] formats = new string[0];
	/// <summary>
	/// Shared by every detector, which is why DetectDate locks on it.
	/// </summary>
	private static ValueParser parser = new ValueParser();
    public FieldTypeDetector(string name, bool isBoolean, bool isCurrency, bool isDate, bool isDateTime, bool isDouble, bool isInteger, bool isLong, bool trackLength)
	{
		this.name = name;
		this.isBoolean = isBoolean;
		this.isCurrency = isCurrency;
		this.isDate = isDate;
		this.isDateTime = isDateTime;
		this.isDouble = isDouble;
		this.isInteger = isInteger;
		this.isLong = isLong;
		this.trackLength = trackLength;
		if (this.isDate || this.isDateTime)
		{
			checkCommaPrefix = true;
		}
		decimalSeparator = Convert.ToChar(CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator);
		this.groupSeparator = Convert.ToChar(CultureInfo.InvariantCulture.NumberFormat.NumberGroupSeparator);
    }
    public void SetPercentAllowed(bool allowed)
	{
		this.percentAllowed = allowed;
	}
    /// <summary>
    /// An empty name falls back to the invariant culture. The separators are re-read from the
    /// chosen culture, and each must be exactly one character for Convert.ToChar. An unknown
    /// culture name throws from GetCultureInfo.
    /// </summary>
    public void SetCulture(string cultureName)
	{
		if (JsonText.IsNullOrEmpty(cultureName))
		{
			culture = CultureInfo.InvariantCulture.ToString();
		}
		else
		{
			culture = cultureName;
		}
		decimalSeparator = Convert.ToChar(CultureInfo.GetCultureInfo(culture).NumberFormat.NumberDecimalSeparator);
		this.groupSeparator = Convert.ToChar(CultureInfo.GetCultureInfo(culture).NumberFormat.NumberGroupSeparator);
	}
    public void SetFormats(string[] formats)
	{
		this.formats = formats;
	}
    /// <summary>
    /// Scans the value once, clearing flags as characters rule types out. It then applies length
    /// limits, and runs date parsing only when no numeric, boolean or currency flag is left. The
    /// result is the current GetTypeName, which reflects every value seen so far.
    /// </summary>
    public string Detect(string value)
	{
		if (!JsonText.IsNullOrEmpty(value))
		{
			// maxLength only grows, and only when trackLength is on; GetSize relies on it.
			if (trackLength && value.Length > maxLength)
			{
				maxLength = value.Length;
			}
			this.isUnknown = false;
			bool hasCurrencySymbol = false;
			bool hasDecimalPoint = false;
			bool hasDigit = false;
			bool hasMantissa = false;
			bool hasExponent = false;
			bool hasExponentDigit = false;
			bool hasExponentSign = false;
			int spaceCount = 0;
			if (value.Equals("+") || value.Equals("-"))
			{
				isInteger = false;
				isLong = false;
				isDouble = false;
				isBoolean = false;
				this.isCurrency = false;
				isDate = false;
				isDateTime = false;
				this.isUnknown = false;
			}
			if (isInteger || isLong || isDouble || isBoolean || this.isCurrency)
			{
				for (int index = 0; index < value.Length; index++)
				{
					char c = value[index];
					// A letter ends every numeric type unless it is the first e or E after a
					// digit, which starts an exponent and marks a decimal point.
					if ((c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z'))
					{
						// A t or f letter keeps boolean only for a one-letter value or for exactly
						// "true" or "false", as matched by StringHelper.EqualsIgnoreCase.
						if (isBoolean)
						{
							if (c == 't' || c == 'T' || c == 'f' || c == 'F')
							{
								if (value.Length > 1 && !StringHelper.EqualsIgnoreCase(value, "true") && !StringHelper.EqualsIgnoreCase(value, "false"))
								{
									isBoolean = false;
								}
							}
							else
							{
								isBoolean = false;
							}
						}
						if (hasMantissa && (c == 'E' || c == 'e') && !hasExponent)
						{
							hasExponent = true;
							hasDecimalPoint = true;
						}
						else
						{
							isInteger = false;
							isLong = false;
							isDouble = false;
							this.isCurrency = false;
							break;
						}
					}
					else
					{
						// Any non-letter character, including a digit, rules out boolean.
						isBoolean = false;
						if (this.isCurrency || isInteger || isLong || isDouble)
						{
							if (c >= '0' && c <= '9')
							{
								hasDigit = true;
								if (!hasMantissa && !hasExponent)
								{
									hasMantissa = true;
								}
								else if (hasExponent && !hasExponentDigit)
								{
									hasExponentDigit = true;
								}
							}
							else if (c == decimalSeparator)
							{
								isInteger = false;
								isLong = false;
								if (hasDecimalPoint)
								{
									this.isCurrency = false;
									isDouble = false;
								}
								else
								{
									hasDecimalPoint = true;
								}
							}
							else if (char.GetUnicodeCategory(c) == UnicodeCategory.CurrencySymbol)
							{
								isInteger = false;
								isLong = false;
								isDouble = false;
								if (hasCurrencySymbol)
								{
									this.isCurrency = false;
								}
								else
								{
									hasCurrencySymbol = true;
									spaceCount = 0;
								}
							}
							else if ((c == minusSign || c == plusSign) && hasExponent && !hasExponentSign && !hasExponentDigit)
							{
								hasExponentSign = true;
							}
							else if (!((c == minusSign || c == plusSign) && index == 0))
							{
								isInteger = false;
								isLong = false;
								if (c != this.groupSeparator)
								{
									isDouble = false;
									if (c == ' ')
									{
										spaceCount++;
									}
									if (hasCurrencySymbol && spaceCount > 1)
									{
										this.isCurrency = false;
									}
									else if (c != ' ' && !(c == percentSign && this.percentAllowed && index != 0 && index == value.Length - 1))
									{
										this.isCurrency = false;
									}
									if (!hasCurrencySymbol && spaceCount > 1 && index == value.Length - 1)
									{
										this.isCurrency = false;
									}
								}
							}
							// Any character past index 11 in this branch rules out integer before
							// the length checks below run.
							if (index > 11)
							{
								isInteger = false;
							}
						}
					}
				}
			}
			// A mantissa followed by an exponent letter with no exponent digit, such as "5e", is
			// not numeric.
			if ((isInteger || isLong || isDouble || this.isCurrency) && hasMantissa && hasExponent && !hasExponentDigit)
			{
				isInteger = false;
				isLong = false;
				isDouble = false;
				this.isCurrency = false;
			}
			// Without a digit, a value such as "$" or "." cannot be any numeric or currency type.
			if (!hasDigit)
			{
				isInteger = false;
				isDouble = false;
				isLong = false;
				this.isCurrency = false;
			}
			if (isInteger)
			{
				// Ten characters are allowed, or eleven with a leading minus sign; at exactly that
				// length int.TryParse decides, so "2147483648" fails and moves on to the long
				// checks.
				int maxDigits = value[0] == minusSign ? 11 : 10;
				if (value.Length == maxDigits)
				{
					int parsedInteger;
					isInteger = int.TryParse(value, out parsedInteger);
				}
				else if (value.Length > maxDigits)
				{
					isInteger = false;
				}
			}
			if (!isInteger)
			{
				if (isLong)
				{
					int maxDigits = value[0] == minusSign ? 20 : 19;
					if (value.Length == maxDigits)
					{
						long parsedLong;
						isLong = long.TryParse(value, out parsedLong);
					}
					else if (value.Length > maxDigits)
					{
						isLong = false;
					}
				}
				if (!isLong)
				{
					if (isDouble)
					{
						// Only values at least this long are parsed; shorter ones keep the double
						// flag on the character scan alone.
						int maxDigits = value[0] == minusSign ? 309 : 308;
						if (value.Length >= maxDigits)
						{
							double parsedDouble;
							isDouble = double.TryParse(value, out parsedDouble);
						}
					}
					else if (isBoolean || this.isCurrency)
					{
						isDate = false;
						isDateTime = false;
					}
					else if (isDate || isDateTime)
					{
						this.DetectDate(value, formats);
					}
				}
			}
		}
		return this.GetTypeName();
	}
    /// <summary>
    /// With formats, tries each one in turn. The first that parses without throwing decides, and a
    /// throw moves on to the next format. Without formats, it uses DateTime.TryParse in the
    /// detector's culture. If nothing parses, both date flags are cleared at the end. A parsed time
    /// other than midnight keeps datetime but clears date, so "2020-01-01 10:30" leaves datetime.
    /// </summary>
    private void DetectDate(string value, string[] dateFormats)
	{
		CultureInfo cultureInfo;
		lock (parser)
		{
			if (dateFormats.Length > 0)
			{
				foreach (string format in dateFormats)
				{
					try
					{
						cultureInfo = !JsonText.IsNullOrEmpty(culture) ? CultureInfo.GetCultureInfo(culture) : CultureInfo.InvariantCulture;
						ValueParser parsed = parser.p(value, format, false, true, true, cultureInfo, true);
						// The first parsed value whose text before a comma passes JsonText.IsNumber
						// clears both date flags. That check runs once per detector, because
						// checkCommaPrefix is then cleared.
						if (checkCommaPrefix)
						{
							if (value.IndexOf(',') > 0 && JsonText.IsNumber(value.Substring(0, value.IndexOf(','))))
							{
								isDate = false;
								isDateTime = false;
							}
							checkCommaPrefix = false;
						}
						if (!(parsed.yv() == 0 && parsed.yg() == 0 && parsed.yD() == 0))
						{
							isDate = false;
						}
						return;
					}
					catch (Exception)
					{
					}
				}
			}
			else
			{
				cultureInfo = !JsonText.IsNullOrEmpty(culture) ? CultureInfo.GetCultureInfo(culture) : CultureInfo.InvariantCulture;
				DateTime parsedDate;
				if (DateTime.TryParse(value, cultureInfo, DateTimeStyles.AssumeLocal, out parsedDate))
				{
					if (!(parsedDate.Hour == 0 && parsedDate.Minute == 0 && parsedDate.Second == 0))
					{
						isDate = false;
					}
					// The same comma-prefix check as the formatted branch, run after the
					// time-of-day test.
					if (checkCommaPrefix)
					{
						if (value.IndexOf(',') > 0 && JsonText.IsNumber(value.Substring(0, value.IndexOf(','))))
						{
							isDate = false;
							isDateTime = false;
						}
						checkCommaPrefix = false;
					}
					return;
				}
			}
		}
		isDate = false;
		isDateTime = false;
	}
    /// <summary>
    /// Priority order matters: a column with "1" and then "2.5" loses integer and long on the
    /// second value and reports double.
    /// </summary>
    public string GetTypeName()
	{
		if (this.isUnknown)
		{
			return "unknown";
		}
		if (isInteger)
		{
			return "integer";
		}
		if (isLong)
		{
			return "long";
		}
		if (isDouble)
		{
			return "double";
		}
		if (this.isCurrency)
		{
			return "currency";
		}
		if (isBoolean)
		{
			return "boolean";
		}
		if (isDate)
		{
			return "date";
		}
		if (isDateTime)
		{
			return "datetime";
		}
		return "string";
	}
    /// <summary>
    /// Clears every flag and sets the one matching the lowercased name. For example, "Int64" sets
    /// long and "string" leaves all flags off, which reports string. An unrecognized name reports
    /// unknown.
    /// </summary>
    public void SetDeclaredType(string declaredType)
	{
		this.isUnknown = false;
		this.isCurrency = false;
		isInteger = false;
		isLong = false;
		isDouble = false;
		isDate = false;
		isDateTime = false;
		isBoolean = false;
		string type = declaredType.ToLower();
		if (!StringHelper.EqualsIgnoreCase(type, "string"))
		{
			if (type.Equals("int") || type.Equals("integer") || type.Equals("int32"))
			{
				isInteger = true;
			}
			else if (type.Equals("long") || type.Equals("int64") || type.Equals("bigint"))
			{
				isLong = true;
			}
			else if (type.Equals("bool") || type.Equals("boolean"))
			{
				isBoolean = true;
			}
			else if (type.Equals("double"))
			{
				isDouble = true;
			}
			else if (type.Equals("datetime") || type.Equals("timestamp"))
			{
				isDateTime = true;
			}
			else if (type.Equals("date"))
			{
				isDate = true;
			}
			else if (type.Equals("currency"))
			{
				this.isCurrency = true;
			}
			else
			{
				this.isUnknown = true;
			}
		}
	}
    public override int GetHashCode()
	{
		return base.GetHashCode();
	}
    /// <summary>
    /// Two detectors compare equal when their column names are equal.
    /// </summary>
    public override bool Equals(object other)
	{
		return ((FieldTypeDetector)other).GetName().Equals(name);
	}
    public string GetName()
	{
		return name;
	}
    /// <summary>
    /// Boolean, date and datetime have fixed sizes that ignore maxLength. Numeric types grow to
    /// maxLength when it is larger. Strings default to 2000 and otherwise round up past the next
    /// thousand: a maxLength of 2500 gives 3000, and 3000 gives 4000.
    /// </summary>
    public int GetSize()
	{
		int size;
		if (isInteger)
		{
			size = 11;
		}
		else if (isLong)
		{
			size = 20;
		}
		else if (isDouble)
		{
			size = 22;
		}
		else if (this.isCurrency)
		{
			size = 38;
		}
		else if (isBoolean)
		{
			return 1;
		}
		else if (isDate)
		{
			return 10;
		}
		else if (isDateTime)
		{
			return 16;
		}
		else
		{
			size = 2000;
		}
		if (maxLength > size)
		{
			return size == 2000 ? (maxLength / 1000 + 1) * 1000 : maxLength;
		}
		return size;
	}
}

/// <summary>
/// Growable byte array in which length counts the valid bytes; the array may be larger than that.
/// </summary>
internal class Utf8ByteBuffer 
{
    public static byte[] EmptyBytes = new byte[0];
    private static byte TwoByteLeadMask = 192;
    private static byte[] LeadByteMasks = new byte[]{192, 224, 240, 248, 252};
    private byte[] buffer;
    private int length;
    private int initialCapacity;
    private string encoding = "utf-8";
    private bool collectOnGrow = false;
    /// <summary>
    /// initialCapacity of -1 marks the default 256-byte buffer, which Clear never reallocates.
    /// </summary>
    public Utf8ByteBuffer()
	{
		buffer = new byte[256];
		initialCapacity = -1;
	}
    public Utf8ByteBuffer(int capacity)
	{
		buffer = new byte[capacity];
		initialCapacity = capacity;
	}
    public Utf8ByteBuffer SetEncoding(string encoding)
	{
		this.encoding = encoding;
		return this;
	}
    /// <summary>
    /// Resets the length. A buffer built with an explicit capacity is also replaced at that size
    /// once it has grown, which releases the larger array.
    /// </summary>
    public void Clear()
	{
		this.length = 0;
		if (initialCapacity != -1 && buffer.Length != initialCapacity)
		{
			buffer = new byte[initialCapacity];
		}
	}
    public Utf8ByteBuffer Append(byte[] bytes)
	{
		return AppendRange(bytes, 0, bytes.Length);
	}
    /// <summary>
    /// end is exclusive, so count is end - start; a null array is ignored.
    /// </summary>
    public Utf8ByteBuffer AppendRange(byte[] bytes, int start, int end)
	{
		if (bytes != null)
		{
			int count = end - start;
			EnsureCapacity(count);
			ArrayUtil.Copy(bytes, start, buffer, this.length, count);
			this.length += count;
		}
		return this;
	}
    public Utf8ByteBuffer AppendByte(byte value)
	{
		EnsureCapacity(1);
		buffer[this.length++] = value;
		return this;
	}
    /// <summary>
    /// Shifts the bytes after end down to start. A range that is empty or outside the valid bytes
    /// is silently ignored.
    /// </summary>
    public Utf8ByteBuffer RemoveRange(int start, int end)
	{
		if (0 <= start && start < end && end <= this.length)
		{
			ArrayUtil.Copy(buffer, end, buffer, start, this.length - end);
			this.length -= end - start;
		}
		return this;
	}
    /// <summary>
    /// Grows to the needed size plus a quarter; appending 1 byte to 256 gives 257 + 64 = 321.
    /// </summary>
    private void EnsureCapacity(int extra)
	{
		int needed = this.length + extra;
		if (buffer.Length < needed)
		{
			byte[] grown = new byte[needed + needed / 4];
			ArrayUtil.Copy(buffer, 0, grown, 0, this.length);
			buffer = grown;
			if (collectOnGrow)
			{
				GC.Collect();
			}
		}
	}
    public byte[] ToArray()
	{
		byte[] result = new byte[this.length];
		ArrayUtil.Copy(buffer, 0, result, 0, this.length);
		return result;
	}
    public int GetLength()
	{
		return this.length;
	}
    /// <summary>
    /// Walks back from the last byte, stopping at a byte with the high bit clear or at the first
    /// byte matching one of the lead masks, tested from the last mask down. The held-back count is
    /// 0 when back equals j, the 1-based index of the matching mask, and back + 1 otherwise. For
    /// example, a final byte matching only the first mask, with back 0, holds back 1 byte.
    /// Everything before the held-back bytes is decoded and removed, and those bytes stay for the
    /// next call.
    /// </summary>
    public string TakeCompleteText()
	{
		if (this.length == 0)
		{
			return "";
		}
		int back = 0;
		int incomplete = 0;
		do
		{
			byte current = buffer[this.length - 1 - back];
			if ((current & 128) == 0)
			{
				break;
			}
			bool isLeadByte = false;
			for (int j = LeadByteMasks.Length; j > 0; j--)
			{
				if ((current & LeadByteMasks[j - 1]) == LeadByteMasks[j - 1])
				{
					incomplete = j - back == 0 ? 0 : back + 1;
					isLeadByte = true;
					break;
				}
			}
			if (isLeadByte)
			{
				break;
			}
		} 
		while (++back < this.length);
		// Always decodes as UTF-8 and ignores the encoding field.
		string text = JsonText.GetString(buffer, 0, this.length - incomplete, "utf-8");
		RemoveRange(0, this.length - incomplete);
		return text;
	}
    /// <summary>
    /// Decodes every valid byte with the configured encoding, without removing any of them.
    /// </summary>
    public string ToText()
	{
		return JsonText.GetString(buffer, 0, this.length, this.encoding);
	}
}


}
