/*
 * Adds a document (AddDocumentOperation) or a folder (AddFolderOperation) to a document library,
 * each time as one operation run on a CommandArguments. Run keeps the arguments, builds a
 * DocumentBatch with the operation itself as its writer, applies the base options, then hands the
 * batch the library input and the document or folder inputs. On success it sets the output value
 * "result" to "true" and pushes one row with a message. Failures are logged with their exception
 * and wrapped in a ClientException. Of the writer callbacks, only WriteFlagged does anything: it
 * decides whether to accept a server certificate, using the arguments Run stored.
 */
using System;
using System.IO;
using EvdeFen.Sql;

namespace ODataProvider{
	internal class AddDocumentOperation : ConnectionCommandBase, IJsonFieldWriter {
		/// <summary>
		/// Null until Run sets it; WriteFlagged reads it when the batch reports a server
		/// certificate.
		/// </summary>
		private CommandArguments context = null;
		public void Run(CommandArguments a)
		{
			this.context = a;
			DocumentBatch enclosure = new DocumentBatch(this);
			SharePointConnectionBuilder.WriteBaseOptions(a, enclosure);
			// On Google App Engine the certificate filter is applied first, and the batch gets the
			// UsePlatformHTTPClient=true option.
			bool flag = StringHelper.IsGoogleAppEngine();
			if (flag)
			{
				StringHelper.ApplyCertificateFilter(a, null);
				enclosure.JP("UsePlatformHTTPClient=true");
			}

			// The library input gets its own try so that its failure is logged with diagnostics
			// before any file input is read.
			try
			{
				enclosure.s(a.GetVariable("library"));
			}
			catch (Exception ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsBaseWithException(a, enclosure, ex);
				throw new ClientException(ex);
			}

			string text = a.GetVariable("file");
			string name = a.GetVariable("name");
			string text2 = a.GetVariable("comment");
			// A null or empty local path is refused before the batch is given anything else.
			flag = StringHelper.IsNullOrEmpty(text);
			if (flag)
			{
				throw ErrorMessages.CreateError("SharePoint Exception", "The local filename is invalid.", new object[0]);
			}

			flag = StringHelper.IsNullOrEmpty(name);
			// With no name given, the name comes from the local path through the "file.service"
			// service; GetService makes a new FileService when nothing is set under that name.
			if (flag)
			{
				FileService cUm = (FileService)a.GetService("file.service");
				try
				{
					name = cUm.QC(text);
				}
				catch (IOException ex2)
				{
					// Only an IOException from the name lookup is wrapped here; any other
					// exception passes through unchanged.
					throw new ClientException(ex2);
				}
			}

			// The diagnostics logging and the pushed row are inside this try too, so a failure in
			// them is also logged and wrapped.
			try
			{
				enclosure.N(text);
				enclosure.P(name, text2);
				SharePointConnectionBuilder.LogDiagnosticsBase(a, enclosure);
				// Set before the push, because PushResult moves the current output item into the
				// rows and starts an empty one.
				a.SetProperty("result", "true");
				a.PushResultWithMessage("Successfully added the document to document library " + a.GetVariable("library"), null);
			}
			catch (Exception ex3)
			{
				SharePointConnectionBuilder.LogDiagnosticsBaseWithException(a, enclosure, ex3);
				throw new ClientException(ex3);
			}
		}

		/// <summary>
		/// The file input is required; name is optional and falls back to the name taken from the
		/// path; comment defaults to empty and timeout to 60 seconds.
		/// </summary>
		public string GetDescriptor()
		{
   string result = "<mirorel:info description='Adds a document to the specified document library.' >" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.LibraryInputSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=file           desc='The path of the file to be added.' req='true'/><input name=name           desc='The name assigned to the new file.' /><input name=comment           desc='The comment of the new file.' default=''/><output name=result        desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
   return result;
  }

		/// <summary>
		/// Events the operation ignores.
		/// </summary>
		public void WriteOpen(int a, string b)
		{
		}

		public void WriteClose(int a, string b)
		{
		}

		public void WriteField(string a, string b, string c, string d, string e, string g, string i, bool j)
		{
		}

		public void WriteQuery(string a, string b, string c, long d, string e, string g)
		{
		}

		public void SetIndent(int a)
		{
		}

		public void WriteNamed(int a, string b)
		{
		}

		/// <summary>
		/// e[0] comes in holding the current acceptance and goes out holding the filter's decision;
		/// any exception from the filter rejects the certificate.
		/// </summary>
		public void WriteFlagged(byte[] a, string b, string c, string d, bool[] e)
		{
			try
			{
				e[0] = CertificateFilter.AcceptsCertificate(context, a, e[0]);
			}
			catch (Exception)
			{
				e[0] = false;
			}
		}

		public void WriteLabel(string a)
		{
		}

		public void WriteLevel(int a)
		{
		}

		public void WriteSized(int a, long b, int c, byte[] d)
		{
		}
	}
}

namespace ODataProvider{
	internal class AddFolderOperation : ConnectionCommandBase, IJsonFieldWriter {
		private CommandArguments context = null;
		public void Run(CommandArguments a)
		{
			this.context = a;
			DocumentBatch enclosure = new DocumentBatch(this);
			SharePointConnectionBuilder.WriteBaseOptions(a, enclosure);
			bool flag = StringHelper.IsGoogleAppEngine();
			if (flag)
			{
				StringHelper.ApplyCertificateFilter(a, null);
				enclosure.JP("UsePlatformHTTPClient=true");
			}

			// Unlike the document operation, the name is not checked for null or empty before it
			// is passed to Jm.
			try
			{
				enclosure.s(a.GetVariable("library"));
				string name = a.GetVariable("name");
				enclosure.Jm(name);
			}
			catch (Exception ex)
			{
				SharePointConnectionBuilder.LogDiagnosticsBaseWithException(a, enclosure, ex);
				throw new ClientException(ex);
			}

			// This logging and the pushed row sit outside the try, so a failure here is not logged
			// with its exception or wrapped in a ClientException.
			SharePointConnectionBuilder.LogDiagnosticsBase(a, enclosure);
			a.SetProperty("result", "true");
			a.PushResultWithMessage("Successfully added the folder to document library " + a.GetVariable("library"), null);
		}

		public string GetDescriptor()
		{
   string result = "<mirorel:info desc='Adds a folder to a document library on a SharePoint site.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.LibraryInputSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=name\t\t\tdesc='Name of the folder that the document is being added to.' req='true'/><output name=result  desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
   return result;
  }

		public void WriteOpen(int a, string b)
		{
		}

		public void WriteClose(int a, string b)
		{
		}

		public void WriteField(string a, string b, string c, string d, string e, string g, string i, bool j)
		{
		}

		public void WriteQuery(string a, string b, string c, long d, string e, string g)
		{
		}

		public void SetIndent(int a)
		{
		}

		public void WriteNamed(int a, string b)
		{
		}

		/// <summary>
		/// As in AddDocumentOperation, any exception while checking the certificate leaves it
		/// rejected.
		/// </summary>
		public void WriteFlagged(byte[] a, string b, string c, string d, bool[] e)
		{
			try
			{
				e[0] = CertificateFilter.AcceptsCertificate(context, a, e[0]);
			}
			catch (Exception)
			{
				e[0] = false;
			}
		}

		public void WriteLabel(string a)
		{
		}

		public void WriteLevel(int a)
		{
		}

		public void WriteSized(int a, long b, int c, byte[] d)
		{
		}
	}
}
