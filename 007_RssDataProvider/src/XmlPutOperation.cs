/*
 * Writes one kind of XML node per call. The writer comes from XmlHandles: either a registered one
 * named by handle, or a new one opened from uri. Execute maps the type setting to a numeric code,
 * collects the numbered name, value and namespace settings, and passes them to WriteNodes.
 */
using System;

namespace RssDataProvider
{
	internal class XmlPutOperation : IOperation
	{
		public string GetDescription()
		{
			return "<mirorel:info desc='Puts values to an XML document. '> " + "<input name='uri' desc='An XML file URI. ' />" + "<input name='handle' desc='The handle of the specified XML reader.' />" + "<input name='type' desc='The input type.' values='ELEMENT,ENDELEMENT,ATTRIBUTE,STRING,EVDEFEN,COMMENT,RAW' default='ELEMENT'/>" + "<input name='name#' desc='The name of the ELEMENT or ATTRIBUTE.'/>" + "<input name='value#' desc='The value of the ELEMENT or ATTRIBUTE.  Or, the value of the EVDEFEN, COMMENT, or RAW type.  A value of ELEMENT means a simple XML element with no attributes and the specified value between the opening and closing tags.'/>" + "<input name='namespace#' desc='The namespace of the ELEMENT or ATTRIBUTE.'/>" + "<output name='edi:warning#' desc='The warnings from the specified XML writer.' />" + "</mirorel:info>";
		}

		public void Execute(ConfigSource p)
		{
			XmlWriterHandle myWriter = XmlHandles.GetWriter(p, p.Get("handle"));
			bool tempBool;

			try
			{
				string type;

				type = p.Get("type");

				int mode;

				mode = - 1;
				// Matching is case-sensitive: ELEMENT is 1, ENDELEMENT 2, ATTRIBUTE 3, STRING 4,
				// EVDEFEN 5, COMMENT 6 and RAW 7; anything else throws. WriteNodes sends 4 to
				// WriteEvdeFen and 5 to WriteComment.
				tempBool = !type.Equals("ELEMENT");
				if (!tempBool)
				{
					mode = 1;
				}
				else
				{
					tempBool = !type.Equals("ENDELEMENT");
					if (!tempBool)
					{
						mode = 2;
					}
					else
					{
						tempBool = !type.Equals("ATTRIBUTE");
						if (!tempBool)
						{
							mode = 3;
						}
						else
						{
							tempBool = !type.Equals("STRING");
							if (!tempBool)
							{
								mode = 4;
							}
							else
							{
								tempBool = !type.Equals("EVDEFEN");
								if (!tempBool)
								{
									mode = 5;
								}
								else
								{
									tempBool = !type.Equals("COMMENT");
									if (!tempBool)
									{
										mode = 6;
									}
									else
									{
										tempBool = !type.Equals("RAW");
										if (!tempBool)
										{
											mode = 7;
										}
										else
										{
											throw new RequestException("Unknown input type.");
										}
									}

								}

							}

						}

					}

				}


				StringList<string> names = new StringList<string>();
				int i;
				int len;

				// Each list gets as many entries as its numbered setting has. WriteNodes reads
				// missing values or namespaces as null.
				len = p.Count("name");

				for (i = 0; i < len; i++)
				{
					names.Add(p.GetAt("name", i));
				}

				StringList<string> values = new StringList<string>();

				len = p.Count("value");

				for (i = 0; i < len; i++)
				{
					values.Add(p.GetAt("value", i));
				}

				StringList<string> namespaces = new StringList<string>();
				len = p.Count("namespace");

				for (i = 0; i < len; i++)
				{
					namespaces.Add(p.GetAt("namespace", i));
				}


				XmlHandles.WriteNodes(myWriter, mode, names, values, namespaces);
			} finally
			{
				// Only a writer opened here from uri is flushed. A registered writer is left open
				// for later calls until CloseHandle.
				tempBool = myWriter == null || !StringUtil2.IsNullOrEmpty(p.Get("handle"));

				if (!tempBool)
				{
					myWriter.Flush();
				}
			}
		}
	}

}
