/*
 * Updates SharePoint list items in one of two modes. With itemcount set, each item gets one slot
 * per fieldname variable, and each value is read from the variable named after its field at the
 * item's index, then converted according to the format variable. Without itemcount, a single item
 * is built: its first field is ID, taken from itemid, followed by the name/value pairs. Both modes
 * submit through na and log diagnostics. The single-item mode reports success and one affected
 * row, while itemcount mode returns the SOAPResponse text.
 */
using System;

namespace ODataProvider
{
	class UpdateListItem : ConnectionCommandBase, IJsonStringWriter
	{
		private CommandArguments context;
		public void Execute(CommandArguments args)
		{
			context = args; var request = new IOptionWriterPublic((IJsonStringWriter)this);
			SharePointConnectionBuilder.WriteOptionsPublic(args, request);
			// Outside Google App Engine, the certificate filter is applied and the platform HTTP
			// client is requested through Pe.
			if (!StringHelper.IsGoogleAppEngine())
			{
				StringHelper.ApplyCertificateFilter(args, null);
				request.Pe("UsePlatformHTTPClient=true");
			}
			try
			{
				request.X(args.GetVariable("list"));
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("continueonerror")))
				{
					request.Pe("ContinueOnError=" + args.GetVariable("continueonerror"));
				}
			}
			catch (BatchException ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsWithException(args, request, ex);
				throw new ClientException(ex);
			}
			// The name and value counts must match, because the single-item mode pairs them by
			// index.
			var nameCount = args.GetVariableIndex("name");
			var valueCount = args.GetVariableIndex("value");
			if (nameCount != valueCount)
			{
				throw ErrorMessages.CreateError("SharePoint Exception", "Your parameter names and values must contain the same number of entries.", new object[0]);
			}

			try
			{
				if (!StringHelper.IsNullOrEmpty(args.GetVariable("itemcount")))
				{
					var itemCount = StringHelper.ToInt(args.GetVariable("itemcount"));
					// Items are numbered from 0, and each item index doubles as the index used to
					// read field values.
					for (var item = 0; item < itemCount; item++)
					{
						request.V();
						request.c(item, args.GetVariableIndex("fieldname"));
						for (var field = 0; field < request.i(item); field++)
						{
							request.m(item, field);
							var fieldName = args.GetVariableAt("fieldname", field);
							request.e(item, fieldName);
							// The variable name comes from request.e(item) and the index is the
							// item number. A missing or empty value becomes an empty string; any
							// other value is XML-escaped.
							var value = args.GetVariableAt(request.e(item), item);
							value = !StringHelper.IsNullOrEmpty(value) ? StringHelper.EscapeXml(value) : "";
							var format = args.GetVariableAt("format", field);
							if (!StringHelper.IsNullOrEmpty(format))
							{
								// Format names are compared in lower case. datetime converts only
								// non-empty values to ISO form, boolean maps to 1 or 0 with false
								// as the fallback, and any other format leaves the value
								// unchanged.
								format = format.ToLower();
								if (format.Equals("datetime") && !StringHelper.IsNullOrEmpty(value))
								{
									value = SharePointConnectionBuilder.ToIsoDateTime(value);
								}
								else
								{
									if (format.Equals("boolean"))
									{
										value = StringHelper.ToBool(value, false) ? "1" : "0";
									}
								}
							}
							request.i(item, value);
						}
					}
				}
				else
				{
					request.V();
					var item = request.q() - 1;
					// valueCount + 1 is passed because field 0 holds ID and the pairs move up by
					// one; with two pairs, ID, name 0 and name 1 sit at positions 0, 1 and 2.
					request.c(item, valueCount + 1);
					request.m(item, 0);
					request.e(item, "ID");
					request.i(item, args.GetVariable("itemid"));
					for (var field = 0; field < valueCount; field++)
					{
						// This mode formats values through FormatValue rather than through the
						// inline rules used with itemcount.
						var formatted = SharePointConnectionBuilder.FormatValue(args.GetVariableAt("value", field), args.GetVariableAt("format", field));
						request.m(item, field + 1);
						request.e(item, args.GetVariableAt("name", field));
						request.i(item, formatted);
					}
				}
				request.na();
			}
			catch (BatchException ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsWithException(args, request, ex);
				// In itemcount mode, a BatchException whose G() is 909 is logged but not rethrown,
				// so the SOAP response is still returned. Every other failure becomes a
				// ClientException.
				if (StringHelper.IsNullOrEmpty(args.GetVariable("itemcount")) || ex.G() != 909)
				{
					throw new ClientException(ex);
				}
			}
			SharePointConnectionBuilder.LogDiagnostics(args, request);
			// Which result properties are set depends on the mode chosen above.
			if (StringHelper.IsNullOrEmpty(args.GetVariable("itemcount")))
			{
				args.SetProperty("result", "true");
				args.SetProperty("@affectedrows", "1");
				args.PushResultWithMessage("Successfully updated items on " + args.GetVariable("list"), null);
			}
			else
			{
				args.SetProperty("soapresponse", request.Pe("SOAPResponse"));
				args.PushResult();
			}
		}
		public string GetDescription()
		{
			var info = "<mirorel:info desc='Updates an item in a list on a SharePoint site.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.ListInputSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=itemid            desc='The ID of the item to update. This can be obtained by a previous call to the &apos;ListItems&apos; operation.' required=true /><input name=name#             desc='The name of the field to update.' /><input name=value#            desc='The new value of the field.' /><input name=format#           desc='The format of the field.' def='String'/><output name=result           desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
			return info;
		}
		public void WriteString(string text)
		{

		}
		public void WriteNumbered(int index, string text)
		{

		}
		public void WriteTriple(int index, string first, string second, string third)
		{

		}
		/// <summary>
		/// Certificate check callback: the filter decides whether the server certificate is
		/// accepted, and if the filter throws, the certificate is rejected.
		/// </summary>
		public void WritePacked(byte[] data, string first, string second, string third, bool[] accepted)
		{
			try
			{
				accepted[0] = CertificateFilter.AcceptsCertificate(context, data, accepted[0]);
			}
			catch (Exception)
			{
				accepted[0] = false;
			}
		}

		public void WriteTail(string text)
		{

		}
	}

}
