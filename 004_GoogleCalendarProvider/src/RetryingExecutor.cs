/*
 * Runs a request against a document or a named procedure and retries it when it fails with a
 * RetryableException, whether thrown directly or nested inside an ApiException. Configure reads
 * the retry limit and the starting delay from the connection. Execute then loops: dispatch, and on
 * a retryable failure sleep and call PrepareRetry, which counts the attempt, may double the delay
 * and logs it. A TransientFailure instead gets one session reconnect per executor. ResourceHolder
 * separately releases a held resource once.
 */
using System;
using System.Threading;
using ConnectionHandle = GoogleCalendarProvider.NativeConnection2;
using DataRecord = GoogleCalendarProvider.HttpHeaderSet;
using Reconnector = GoogleCalendarProvider.RetryingDataAccess;
using StringUtil = GoogleCalendarProvider.ConnectionStringUtil;


namespace GoogleCalendarProvider
{
	internal class ResourceHolder : ResourceBase
	{
		/// <summary>
		/// Calls bs on the held resource and clears the field, so a second call does nothing.
		/// </summary>
		public void Release()
		{
			bool flag = this.Resource != null;
			if (flag)
			{
				this.Resource.bs();
				this.Resource = null;
			}
		}

		public ManagedResource Resource = null;
	}

	internal class RetryingExecutor : RequestHandlerBase
	{
		public void Execute(Pipeline pipeline)
		{
			bool flag = false;
			Request request = (Request)pipeline.su();

			// attemptCount is kept between calls; it is reset on success and when the loop runs
			// out, but not when an exception escapes.
			while (this.attemptCount < this.maxAttempts)
			{
				RetryableException ex = null;
				try
				{
					this.Dispatch(request);
					this.attemptCount = 0;
					this.retryDelay = RetryPolicy.N(this.Logger);
					flag = true;
					break;
				}
				catch (TransientFailure ex2)
				{
					// reconnectCount is never reset, so only the first TransientFailure in this
					// executor's life gets a reconnect. The repeated Dispatch runs outside the
					// try, so its failures propagate without retry.
					bool flag2 = this.reconnectCount < 1;
					if (flag2)
					{
						Reconnector reconnector = new Reconnector(this.Logger, null);
						reconnector.p(ReconnectMode.Session);
						this.Dispatch(request);
						this.reconnectCount++;
						this.attemptCount = 0;
						this.retryDelay = RetryPolicy.N(this.Logger);
						flag = true;
						break;
					}
					throw new ApiException("CoreException", ex2.w(), ex2);
				}
				catch (RetryableException ks)
				{
					ex = ks;
				}
				catch (ApiException ex3)
				{
					// Only the inner exception chain is searched; an ApiException with no
					// retryable cause is rethrown unchanged.
					ex = this.FindRetryableException(ex3);
					bool flag3 = ex == null;
					if (flag3)
					{
						throw;
					}
				}
				bool flag4 = ex != null;
				if (flag4)
				{
					// A positive hint replaces the delay, so a hint of 500 sleeps 500 ms. The
					// sleep comes before PrepareRetry, so doubling from a negative hint affects
					// the next wait: 1000 ms now, then 2000.
					bool flag5 = ex.w() > 0;
					if (flag5)
					{
						this.retryDelay = ex.w();
					}
					Thread.Sleep(this.retryDelay);
					this.PrepareRetry(ex);
				}
			}
			bool flag6 = !flag;
			if (flag6)
			{
				this.attemptCount = 0;
				this.retryDelay = RetryPolicy.N(this.Logger);
				bool flag7 = this.lastException != null;
				if (flag7)
				{
					// This is the last retryable exception seen after maxAttempts failed tries.
					throw this.lastException;
				}
			}
		}

		public string GetEndpoint()
		{
			return this.endpoint;
		}

		public RetryingExecutor(string endpoint, DataRecord record)
		{
			this.record = record;
			this.endpoint = endpoint;
			this.attemptCount = 0;
			this.reconnectCount = 0;
			// Only one attempt is allowed until Configure reads the limit from the connection.
			// Without Configure, Logger stays null and the delay stays 0.
			this.maxAttempts = 1;
		}

		internal void Configure(ConnectionHandle connection)
		{
			this.Logger = connection;
			this.retryDelay = RetryPolicy.N(this.Logger);
			this.maxAttempts = RetryPolicy.J(this.Logger);
		}

		private void Dispatch(Request request)
		{
			// Document payloads go to ExecuteDocument and string payloads are treated as procedure
			// names; anything else is unsupported.
			bool flag = request.G is Document;
			if (flag)
			{
				this.ExecuteDocument((Document)request.G, request);
			}
			else
			{
				bool flag2 = request.G is string;
				if (flag2)
				{
					this.ExecuteProcedure((string)request.G, request);
				}
				else
				{
					throw new ApiException("CoreException", "Unsupported operation.");
				}
			}
		}

		private void ExecuteDocument(Document document, Request request)
		{
			request.i.Xi(document, this.record);
		}

		private void ExecuteProcedure(string procedureName, Request request)
		{
			// An unknown procedure name yields a null descriptor and fails as unsupported.
			ProcedureDescriptor procedure = request.n.H(procedureName);
			bool flag = procedure == null;
			if (flag)
			{
				throw new ApiException("CoreException", "Unsupported operation.");
			}
			// The I(true) and I(false) calls bracket the copy of this.record into the target.
			DataRecord target = request.i.dn();
			((ExecutionGate)target).I(true);
			StringUtil.xd(this.record, target, false);
			((ExecutionGate)target).I(false);
			// An empty o selects bR with s; otherwise a CommandBuilder is set up from l, F and o
			// and given the request's parameters.
			bool flag2 = StringUtil.IsNullOrEmpty(procedure.o);
			if (flag2)
			{
				request.i.bR(procedure.s);
			}
			else
			{
				CommandBuilder builder = new CommandBuilder(null);
				ParameterSet parameters = ((CommandSource)request.i).U();
				builder.U(procedure.l, procedure.F, procedure.o, null, null);
				builder.bq(parameters);
			}
		}

		private void PrepareRetry(RetryableException exception)
		{
			this.attemptCount++;
			bool flag = exception.w() < 0;
			if (flag)
			{
				this.retryDelay *= 2;
			}
			this.lastException = exception;
			bool flag2 = this.Logger != null;
			if (flag2)
			{
				ConnectionHandle logger = this.Logger;
				string format = "Retrying the request attempt number [{0}] after finding error: {1}";
				object[] args = new object[]
				{
					this.attemptCount,
					StringUtil.On(exception)
				};
				logger.RC(MessageFormatter.Format(format, args), 2);
			}
		}

		private RetryableException FindRetryableException(ApiException exception)
		{
			// The search starts at the inner exception, so the outer one is never returned; it
			// yields the first match, or null.
			Exception inner = exception.InnerException;
			while (inner != null)
			{
				if (inner is RetryableException)
				{
					return (RetryableException)inner;
				}
				inner = inner.InnerException;
			}
			return null;
		}

		private int attemptCount;

		private int retryDelay;

		private int maxAttempts;

		private int reconnectCount;

		private string endpoint;

		private DataRecord record;

		private Exception lastException;

		protected internal ConnectionHandle Logger;
	}
}
