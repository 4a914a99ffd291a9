/*
 * Keeps a process-wide map from numeric string handles to open XML objects, so a document can stay
 * open across several operations. RegisterHandle opens an object through ExecuteXmlOp and stores
 * it under a fresh handle from makeHandle. GetReader and GetWriter look a handle up, or, when none
 * is given, open a new unregistered object from the uri setting. CloseHandle flushes a writer and
 * drops its entry. HandleMap and xmlHandleId are shared static state guarded by locker, and
 * WriteNodes turns an operation code into writer calls.
 */
using System;

namespace RssDataProvider
{
	/// <summary>This class contains helper methods for XPath operations.</summary>
	internal class XmlHandles : Object
	{
		/// <summary>Open an XML reader or writer and register it under a new handle.</summary>
		public static string RegisterHandle(int opType, string path, string xsl, ConfigSource p)
		{
			// The object is opened outside the lock; only creating and inserting the handle are
			// serialized. makeHandle locks locker again, which works because C# locks are
			// reentrant on the same thread.
			object writer = ExecuteXmlOp(p, opType, path);
			string handle;

			lock (locker)
			{
				handle = makeHandle();
				HandleMap.Put(handle, writer);
			}

			return handle;
		}

		/// <summary>Close an XMLWriter</summary>
		public static void CloseHandle(string handle)
		{
			bool tempBool;

			//check the handle string first to make sure it represent a valid handle.
			tempBool = handle != null && HandleMap.ContainsKey(handle);
			// A null or unknown handle throws RequestException. A writer is flushed before
			// removal, so a failing flush throws and leaves the handle registered.
			if (tempBool)
			{
				object o = HandleMap.Get(handle);

				tempBool = o is XmlWriterHandle;
				if (tempBool)
				{
					XmlWriterHandle r = (XmlWriterHandle) o;

					r.Flush();
				}

				lock (locker)
				{
					HandleMap.Remove(handle);
				}
			}
			else
			{
				throw new RequestException("The handle '" + handle + "' is invalid.");
			}
		}

		/// <summary>
		/// Returns the registered object for handle. When handle is null or empty, it opens a new
		/// object in read mode from the uri setting instead. A handle naming a writer throws
		/// RequestException.
		/// </summary>
		public static XmlReaderHandle GetReader(ConfigSource p, string handle)
		{
			object xmlObj;
			XmlReaderHandle reader;
			bool tempBool;

			tempBool = StringUtil2.IsNullOrEmpty(handle);
			if (!tempBool)
			{
				xmlObj = getObjectFor(handle);

				tempBool = xmlObj is XmlReaderHandle;
				if (!tempBool)
				{
					throw new RequestException(
						"The mode is not matched. The handle is not a valid IXPathHandler handle.");
				}

				reader = (XmlReaderHandle) xmlObj;
			}
			else
			{
				reader = (XmlReaderHandle) OpenXml(p, 1);
			}

			return reader;
		}

		/// <summary>
		/// Works like GetReader but for writers: an empty handle opens write mode from uri, and
		/// that writer is not registered.
		/// </summary>
		public static XmlWriterHandle GetWriter(ConfigSource p, string handle)
		{
			object xmlObj;
			XmlWriterHandle writer;
			bool tempBool;

			tempBool = StringUtil2.IsNullOrEmpty(handle);
			if (!tempBool)
			{
				xmlObj = getObjectFor(handle);

				tempBool = xmlObj is XmlWriterHandle;
				if (!tempBool)
				{
					throw new RequestException(
						"The mode is not matched. The handle is not a valid MyXMLWriter handle.");
				}

				writer = (XmlWriterHandle) xmlObj;
			}
			else
			{
				writer = (XmlWriterHandle) OpenXml(p, 2);
			}

			return writer;
		}


		/// <summary>
		/// Opens the given mode from the uri setting, and an empty uri throws. CacheException
		/// passes through unchanged; any other exception is wrapped in RequestException with its
		/// message.
		/// </summary>
		private static object OpenXml(ConfigSource p, int mode)
		{
			string uri = p.Get("uri");
			object retXml;
			bool tempBool;

			tempBool = StringUtil2.IsNullOrEmpty(uri);
			if (!tempBool)
			{
				try
				{
					retXml = ExecuteXmlOp(p, mode, uri);
				} catch (CacheException rse)
				{
					throw rse;
				} catch (System.Exception x)
				{
					throw new RequestException(
						"Opening the XML file failed. " + StringUtil2.GetMessage(x));
				}
			}
			else
			{
				throw new RequestException(
					"The attribute handle or uri is required by the current operation.");
			}

			return retXml;
		}


		private static object ExecuteXmlOp(ConfigSource p, int mode, string uri)
		{
			// preservewhitespace defaults to false and is used by the read and append modes.
			bool preservewhitespace = StringUtil2.ToBoolean(p.Get("preservewhitespace"), false);

			if (mode == 1) //Read
			{
				XmlDocument reader = new XmlDocument(uri, preservewhitespace);

				reader.EndElement(uri);
				reader.CloseDocument();
				return reader;
			}
			else if (mode == 2) //Write
			{
				XmlWriterHandle writer;
				writer = new XmlWriterHandle();
				// Write mode binds the writer to the output stream that StringUtil2.OpenOutput
				// opens for uri.
				writer.SetStream(StringUtil2.OpenOutput(p, uri, true));
				return writer;
			}
			else if (mode == 3) // Append
			{
				XmlDocument appender = new XmlDocument(uri, preservewhitespace);

				appender.StartElement(uri);
				appender.CloseDocument();

				return appender;
			}
			else
			{
				// Mode values other than 1, 2 and 3 throw.
				throw new RequestException("Unknown open mode");
			}
		}

		private static int xmlHandleId = 0;
		/// <summary>
		/// Returns the next counter value as a string, starting at '1', and skips any value already
		/// in HandleMap.
		/// </summary>
		private static string makeHandle()
		{
			string foreignHandle;
			lock (locker)
			{
				while (true)
				{
					foreignHandle = (++xmlHandleId) + "";
					if (!(foreignHandle == null || HandleMap.ContainsKey(foreignHandle)))
					{
						break;
					}
				}
			}

			return foreignHandle;
		}

		private static global::ColumnMap HandleMap = new global::ColumnMap();
		private static Object locker = new Object();
		/* ---------------------------- Helper methods --------------------------- */

		/// <summary>Return the reference to the XML object with the handle</summary>
		/// <returns>the reference to the XML object</returns>
		private static object getObjectFor(string handle)
		{
			lock (locker)
			{
				bool tempBool;

				// The check and the lookup run under locker, so the entry cannot be removed
				// between them.
				tempBool = handle != null && HandleMap.ContainsKey(handle);
				if (tempBool)
				{
					return HandleMap.Get(handle);
				}
				else
				{
					throw new RequestException("The handle '" + handle + "' is invalid.");
				}
			}
		}


		/// <summary>Evaluate the XPath statement.</summary>
		public static string SelectXPath(XmlReaderHandle reader, string xpath)
		{
			string ret;

			bool tempBool;

			tempBool = reader == null;
			if (tempBool)
			{
				throw new RequestException("Reader must be set");
			}

			// A null reader or an empty XPath throws before XPathHelper is called.
			tempBool = !StringUtil2.IsNullOrEmpty(xpath);
			if (!tempBool)
			{
				throw new RequestException("Invalid XPath.");
			}

			ret = XPathHelper.SelectSingleValue(reader, xpath);

			return ret;
		}

		// writes the column with the provided data to the specified writer
		public static void WriteNodes(XmlWriterHandle writer, int opType, StringList<string> names, StringList<string> values, StringList<string>
			namespaces)
		{
			bool tempBool;

			tempBool = writer == null;
			if (tempBool)
			{
				throw new RequestException("Writer must be set");
			}

			// All three lists must be non-null, but values and namespaces may be shorter than
			// names; missing entries are read as null.
			tempBool = !(names != null && values != null && namespaces != null);
			if (tempBool)
			{
				throw new RequestException("names, values and namespaces should not be null");
			}

			bool tVal;

			// Codes 1, 2 and 3 loop over names; all other codes loop over values.
			tempBool = (opType == 1) || (opType == 3) || (opType == 2);
			tVal = tempBool;

			tempBool = !(tVal);
			if (!tempBool)
			{
				for (int i = 0; i < names.Size(); i++)
				{
					string name = names.Get(i);
					string value = i < values.Size() ? values.Get(i) : null;
					string ns = i < namespaces.Size() ? namespaces.Get(i) : null;

					// Code 1: a name without a value goes to WriteElement, and a name with a value
					// goes to WriteQualifiedAttribute. For example, names [a, b] with values [x]
					// give a written with x, then b through WriteElement.
					tempBool = (opType == 1);
					if (tempBool)
					{
						tempBool = value == null;
						if (tempBool)
						{
							writer.WriteElement(name, ns);
						}
						else
						{
							writer.WriteQualifiedAttribute(name, ns, value);
						}
					}
					else
					{
						// Code 3 writes an attribute only for names that have a value. Code 2 ends
						// one element per name.
						tempBool = opType == 3 && value != null;
						if (tempBool)
						{
							writer.WriteAttribute(name, ns, value);
						}
						else
						{
							tempBool = (opType == 2);
							if (tempBool)
							{
								writer.EndElement();
							}
						}
					}
				}

				// Code 2 with no names still ends one element.
				tempBool = opType == 2 && names.Size() <= 0;
				if (tempBool)
				{
					writer.EndElement();
				}
			}
			else
			{
				for (int i = 0; i < values.Size(); i++)
				{
					string value = values.Get(i);

					// Codes 4 to 7 each write every value; any other code writes nothing.
					tempBool = opType == (4);
					if (tempBool)
					{
						writer.WriteEvdeFen(value);
					}
					else
					{
						tempBool = opType == (5);
						if (tempBool)
						{
							writer.WriteComment(value);
						}
						else
						{
							tempBool = (opType == 6);
							if (tempBool)
							{
								writer.WriteRaw(value);
							}
							else
							{
								tempBool = opType == 7;
								if (tempBool)
								{
									writer.WriteText(value);
								}
							}
						}
					}
				}
			}
		}
	}

}
