/*
 * Buffers the whole response text and emits it as a single output row. WriteChars appends each
 * character chunk to a UTF-8 buffer, and the setup hooks do nothing. When writeResponse is true,
 * which nothing in this class changes, Finish outputs the buffer under ResponseKey after trimming
 * any incomplete trailing character.
 */
namespace GoogleSheets
{
	internal class ResponseWriter : OutputWriter
	{
		protected internal Utf8ByteBuffer content = new Utf8ByteBuffer();
		private bool writeResponse = true;
		public ResponseWriter(IRequestContext c)
			: base(c)
		{
		}

		public override void ProcessHeader(string a)
		{
		}

		public override void Initialize(IRequestContext c)
		{
		}

		public override void Attach(object a)
		{
		}

		public override void PostInitialize()
		{
		}

		public override void WriteChars(char[] a, int b, int c)
		{
			content.AppendString(new string(a, b, c));
		}

		public override void Finish()
		{
			if (this.writeResponse)
			{
				this.Request.GetOutputItem().SetIndexed(true);
				this.Request.AddOutput(ResponseKey, this.content.TrimIncompleteCharacter());
				this.Request.PushOutput();
			}
		}

		public static string ResponseKey = "response";
	}
}
