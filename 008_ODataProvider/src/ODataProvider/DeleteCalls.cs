using System;

namespace ODataProvider
{
	/// <summary>
	/// The part the delete commands share: the server certificate is taken as the sslcert input
	/// says, a required input is checked, and the result says the delete was done.
	/// </summary>
	internal abstract class DeleteCallBase : ConnectionCommandBase, IJsonStringWriter
	{
		protected CommandArguments context;

		public void Execute(CommandArguments args)
		{
			context = args;
			if (StringHelper.IsGoogleAppEngine())
			{
				StringHelper.ApplyCertificateFilter(args, null);
			}
			try
			{
				Delete(args);
			}
			catch (BatchException ex)
			{
				SharePointConnectionBuilder.LogException(args, ex);
				throw new ClientException(ex);
			}
			args.SetProperty("result", "true");
			args.SetProperty("@affectedrows", "1");
		}

		/// <summary>Sends the delete request.</summary>
		protected abstract void Delete(CommandArguments args);

		/// <summary>The input, which must be given.</summary>
		protected static string Required(CommandArguments args, string name)
		{
			string value = args.GetVariable(name);
			if (StringHelper.IsNullOrEmpty(value))
			{
				throw ErrorMessages.CreateError("SharePoint Exception", "The " + name + " input must be specified.", new object[0]);
			}
			return value;
		}

		protected static IOptionWriterGc Lists(CommandArguments args, DeleteCallBase owner)
		{
			IOptionWriterGc client = new IOptionWriterGc(owner);
			SharePointConnectionBuilder.WriteOptionsGc(args, client);
			return client;
		}

		protected static DirectoryBatch Directory(CommandArguments args, DeleteCallBase owner)
		{
			DirectoryBatch client = new DirectoryBatch(owner);
			SharePointConnectionBuilder.WriteOptionsPrefixed(args, client);
			return client;
		}

		protected static IOptionWriterPublic Items(CommandArguments args, DeleteCallBase owner)
		{
			IOptionWriterPublic client = new IOptionWriterPublic(owner);
			SharePointConnectionBuilder.WriteOptionsPublic(args, client);
			client.X(Required(args, "list"));
			return client;
		}

		public void WriteString(string text) { }
		public void WriteNumbered(int index, string text) { }
		public void WriteTriple(int index, string first, string second, string third) { }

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

		public void WriteTail(string text) { }
	}

	/// <summary>Deletes a view of a list (inputs list and viewid).</summary>
	internal class DeleteViewActivity : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			IOptionWriterBy client = new IOptionWriterBy(this);
			SharePointConnectionBuilder.WriteOptionsBy(args, client);
			client.Bg(Required(args, "list"));
			client.Bf(Required(args, "viewid"));
			client.DeleteView();
			SharePointConnectionBuilder.LogDiagnosticsBy(args, client);
		}
	}

	/// <summary>Deletes a list (input list).</summary>
	internal class DeleteListCall : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			IOptionWriterGc client = Lists(args, this);
			client.DeleteList(Required(args, "list"));
			SharePointConnectionBuilder.LogDiagnosticsGc(args, client);
		}
	}

	/// <summary>Deletes a column of a list (inputs list and name, the column's internal name).</summary>
	internal class DeleteListColumnCall : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			IOptionWriterGc client = Lists(args, this);
			client.DeleteListColumn(Required(args, "list"), Required(args, "name"));
			SharePointConnectionBuilder.LogDiagnosticsGc(args, client);
		}
	}

	/// <summary>Deletes an attachment of an item (inputs list, itemid and url, the attachment's URL).</summary>
	internal class DeleteAttachmentCall : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			IOptionWriterPublic client = Items(args, this);
			client.DeleteAttachment(Required(args, "itemid"), Required(args, "url"));
			SharePointConnectionBuilder.LogDiagnostics(args, client);
		}
	}

	/// <summary>
	/// Deletes a document of a library (inputs library, itemid and remotefile): a Delete method of
	/// the item with its FileRef, the document's URL in the library.
	/// </summary>
	internal class DeleteDocumentCall : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			DocumentLocation location = SharePointConnectionBuilder.CreateItemLocation(args.GetVariable("siteurl"), Required(args, "library"), args.GetVariable("remotefile"));
			IOptionWriterPublic client = new IOptionWriterPublic(this);
			SharePointConnectionBuilder.WriteOptionsPublic(args, client);
			client.X(location.I);
			client.V();
			client.c(0, StringHelper.IsNullOrEmpty(location.a) ? 1 : 2);
			client.m(0, 0);
			client.e(0, "ID");
			client.i(0, Required(args, "itemid"));
			if (!StringHelper.IsNullOrEmpty(location.a))
			{
				client.m(0, 1);
				client.e(0, "FileRef");
				client.i(0, location.a);
			}
			client.M();
			SharePointConnectionBuilder.LogDiagnostics(args, client);
		}
	}

	/// <summary>Deletes a group of the site (input name).</summary>
	internal class DeleteGroupCall : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			DirectoryBatch client = Directory(args, this);
			client.RemoveGroup(Required(args, "name"));
			SharePointConnectionBuilder.LogDiagnosticsPrefixed(args, client);
		}
	}

	/// <summary>Deletes a role of the site (input name).</summary>
	internal class DeleteRoleCall : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			DirectoryBatch client = Directory(args, this);
			client.RemoveRole(Required(args, "name"));
			SharePointConnectionBuilder.LogDiagnosticsPrefixed(args, client);
		}
	}

	/// <summary>Removes a user from the site (input loginname).</summary>
	internal class DeleteUserCall : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			DirectoryBatch client = Directory(args, this);
			client.RemoveUser(Required(args, "loginname"));
			SharePointConnectionBuilder.LogDiagnosticsPrefixed(args, client);
		}
	}

	/// <summary>Removes a user from a group (inputs group and loginname).</summary>
	internal class DeleteUserFromGroupCall : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			DirectoryBatch client = Directory(args, this);
			client.RemoveUserFromGroup(Required(args, "group"), Required(args, "loginname"));
			SharePointConnectionBuilder.LogDiagnosticsPrefixed(args, client);
		}
	}

	/// <summary>Removes a user from a role (inputs role and loginname).</summary>
	internal class DeleteUserFromRoleCall : DeleteCallBase
	{
		protected override void Delete(CommandArguments args)
		{
			DirectoryBatch client = Directory(args, this);
			client.RemoveUserFromRole(Required(args, "role"), Required(args, "loginname"));
			SharePointConnectionBuilder.LogDiagnosticsPrefixed(args, client);
		}
	}
}
