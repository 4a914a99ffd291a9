namespace Twitter.Connector
{
	internal sealed class ResponseWriter : BaseHandler, IStepHandler
	{
		public void Is(ExecutionContext context, Item item)
		{
		}
		public void WriteResponse(ExecutionContext context)
		{
			byte[] data = context.Options.Response;
			try
			{
				bool skip = context.Response == null || data == null;
				if (!skip)
				{
					context.Response.WA(data);
					context.Response.Wv();
				}
			}
			catch (System.IO.IOException ex)
			{
				throw new ConnectorException("mirorel:write_response", "The MelmeTro Engine failed to write to the response because of the following error. " + ErrorFormatter.r(ex));
			}
		}
		public void WriteError(ExecutionContext context, ConnectorException error)
		{
			try
			{
				bool skip = context.Response == null || error == null;
				if (!skip)
				{
					context.Response.WA(ByteEncoder.jf("ERROR:"));
					skip = !Helpers.w("prevent_error_details", context.Options);
					if (!skip)
					{
						context.Response.WA(ByteEncoder.jf("Internal Server Error."));
					}
					else
					{
						context.Response.WA(ByteEncoder.jf(ErrorFormatter.r(error)));
					}
					context.Response.Wv();
				}
			}
			catch (System.IO.IOException ex)
			{
				throw new ConnectorException("mirorel:write_response", "The MelmeTro Engine failed to write to the response because of the following error. " + ErrorFormatter.r(ex));
			}
		}
		public void Complete(ExecutionContext context)
		{
		}
	}
}
