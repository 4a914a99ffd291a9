/*
 * Holds a charset name and a collation name plus two sizes, and maps the charset name to a .NET
 * Encoding through CharsetInfo.FindByName, throwing a localized exception when the name is not in
 * that table.
 */
using System.Text;

namespace SshTransport
{
	internal class CharsetSettings
	{
		private string charsetName;

		private string collationName;

		private int size;

		private int columnCount;

		private Encoding encoding;

		public Encoding GetEncoding()
		{
			// Initialize must have set charsetName first; the resolved Encoding is cached after
			// the first success.
			if (encoding == null)
			{
				CharsetInfo defaultCharset = CharsetInfo.FindByName(charsetName);
				if (defaultCharset == null)
				{
					throw LocalizedMessages.CreateException("", "The Charset {0} is not supported", new object[]
					{
						charsetName
					});
				}
				encoding = Encoding.GetEncoding(defaultCharset.GetDotNetEncodingName());
			}
			Encoding result = encoding;
			return result;
		}

		public void Initialize(string charsetname, string collationname, int size, int frienly)
		{
			charsetName = charsetname;
			collationName = collationname;
			this.size = size;
			columnCount = frienly;
		}

		public bool IsCharset(string cs)
		{
			// A null argument yields false without reaching the comparison.
			bool result = cs != null && PathHelpers.EqualsIgnoreCase(cs, charsetName);
			return result;
		}

		public string GetDotNetEncodingName()
		{
			// Unlike GetEncoding, this searches the table on every call.
			CharsetInfo defaultCharset = CharsetInfo.FindByName(charsetName);
			if (defaultCharset == null)
			{
				throw LocalizedMessages.CreateException("", "The Charset {0} is not supported", new object[]
				{
					charsetName
				});
			}
			string result = defaultCharset.GetDotNetEncodingName();
			return result;
		}

		public int GetColumnCount()
		{
			int result = columnCount;
			return result;
		}
	}
}
