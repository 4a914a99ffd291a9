using System;
using System.IO;

namespace ODataProvider
{
	/// <summary> MimeMessage represents a MIME message.</summary>
	internal  sealed class MimeMessage:MimeEntity
	{
		private  PartWriter writer = null;
		private  int currentAction = 0;
		private  int lastAction = 0;
		private  string boundaryPrefix = "boundary";
		private  int maxParts = 100;
		private  bool dontQuoteBoundary = false;
		private  bool includeHeaders = false;
		private  bool allowBlankLineBeforeHeaders = false;
		private  byte[] headerBytes = MimeContext.EmptyBytes;
		private  byte[] sourceData = MimeContext.EmptyBytes;
		private  long totalLength = 0;
		private  int progressOffset = 0;
		private  bool dontFoldHeaders = false;
		private  bool ignoreInvalidQPEncoding = false;
		private  bool leadingNewLine = true;
		private  string tempFilePath = "";
		private  ObjectList2 parts = new ObjectList2();
		private  MimePart rootPart = null;
		private  ByteStream inputStream = null;
		private  ByteStream outputStream = null;
		private  IMimeHost host = null;
		private  bool requireVersionHeader = false;
		private  bool autoJapaneseCharset = false;
		private  bool allowMissingBoundary = false;
		private  bool sanitizeFilename = false;
		private  string alternateCharsetNames = "";
		
		public MimeMessage(object owner, object context) : base(context)
		{
			if (owner is IMimeHost)
			{
				host = (IMimeHost) owner;
			}
			Initialize();
		}
		
		private  void  Initialize()
		{
			writer = new PartWriter(null, new System.Object());
			currentAction = 0;
			lastAction = 0;
			boundaryPrefix = "boundary";
			maxParts = 100;
			dontQuoteBoundary = false;
			includeHeaders = false;
			allowBlankLineBeforeHeaders = false;
			headerBytes = MimeContext.EmptyBytes;
			sourceData = MimeContext.EmptyBytes;
			totalLength = 0;
			progressOffset = 0;
			dontFoldHeaders = false;
			ignoreInvalidQPEncoding = false;
			leadingNewLine = true;
			tempFilePath = "";
			parts = new ObjectList2();
			inputStream = null;
			outputStream = null;
			requireVersionHeader = false;
			autoJapaneseCharset = false;
			allowMissingBoundary = false;
			this.sanitizeFilename = false;
			rootPart = CreatePart();
			return ;
		}
		
		public  void  SetDontFoldHeaders(bool value)
		{
			dontFoldHeaders = value;
			return ;
		}
		
		public  bool  GetDontFoldHeaders()
		{
			return this.dontFoldHeaders;
		}
		
		public  bool  GetAutoJapaneseCharset()
		{
			return this.autoJapaneseCharset;
		}
		public  void  SetAutoJapaneseCharset(bool value)
		{
			autoJapaneseCharset = value;
			return ;
		}
		public  bool  GetAllowMissingBoundary()
		{
			return this.allowMissingBoundary;
		}
		public  void  SetAllowMissingBoundary(bool value)
		{
			allowMissingBoundary = value;
			return ;
		}
		public  bool  GetSanitizeFilename()
		{
			return this.sanitizeFilename;
		}
		public  void  SetSanitizeFilename(bool value)
		{
			this.sanitizeFilename = value;
			return ;
		}
		/// <summary> Gets or sets the value of a named setting.</summary>
		/// <param name="parameter"> The record containing the setting name and, when setting, its value.</param>
		/// <returns> The value of the setting, which may be "".</returns>
		protected internal override string ResolveParameter(IParameterSource parameter)
		{
			if (parameter.r("TempFilePath"))
			{
				if (parameter.m())
				{
					return GetTempFilePath();
				}
				else
				{
					SetTempFilePath(parameter.b());
				}
			}
			else if (parameter.r("MaxParts"))
			{
				if (parameter.m())
				{
					return Convert.ToString(GetMaxParts());
				}
				else
				{
					SetMaxParts(parameter.c());
				}
			}
			else if (parameter.r("IncludeHeaders"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(includeHeaders);
				}
				else
				{
					includeHeaders = parameter.s();
				}
			}
			else if (parameter.r("RequireVersionHeader"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(requireVersionHeader);
				}
				else
				{
					requireVersionHeader = parameter.s();
				}
			}
			else if (parameter.r("DontFoldHeaders"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(GetDontFoldHeaders());
				}
				else
				{
					this.SetDontFoldHeaders(parameter.s());
				}
			}
			else if (parameter.r("FoldHeaders"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(!GetDontFoldHeaders());
				}
				else
				{
					this.SetDontFoldHeaders(!parameter.s());
				}
			}
			else if (parameter.r("DontQuoteBoundary"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(GetDontQuoteBoundary());
				}
				else
				{
					SetDontQuoteBoundary(parameter.s());
				}
			}
			else if (parameter.r("AllowBlankLineBeforeHeaders"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(GetAllowBlankLineBeforeHeaders());
				}
				else
				{
					SetAllowBlankLineBeforeHeaders(parameter.s());
				}
			}
			else if (parameter.r("IgnoreInvalidQPEncoding"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(ignoreInvalidQPEncoding);
				}
				else
				{
					ignoreInvalidQPEncoding = parameter.s();
				}
			}
			else if (parameter.r("AutoJapaneseCharset"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(GetAutoJapaneseCharset());
				}
				else
				{
					this.SetAutoJapaneseCharset(parameter.s());
				}
			}
			else if (parameter.r("AllowMissingBoundary"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(GetAllowMissingBoundary());
				}
				else
				{
					this.SetAllowMissingBoundary(parameter.s());
				}
			}
			else if (parameter.r("SanitizeFilename"))
			{
				if (parameter.m())
				{
					return System.Convert.ToString(GetSanitizeFilename());
				}
				else
				{
					this.SetSanitizeFilename(parameter.s());
				}
			}
			else if (parameter.r("AlternateCharsetNames"))
			{
				if (parameter.m())
				{
					return alternateCharsetNames;
				}
				else
				{
					alternateCharsetNames = parameter.j();
				}
			}
			else if (parameter.r("BodyOffset") && parameter.m())
			{
				return (rootPart != null)?System.Convert.ToString(rootPart.elk):"";
			}
			else
			{
				return base.ResolveParameter(parameter);
			}
			
			return "";
		}
		/// <summary> This method sets the maximum number of parts, dropping any parts beyond it.</summary>
		/// <param name="value"> The maximum number of parts, or -1 for no limit.</param>
		public  void  SetMaxParts(int value)
		{
			maxParts = value;
			// A value of -1 means no limit. Parts beyond a new, lower limit are dropped.
			if (parts.a() > value && value != - 1)
			{
				parts.h(value);
			}
			return ;
		}
		
		/// <summary> This method returns the maximum number of parts.</summary>
		public  int  GetMaxParts()
		{
			return maxParts;
		}
		
		/// <summary> Clears the parts and creates a new root part.</summary>
		public  void  ResetParts()
		{
			parts.Clear();
			rootPart = CreatePart();
			return ;
		}
		
		/// <summary> This method decodes the message held in memory.</summary>
		public  void  SaveAsStream()
		{
			ExecuteAction(2);
			return ;
		}
		
		/// <summary> This method sets the path of a temporary file used during the
		/// decode and encode routines.</summary>
		/// <param name="path"> The path string.
		/// </param>
		public  void  SetTempFilePath(string path)
		{
			tempFilePath = ByteUtils.ToText(path);
			return ;
		}
		
		/// <summary> This method returns the path of a temporary file to be used during the
		/// decode and encode routines.</summary>
		public  string  GetTempFilePath()
		{
			return tempFilePath;
		}
		/// <summary> This method returns the value of the MIME boundary.</summary>
		public  string  GetBoundary()
		{
			return rootPart.Y();
		}
		
		/// <summary> This method sets the value of the MIME boundary.</summary>
		/// <param name="value"> The MIME boundary string.
		/// </param>
		public  void  SetBoundary(string value)
		{
			rootPart.b(value);
			return ;
		}
		
		/// <summary> This method sets the value of the MIME Content Type field.</summary>
		/// <param name="value"> The MIME Content Type string.
		/// </param>
		public  void  SetContentType(string value)
		{
			if (value.Equals(rootPart.u()))
			{
				return ;
			}
			rootPart.m(value);
			return ;
		}
		
		public  void  SetTransferEncoding(string value)
		{
			if (value.Equals(rootPart.W()))
			{
				return ;
			}
			rootPart.qg(value);
			return ;
		}
		
		/// <summary> This method sets the body of the message.</summary>
		/// <param name="value"> The body byte array.
		/// </param>
		public  void  SetBody(byte[] value)
		{
			rootPart.E = (value != null)?value:MimeContext.EmptyBytes;
			return ;
		}
		
		/// <summary> This method returns the value of the content type field.</summary>
		public  string  GetPartContentType()
		{
			return rootPart.nq();
		}
		
		public  void  SetPartEncoding(string value)
		{
			rootPart.qa(value);
			return ;
		}
		
		/// <summary> This method returns whether the boundary is written without quotes.</summary>
		public  bool  GetDontQuoteBoundary()
		{
			return dontQuoteBoundary;
		}
		
		/// <summary> This method sets whether the boundary is written without quotes.</summary>
		/// <param name="value"> The new value of the field.
		/// </param>
		public  void  SetDontQuoteBoundary(bool value)
		{
			dontQuoteBoundary = value;
			return ;
		}
		
		/// <summary> This method returns whether or not to allow a
		/// blank line before headers during a decode.</summary>
		public  bool  GetAllowBlankLineBeforeHeaders()
		{
			return allowBlankLineBeforeHeaders;
		}
		
		public  void  SetAllowBlankLineBeforeHeaders(bool value)
		{
			allowBlankLineBeforeHeaders = value;
			return ;
		}
		
		/// <summary> This method returns the list of parts.</summary>
		public  ObjectList2  GetParts()
		{
			return parts;
		}
		
		/// <summary> Method returns an element of the parts list as a MimePart.</summary>
		/// <param name="index"> the index of the element.
		/// </param>
		public  MimePart  GetPart(int index)
		{
			if (index < 0 || index >= parts.a())
			{
				throw (new DirectoryException(202, "MIMEPart index was outside the bounds of the array."));
			}
			return (MimePart) parts.O(index);
		}
		
		/// <summary> Decodes the body of a part, either into a temporary file or into memory.</summary>
		/// <param name="part"> The part to decode.
		/// </param>
		/// <param name="toFile"> True to write the body to a temporary file.
		/// </param>
		public  void  WritePart(MimePart part, bool toFile)
		{
			ByteStream source = null;
			int available = 0;
			bool closeSource;
			string path;
			int count;
			
			try
			{
				closeSource = true;
				// The body is re-read from the same source the last action parsed. Offsets in elk
				// and n are only valid against that source.
				switch (lastAction)
				{
					
					case 1: 
						try
						{
							if (v.b().Length > 0)
							{
								path = ByteUtils.ToText(sourceData, v.b());
							}
							else
							{
								path = ByteUtils.ToAsciiText(sourceData);
							}
							source = new StreamWrapper(new FileReadStream(path));
						}
						catch (System.IO.IOException)
						{
							throw new DirectoryException(303, "Could not open file \"" + ByteUtils.ToAsciiText(rootPart.E) + "\".");
						}
						break;
					
					case 2: 
						source = new ByteArrayStream(sourceData);
						break;
					
					case 6: 
						source = inputStream;
						try
						{
							available = inputStream.MU();
						}
						catch (System.IO.IOException)
						{
						}
						// A stream supplied by the caller is never closed here.
						closeSource = false;
						break;
					}
				
				// The reader is positioned at the part's body offset and limited to its recorded
				// length.
				writer.t = new LimitedStream(source, part.elk, part.n, closeSource);
				FileProbe temp = null;
				if (toFile)
				{
					try
					{
						temp = FileProbe.a(tempFilePath);
						writer.eqa = new FileWriterStream(new FileWriteStream(temp));
					}
					catch (System.IO.IOException)
					{
						throw new DirectoryException(306, "Could not create temporary file.");
					}
				}
				else
				{
					writer.eqa = new StreamBuffer();
				}
				
				try
				{
					switch (part.G())
					{
						
						case 1: 
							writer.Ps(ignoreInvalidQPEncoding);
							break;
						
						case 2: 
							writer.Nm();
							break;
						
						case 5: 
							writer.NU();
							writer.Np();
							break;
						
						default: 
							
							// Any encoding not handled above is copied through unchanged.
							byte[] buffer = new byte[65536];
							while ((count = writer.t.Read(buffer)) > 0)
							{
								writer.eqa.gI(buffer, 0, count);
							}
							break;
						
					}
				}
				catch (System.IO.IOException)
				{
					throw new DirectoryException(304, "Could not write to file.");
				}
				
				if (toFile)
				{
					part.qH(temp.W());
				}
				else
				{
					part.E = ((StreamBuffer) writer.eqa).ToBytes();
				}
			}
			finally
			{
				if (writer.t != null && 6 != lastAction)
				{
					try
					{
						writer.t.Close();
					}
					catch (System.IO.IOException)
					{
					}
				}
				if (writer.eqa != null)
				{
					try
					{
						writer.eqa.Close();
					}
					catch (System.IO.IOException)
					{
					}
				}
				if (6 == lastAction)
				{
					if (inputStream != null)
					{
						try
						{
							// Rewinds by what remained at the start, returning the stream to where
							// it was before this method was called.
							inputStream.Seek(inputStream.MU() - available);
						}
						catch (System.IO.IOException)
						{
						}
					}
				}
				writer.t = null;
				writer.eqa = null;
			}
			return ;
		}
		
		/// <summary> Method returns the length of a MIME Part.</summary>
		/// <param name="index"> part index.
		/// </param>
		public  int  GetPartLength(int index)
		{
			int result = 0;
			result = GetPart(index).nW();
			return result;
		}
		
		
		/// <summary> This method parses the headers and the parts of a message
		/// from the given stream.</summary>
		/// <param name="source"> The stream to read from.
		/// </param>
		/// <param name="length"> The length of the data in the stream.
		/// </param>
		internal  void  ParseStream(ByteStream source, long length)
		{
			ProgressStream progress;
			BoundaryStream reader;
			// Header parsing stops at the first occurrence of MimeContext.CrLfCrLf, and progress for
			// the whole read is mapped onto the range 0 to 100.
			reader = new BoundaryStream(progress = new ProgressStream(source, length, 0, 100, this, dxf), MimeContext.CrLfCrLf);
			
			// When headerBytes is empty, the headers are read from the stream itself and
			// MimeContext.CrLf is added to the end. When headerBytes has already been filled (for
			// example from the content type), the stream is treated as body only.
			if (headerBytes.Length == 0)
			{
				ByteBuffer2 headerBuffer = new ByteBuffer2();
				headerBuffer.Append(reader.ReadAllBytes());
				headerBuffer.Append(MimeContext.CrLf);
				headerBytes = headerBuffer.ToArray();
			}
			
			ApplyHeaders(rootPart);
			// The version comparison removes parenthesised comments first, so "1.0 (generated)" is
			// accepted. A missing MIME-Version header leaves version empty and throws.
			if (requireVersionHeader)
			{
				ObjectList2 headers = rootPart.nV();
				string version = "";
				for (int index = 0; index < headers.a(); ++index)
				{
					MimeHeader header = (MimeHeader) headers.N(index);
					if (header.l("MIME-Version"))
					{
						version = header.G();
						version = RegexHelper.l(version, "(\\([^\\)]*\\))", "").Trim();
						break;
					}
				}
				
				if (!version.Equals("1.0"))
				{
					throw (new DirectoryException(281, "Unknown MIME Version."));
				}
			}
			// The body offset is taken after the header read, which puts it just past the header
			// terminator.
			rootPart.elk = reader.GetPosition();
			// With no boundary, the whole remainder of the stream becomes a single part. For
			// example, a length of 500 with the body starting at 120 gives a part 380 bytes long.
			if (GetBoundary().Length <= 0)
			{
				rootPart.n = length - rootPart.elk;
				parts.Add((object) rootPart);
			}
			else
			{
				// The preamble is read up to the first "--boundary" that is followed by a
				// delimiter character. Its length leaves out the boundary text and the two dashes.
				reader.SetRequireDelimiter(true);
				reader.SetBoundaryBytes(ByteUtils.ToBytes("--" + GetBoundary()));
				reader.ReadAllText(v);
				rootPart.n = reader.GetPosition() - rootPart.elk - (GetBoundary().Length + 2);
				string boundaryLine = "--" + GetBoundary();
				int boundaryLength = boundaryLine.Length + 2;
				
				// A maxParts of -1 means no limit. Otherwise the loop ends silently once the limit
				// is reached, and any parts after that are never read.
				while (maxParts == - 1 || parts.a() < maxParts)
				{
					
					reader.SetRequireDelimiter(false);
					reader.SetBoundaryBytes(MimeContext.CrLfCrLf);
					byte[] headerData = reader.ReadAllBytes();
					// With the blank-line option on, one empty header block is skipped. The
					// following block is given a MimeContext.CrLf prefix unless it already starts
					// with "--" or MimeContext.CrLf, so that the trimming below treats it like a
					// normal block.
					if (headerData.Length == 0 && GetAllowBlankLineBeforeHeaders())
					{
						headerData = reader.ReadAllBytes();
						if (headerData.Length > 0)
						{
							if (!ByteBuffer2.StartsWith(headerData, ByteUtils.ToBytes("--")))
							{
								if (!ByteBuffer2.StartsWith(headerData, MimeContext.CrLf))
								{
									ByteBuffer2 prefixed = new ByteBuffer2(MimeContext.CrLf);
									prefixed.Append(headerData);
									headerData = prefixed.ToArray();
								}
							}
						}
					}
					
					// A header block that starts with "--" is the tail of the closing
					// "--boundary--" marker, so parsing ends here.
					if (ByteBuffer2.StartsWith(headerData, ByteUtils.ToBytes("--")))
					{
						break;
					}
					
					MimePart childPart = CreateChildPart();
					// The first two bytes are assumed to be the line break that followed the
					// boundary. They are dropped and the terminator is added again, so
					// ApplyHeaders sees a well-formed block.
					if (ByteBuffer2.StartsWith(headerData, MimeContext.CrLf))
					{
						ByteBuffer2 trimmed = new ByteBuffer2();
						trimmed.Append(headerData, 2, headerData.Length - 2);
						trimmed.Append(MimeContext.CrLf);
						headerBytes = trimmed.ToArray();
					}
					else
					{
						headerBytes = MimeContext.EmptyBytes;
					}
					ApplyHeaders(childPart);
					childPart.elk = reader.GetPosition();
					
					reader.SetRequireDelimiter(true);
					// Each part body runs until the next "--boundary" that is followed by a
					// delimiter character.
					reader.SetBoundaryBytes(ByteUtils.ToBytes(boundaryLine));
					if (!reader.DrainStream())
					{
						// When the stream ends without another boundary, the part is either kept
						// as-is, taking everything up to the end of the stream, or the parse fails
						// with error 282.
						if (GetAllowMissingBoundary())
						{
							childPart.n = reader.GetPosition() - childPart.elk;
							AddPart(childPart);
							break;
						}
						else
						{
							throw (new DirectoryException(282, "No MIME-boundary found."));
						}
					}
					// The boundary line and its two-byte line break are subtracted. For boundary
					// "abc", "--abc" is 5 characters, so 7 bytes are removed from the measured
					// length.
					childPart.n = reader.GetPosition() - childPart.elk - boundaryLength;
					AddPart(childPart);
				}
			}
			
			try
			{
				// Rewinds the source by everything the BoundaryStream pulled from it, so a
				// caller-owned stream is left at its starting position.
				source.Seek(- reader.GetTotalRead());
			}
			catch (System.IO.IOException ex)
			{
				throw (new DirectoryException(ex));
			}
		}
		
		
		/// <summary> overridable method used to return a instance of MimePart.
		/// This method was created to support substitution of
		/// MimePart with a descendant class.</summary>
		protected internal  MimePart  CreatePart()
		{
			return new MimePart(false, this);
		}
		
		/// <summary>overridable method used to return a instance of MimePart.
		/// This method was created to support substitution of
		/// MimePart with a descendant class.</summary>
		protected internal  MimePart  CreateChildPart()
		{
			return new MimePart(false, this);
		}
		
		
		/// <summary> This method returns a block starting an encoded mime part.</summary>
		/// <param name="part"> The part to be attached to the block.</param>
		/// <returns> A string containing the block's mime headers.</returns>
		private  string  BuildHeaderBlock(MimePart part)
		{
			TextBuffer text;
			ObjectList2 headers, rootHeaders;
			int index;
			MimeHeader header;
			string name, result;
			if ((System.Object) part == (System.Object) rootPart)
			{
				// A random boundary is generated only when none is set, and it is kept on the root
				// for later calls.
				if (GetBoundary().Length == 0)
				{
					SetBoundary(boundaryPrefix + ByteUtils.ToText(ByteUtils.HexDigest(1, ByteUtils.ToDecimalBytes(random.Next()))));
				}
			}
			
			if ((System.Object) part == (System.Object) rootPart && part.u().Equals(""))
			{
				part.m("multipart/mixed");
			}
			
			text = new TextBuffer();
			headers = part.nV();
			if ((System.Object) part == (System.Object) rootPart)
			{
				rootHeaders = part.nV();
				if (!HeaderUtil.r(rootHeaders, "MIME-Version"))
				{
					rootHeaders.h((System.Object) new MimeHeader("MIME-Version", "1.0"), 0);
				}
			}
			
			for (index = 0; index < headers.a(); index += 1)
			{
				header = (MimeHeader) headers.N(index);
				name = header.s() + ": ";
				// Headers are folded at 70 columns. With folding turned off, int.MaxValue is
				// passed, which in effect gives no line limit.
				if (!dontFoldHeaders)
				{
					text.Append(v.O(name, header.G(), 70));
				}
				else
				{
					text.Append(v.O(name, header.G(), 0x7fffffff));
				}
				text.Append("\r\n");
			}
			
			result = text.GetText();
			return result;
		}
		
		
		/// <summary> This method parses the pending header bytes and applies them to a part.</summary>
		/// <param name="part"> The part to modify.</param>
		private  void  ApplyHeaders(MimePart part)
		{
			string text = v.l(this.headerBytes);
			
			ObjectList2 headers = new ObjectList2();
			HeaderUtil.l(headers, text);
			
			for (int index = 0; index < headers.a(); index++)
			{
				MimeHeader header = (MimeHeader) headers.N(index);
				header.Y(this.v.u(header.G()));
			}
			// Header notifications carry the index of the part being parsed. At this point that
			// part has not been added yet, so the index is the list count. The root part
			// uses -1.
			int partIndex = parts.a();
			
			
			if ((System.Object) part == (System.Object) rootPart)
			{
				partIndex = - 1;
			}
			
			for (int index = 0; index < headers.a(); index++)
			{
				MimeHeader header = (MimeHeader) headers.N(index);
				NotifyHeader(partIndex, header.s(), ByteUtils.ToBytes(header.G()));
			}
			
			
			part.q(headers, true, (System.Object) part == (System.Object) rootPart);
			
			// alternateCharsetNames is a list of "from:to" entries separated by ";". A matching
			// charset, compared without regard to case, is replaced with the text after the colon.
			if (alternateCharsetNames.Length > 0 && part.elf.Length > 0 && alternateCharsetNames.ToLower().Contains(part.elf.ToLower() + ":"))
			{
				String[] entries = ByteUtils.Split(alternateCharsetNames, ";", true);
				for (int index = 0; index < entries.Length; index++)
				{
					if (entries[index].ToLower().StartsWith(part.elf.ToLower() + ":"))
					{
						part.elf = entries[index].Substring(part.elf.Length + 1);
					}
				}
			}
			return ;
		}
		
		/// <summary> Write a part to the stream.</summary>
		/// <param name="target"> The stream to write to.
		/// </param>
		/// <param name="index"> index of MIME part.
		/// </param>
		private  void  WritePartAt(ByteStream target, int index)
		{
			WritePartData(target, GetPart(index));
		}
		
		
		
		
		/// <summary> Write the body of a part to the stream.</summary>
		/// <param name="target"> The stream to write to.
		/// </param>
		/// <param name="part"> part to write.
		/// </param>
		private  void  WritePartData(ByteStream target, MimePart part)
		{
			ByteStream source;
			int size, share, count;
			byte[] buffer;
			
			try
			{
				if (part.Ma() != null)
				{
					source = part.Ma();
				}
				else if (part.nh().Length > 0)
				{
					try
					{
						source = new StreamWrapper(new FileReadStream(part.nh()));
					}
					catch (System.IO.IOException)
					{
						throw new DirectoryException(4, "Could not open file \"" + part.nh() + "\" for read.");
					}
				}
				else
				{
					source = new ByteArrayStream(part.E);
				}
				
				
				size = part.nW();
				// This part's share of the overall progress range is proportional to its size. For
				// example, a size of 250 with totalLength 1001 gives 24 percent.
				share = (int) ((size * 100L) / totalLength);
				writer.t = new ProgressStream(source, size, progressOffset, progressOffset + share, this, dxf);
				writer.eqa = target;
				progressOffset += share;
				try
				{
					switch (part.G())
					{
						
						case 1: 
							writer.Nr();
							break;
						
						case 2: 
							writer.Nc();
							break;
						
						default: 
							
							buffer = new byte[20000];
							while ((count = writer.t.Read(buffer)) > 0)
							{
								writer.eqa.gI(buffer, 0, count);
							}
							break;
						
					}
				}
				catch (System.IO.IOException)
				{
					throw new DirectoryException(304, "Could not write to file.");
				}
			}
			finally
			{
				if (writer.t != null)
				{
					try
					{
						writer.t.Close();
					}
					catch (System.IO.IOException)
					{
					}
				}
				writer.t = null;
				writer.eqa = null;
			}
		}
		
		/// <summary> Writes a whole buffer.</summary>
		/// <param name="target"> stream to write to.
		/// </param>
		/// <param name="data"> buffer to write from.
		/// </param>
		private static void  WriteBytes(ByteStream target, byte[] data)
		{
			WriteRange(target, data, 0, data.Length);
		}
		
		/// <summary> Writes part of a buffer.</summary>
		/// <param name="target"> stream to write to.
		/// </param>
		/// <param name="data"> buffer
		/// </param>
		/// <param name="offset"> starting index of buffer
		/// </param>
		/// <param name="count"> length to write
		/// </param>
		private static void  WriteRange(ByteStream target, byte[] data, int offset, int count)
		{
			try
			{
				target.gI(data, offset, count);
			}
			catch (System.Exception ex)
			{
				throw new DirectoryException(ex, 304, "Could not write to file.");
			}
		}
		
		
		/// <summary> Encode the current mime parts to a stream.</summary>
		/// <param name="target"> The stream to write to.
		/// </param>
		private  void  Encode(ByteStream target)
		{
			string headers = BuildHeaderBlock(rootPart);
			byte[] boundaryLine;
			int index, partIndex;
			MimePart part;
			
			if (includeHeaders)
			{
				WriteBytes(target, ByteUtils.ToBytes(headers));
			}
			if (parts.a() > 0)
			{
				// Output layout is: optional headers, then "--boundary", then for each part a line
				// break, its headers, a blank line, the body, a line break and "--boundary", and
				// finally "--" with a line break.
				if (leadingNewLine)
				{
					WriteBytes(target, MimeContext.CrLf);
				}
				boundaryLine = ByteUtils.ToBytes("--" + GetBoundary());
				WriteBytes(target, boundaryLine);
				progressOffset = 0;
				// totalLength starts at 1 so the division by totalLength in WritePartData can
				// never divide by zero when all parts are empty.
				totalLength = 1;
				for (index = 0; index < parts.a(); index++)
				{
					totalLength += GetPartLength(index);
				}
				
				for (partIndex = 0; partIndex < parts.a(); partIndex++)
				{
					part = GetPart(partIndex);
					WriteBytes(target, MimeContext.CrLf);
					WriteBytes(target, ByteUtils.ToBytes(BuildHeaderBlock(part)));
					WriteBytes(target, MimeContext.CrLf);
					WritePartAt(target, partIndex);
					WriteBytes(target, MimeContext.CrLf);
					WriteBytes(target, boundaryLine);
				}
				WriteBytes(target, ByteUtils.ToBytes("--\r\n"));
			}
		}
		
		/// <summary> This method performs the specified action.</summary>
		/// <param name="action"> A constant integer specifying the action.
		/// </param>
		public  void  ExecuteAction(int action)
		{
			PerformAction(action);
		}
		
		
		
		/// <summary> This method performs the specified action.</summary>
		/// <param name="action"> A constant integer specifying the action.
		/// </param>
		private  void  PerformAction(int action)
		{
			ByteStream input, output;
			String path;
			// Only one action may run at a time. The busy check and the claim are made under a
			// single lock.
			lock (dxf)
			{
				if (currentAction != 0)
				{
					throw (new DirectoryException(284, "Busy performing current action."));
				}
				currentAction = action;
			}
			input = null;
			output = null;
			try
			{
				switch (action)
				{
					
					case 1: 
						sourceData = rootPart.E;
						if (v.b().Length > 0)
						{
							headerBytes = ByteUtils.ToBytes(this.GetPartContentType(), v.b());
							path = ByteUtils.ToText(sourceData, v.b());
						}
						else
						{
							headerBytes = ByteUtils.ToBytes(this.GetPartContentType());
							path = ByteUtils.ToAsciiText(sourceData);
						}
						input = new StreamWrapper(new FileReadStream(path));
						// The source bytes are saved before ResetParts replaces the root, and then
						// put back on the new root so that later WritePart calls can re-read them.
						ResetParts();
						rootPart.E = sourceData;
						ParseStream(input, new FileProbe(path).q());
						break;
					
					case 2: 
						sourceData = rootPart.E;
						if (v.b().Length > 0)
						{
							headerBytes = ByteUtils.ToBytes(this.GetPartContentType(), v.b());
						}
						else
						{
							headerBytes = ByteUtils.ToBytes(this.GetPartContentType());
						}
						input = new ByteArrayStream(rootPart.E);
						ResetParts();
						rootPart.E = sourceData;
						ParseStream(input, sourceData.Length);
						break;
					
					case 6: 
						sourceData = rootPart.E;
						if (v.b().Length > 0)
						{
							headerBytes = ByteUtils.ToBytes(this.GetPartContentType(), v.b());
						}
						else
						{
							headerBytes = ByteUtils.ToBytes(this.GetPartContentType());
						}
						input = inputStream;
						ResetParts();
						rootPart.E = sourceData;
						ParseStream(input, inputStream.MU());
						break;
					
					case 3: 
						output = new FileWriterStream(new FileWriteStream(ByteUtils.ToAsciiText(rootPart.E)));
						Encode(output);
						break;
					
					case 4: 
						output = new StreamBuffer();
						Encode(output);
						rootPart.E = ((StreamBuffer) output).ToBytes();
						break;
					
					case 7: 
						output = outputStream;
						Encode(output);
						break;
					
					case 5: 
						ResetParts();
						break;
					
				}
			}
			catch (System.IO.IOException)
			{
				throw new DirectoryException(303, "Could not open file.");
			}
			finally
			{
				// The input stream is closed only when this method opened it. For action 6 the
				// stream belongs to the caller.
				if (input != null && 6 != action)
				{
					try
					{
						input.Close();
					}
					catch (System.IO.IOException)
					{
					}
				}
				if (output != null)
				{
					try
					{
						output.Close();
					}
					catch (System.IO.IOException)
					{
					}
				}
				input = null;
				output = null;
				// WritePart uses lastAction to pick its source, so this value is recorded even
				// when the action failed.
				lastAction = action;
				currentAction = 0;
			}
			return ;
		}
		
		/// <summary> This method passes a decoded header to the host.</summary>
		/// <param name="partIndex"> The index of the part being decoded, or -1 for the message.
		/// </param>
		/// <param name="name"> The header name.
		/// </param>
		/// <param name="value"> The header value.
		/// </param>
		public  void  NotifyHeader(int partIndex, System.String name, byte[] value)
		{
			if (host != null)
			{
				host.gt(partIndex, name, value);
			}
			return ;
		}
		
		
		/// <summary> This method passes the progress to the host.</summary>
		/// <param name="percent"> the progress value.
		/// </param>
		public  void  NotifyProgress(int percent)
		{
			if (host != null)
			{
				host.oz(percent);
			}
			return ;
		}
		
		/// <summary> This method adds a part to the list of parts that are encoded
		/// in the next call to encode mime parts.</summary>
		public  void  AddPart(MimePart part)
		{
			parts.Add(part);
			return ;
		}
		
		private static System.Random random = new System.Random();
	}
}
