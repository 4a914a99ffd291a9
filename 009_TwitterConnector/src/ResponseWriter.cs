/*
 * Step handler that ignores each item and writes either the final response bytes or an error text
 * to the context's response blob, flushing after each.
 */
namespace Twitter.Connector
{
	internal sealed class ResponseWriter : BaseHandler, IStepHandler
	{
		public void HandleItem(ExecutionContext context, Item item)
		{
		}
		/// <summary>
		/// Writes Options.Response only when both it and the context's response are non-null; an
		/// IOException is rethrown as a ConnectorException.
		/// </summary>
		public void WriteResponse(ExecutionContext context)
		{
			byte[] data = context.Options.Response;
			try
			{
				bool skip = context.Response == null || data == null;
				if (!skip)
				{
					context.Response.Write(data);
					context.Response.Flush();
				}
			}
			catch (System.IO.IOException ex)
			{
				throw new ConnectorException("mirorel:write_response", "The MelmeTro Engine failed to write to the response because of the following error. " + ErrorFormatter.GetExceptionMessage(ex));
			}
		}
		/// <summary>
		/// Writes an "ERROR:" marker followed by a generic message when the prevent_error_details
		/// option is set, or by the error's own message otherwise.
		/// </summary>
		public void WriteError(ExecutionContext context, ConnectorException error)
		{
			try
			{
				bool skip = context.Response == null || error == null;
				if (!skip)
				{
					context.Response.Write(ByteEncoder.GetBytes("ERROR:"));
					skip = !Helpers.HasOption("prevent_error_details", context.Options);
					if (!skip)
					{
						context.Response.Write(ByteEncoder.GetBytes("Internal Server Error."));
					}
					else
					{
						context.Response.Write(ByteEncoder.GetBytes(ErrorFormatter.GetExceptionMessage(error)));
					}
					context.Response.Flush();
				}
			}
			catch (System.IO.IOException ex)
			{
				throw new ConnectorException("mirorel:write_response", "The MelmeTro Engine failed to write to the response because of the following error. " + ErrorFormatter.GetExceptionMessage(ex));
			}
		}
		public void Complete(ExecutionContext context)
		{
		}
	}
}
