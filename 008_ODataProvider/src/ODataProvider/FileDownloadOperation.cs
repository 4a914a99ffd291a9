/*
 * Downloads a remote file with a raw GET request and saves it locally. Run stores the arguments,
 * lets the subclass's PrepareRequest set remoteUrl and fileName, fetches the bytes through
 * HttpRequestExecutor.ExecuteRawRequest, saves them and pushes Result=Success. PrepareRequest has
 * to set remoteUrl, because Run reads it immediately afterward.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider{
	internal abstract class FileDownloadOperation : ConnectionCommandBase
	{
		protected internal CommandArguments request;
		protected internal string remoteUrl;
		protected internal string fileName;

		public abstract void PrepareRequest();

		public void Run(CommandArguments a)
		{
			request = a;
			this.PrepareRequest();
			HttpRequestExecutor executor = new HttpRequestExecutor();
			byte[] data = executor.ExecuteRawRequest(a, remoteUrl, "GET");
			SaveFile(request, data);
			a.SetProperty("Result", "Success");
			a.PushResult();
		}

		private void SaveFile(CommandArguments a, byte[] b)
		{
			// When the j check on the name passes, the name is rewritten through the helper calls;
			// any failure there becomes a CompileException with code 500.
			bool flag = StringHelper.j(this.fileName);
			if (flag)
			{
				try
				{
					this.fileName = StringHelper.i(this.fileName, StringHelper.Y(this.fileName));
				}
				catch (Exception ex)
				{
					throw new CompileException("500", StringHelper.GetMessage(ex));
				}
			}

			StringHelper.j(a, b, this.fileName);
		}

		protected internal string TrimTrailingSlash(string a)
		{
			string result;
			// When the z check with a slash passes, exactly one character is dropped from the end,
			// so a value with two trailing slashes keeps one of them.
			bool flag = StringHelper.z(a, "/", false);
			if (flag)
			{
				result = TextHelper.Substring(a, 0, a.Length - 1);
			}
			else
			{
				result = a;
			}

			return result;
		}

		public string GetDescriptor()
		{
			return null;
		}
	}
}
