namespace FacebookConnector
{
	/// <summary>The base of the part's filter builders (FacebookFilterBuilder keeps its own state).</summary>
	internal abstract class FilterBuilderBase
	{
	}

	/// <summary>What a request hands its rows to: CollectOutput for each entity read, OnBatch for a batch of them.</summary>
	internal interface IOAuthProvider
	{
		void CollectOutput(IRequestContext context);
		void OnBatch(ResultList<IParameterBag> rows);
	}
}

namespace FacebookConnector
{
	/// <summary>Told the first bytes of a fetched file (to tell its media type).</summary>
	internal interface IMediaCallback
	{
		void OnFileHeaderBytes(int chunk, long position, int length, byte[] bytes);
	}

	/// <summary>Describes an upload operation's inputs and outputs.</summary>
	internal interface IMediaDescriber
	{
		string GetDescription();
	}

	/// <summary>A growing byte buffer: mm appends, k gives the bytes.</summary>
	internal sealed class ByteStream
	{
		private readonly System.IO.MemoryStream bytes = new System.IO.MemoryStream();

		public void mm(byte[] data, int offset, int length)
		{
			bytes.Write(data, offset, length);
		}

		public byte[] k()
		{
			return bytes.ToArray();
		}
	}
}

namespace FacebookConnector
{
	/// <summary>A local file to upload: P gives its length; GetDirectorySeparator the path separator.</summary>
	internal sealed class ContentLengthParser
	{
		internal readonly string Path;

		public ContentLengthParser(string path)
		{
			Path = path;
		}

		public int P()
		{
			return (int)new System.IO.FileInfo(Path).Length;
		}

		public static string GetDirectorySeparator()
		{
			return System.IO.Path.DirectorySeparatorChar.ToString();
		}
	}

	/// <summary>Reads a local file: iU fills the buffer with its bytes.</summary>
	internal sealed class BufferedReader
	{
		private readonly ContentLengthParser file;

		public BufferedReader(ContentLengthParser file)
		{
			this.file = file;
		}

		public void iU(byte[] buffer)
		{
			using (System.IO.FileStream stream = System.IO.File.OpenRead(file.Path))
			{
				int read = 0;
				while (read < buffer.Length)
				{
					int n = stream.Read(buffer, read, buffer.Length - read);
					if (n <= 0)
					{
						break;
					}
					read += n;
				}
			}
		}
	}
}
