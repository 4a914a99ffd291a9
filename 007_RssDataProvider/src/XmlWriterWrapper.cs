/*
 * Wraps an XmlStreamWriter and turns each XmlWriterException into an XmlOperationException, so
 * callers see one exception type. The constructors chain to the three-argument form, which sets
 * CRLF line endings, tab indentation and an empty output path. SetStream binds the output stream;
 * XmlHandles calls it right after construction. ReportStatus forwards warnings to the log source
 * when one was given.
 */
using System.IO;
using System;

namespace RssDataProvider
{
	internal class XmlWriterWrapper : ErrorSink, IDisposable
	{
		public XmlWriterWrapper() : this(null)
		{
		}

		public XmlWriterWrapper(XmlWriterSource log) : this(log, null)
		{
		}

		private XmlStreamWriter writer = null;
		private XmlWriterSource logSource = null;

		public XmlWriterWrapper(XmlWriterSource log, object messagingEvents)
		{
			logSource = log;
			try
			{
				// Without messagingEvents, this wrapper also receives the writer's events. A
				// construction failure is swallowed and leaves writer null.
				writer = new XmlStreamWriter(this, messagingEvents == null ? this : messagingEvents);
				writer.SetNewLine("\r\n");
				writer.SetIndentString("\t");
				writer.SetOutputPath("");
			}
			catch (XmlWriterException)
			{
				// ignore
			}
		}

		/// <summary>
		/// Sets writer to null after disposing it, so a second call does nothing.
		/// </summary>
		public void Dispose()
		{
			bool tempBool;

			tempBool = writer != null;
			if (tempBool)
			{
				writer.Dispose();
				writer = null;
			}
		}

		/// <summary>
		/// Delegates to CloseAllElements rather than a plain flush.
		/// </summary>
		public void Flush()
		{
			try
			{
				writer.CloseAllElements();
			} catch (XmlWriterException e)
			{
				throw new XmlOperationException(e);
			}
		}

		public void EndElement()
		{
			try
			{
				writer.WriteEndElement();
			} catch (XmlWriterException e)
			{
				throw new XmlOperationException(e);
			}
		}

		public void SetStream(Stream stream)
		{
			try
			{
				writer.SetBaseStream((OutputStream) stream);
			} catch (XmlWriterException ex)
			{
				throw new XmlOperationException(ex);
			}
		}

		public void WriteElement(string name, string ns)
		{
			try
			{
				writer.WriteStartElement(name, ns);
			} catch (XmlWriterException e)
			{
				throw new XmlOperationException(e);
			}
		}

		public void WriteAttribute(string name, string ns, string value)
		{
			try
			{
				writer.WriteAttributeString(name, ns, value);
			} catch (XmlWriterException e)
			{
				throw new XmlOperationException(e);
			}
		}

		/// <summary>
		/// Each write method calls the stream writer method shown in its body: WriteComment calls
		/// WriteCData, WriteRaw calls WriteComment, WriteText calls WriteRaw, and
		/// WriteQualifiedAttribute calls WriteElementString.
		/// </summary>
		public void WriteComment(string text)
		{
			try
			{
				writer.WriteCData(text);
			} catch (XmlWriterException e)
			{
				throw new XmlOperationException(e);
			}
		}

		public void WriteRaw(string text)
		{
			try
			{
				writer.WriteComment(text);
			} catch (XmlWriterException e)
			{
				throw new XmlOperationException(e);
			}
		}

		public void WriteQualifiedAttribute(string name, string ns, string value)
		{
			try
			{
				writer.WriteElementString(name, ns, value);
			} catch (XmlWriterException e)
			{
				throw new XmlOperationException(e);
			}
		}

		public void WriteText(string command)
		{
			try
			{
				writer.WriteRaw(command);
			} catch (XmlWriterException e)
			{
				throw new XmlOperationException(e);
			}
		}

		public void WriteEvdeFen(string value)
		{
			try
			{
				writer.WriteString(value);
			} catch (XmlWriterException e)
			{
				throw new XmlOperationException(e);
			}
		}

		public virtual void ReportStatus(int pNum, string warningMessage)
		{
			bool tempBool;

			tempBool = logSource == null;
			if (!tempBool)
			{
				// Without a log source, the message is dropped.
				logSource.t(pNum, warningMessage);
			}
		}
	}

}
