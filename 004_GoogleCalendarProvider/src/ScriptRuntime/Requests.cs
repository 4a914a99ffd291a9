// Stands in for the schema-script runtime that the part's source lacks: the request pipeline
// RetryingExecutor runs in (a pipeline holding one request, the request's target and session,
// the procedures of the scripts, the errors it retries on, the retry settings). The session of a
// request is the part's operation context (HttpClientHelper): it runs an operation (Document) for
// real; a script procedure (a script to interpret) is refused.
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	/// <summary>A holder of a resource of the runtime.</summary>
	internal class ResourceBase
	{
	}

	/// <summary>A resource that is released (bs) when its holder lets it go.</summary>
	internal class ManagedResource
	{
		private bool released;

		public bool IsReleased() { return released; }

		public virtual void bs() { released = true; }
	}

	/// <summary>A step of the request pipeline.</summary>
	internal class RequestHandlerBase
	{
	}

	/// <summary>The pipeline a handler runs on: it carries the request in hand (su).</summary>
	internal class Pipeline
	{
		private readonly Request request;

		public Pipeline(Request request) { this.request = request; }

		public object su() { return request; }
	}

	/// <summary>
	/// A request: its target G (an operation, or the name of a procedure), the session it runs in
	/// (i) and the procedures it can name (n).
	/// </summary>
	internal class Request
	{
		public object G;
		public HttpClientHelper i;
		public ProcedureRegistry n;

		public Request(object target, HttpClientHelper session, ProcedureRegistry procedures)
		{
			G = target;
			i = session;
			n = procedures;
		}
	}

	/// <summary>The procedures of the schema scripts, by name (H).</summary>
	internal class ProcedureRegistry
	{
		private readonly KeyedRows<string, ProcedureDescriptor> procedures = new KeyedRows<string, ProcedureDescriptor>(StringComparer.OrdinalIgnoreCase);

		public void Add(string name, ProcedureDescriptor procedure) { procedures[name] = procedure; }

		public ProcedureDescriptor H(string name) { return procedures.getValue(name); }
	}

	/// <summary>
	/// A procedure of a script: the script it runs (s), or the command that runs it: its
	/// catalog (l), schema (F) and name (o).
	/// </summary>
	internal class ProcedureDescriptor
	{
		public string s;
		public string l;
		public string F;
		public string o;

		public ProcedureDescriptor(string script) { s = script; }

		public ProcedureDescriptor(string catalog, string schema, string name)
		{
			l = catalog;
			F = schema;
			o = name;
		}
	}

	/// <summary>The session of a request that a command reads its parameters from (U).</summary>
	internal interface CommandSource
	{
		ParameterSet U();
	}

	/// <summary>The named values of a command.</summary>
	internal class ParameterSet : KeyedRows<string, object>
	{
		public ParameterSet() : base(StringComparer.OrdinalIgnoreCase) { }
	}

	/// <summary>
	/// A command to run a procedure of a data source: U sets its catalog, schema and name, bq runs
	/// it with the parameters. It is made with no data source (RetryingExecutor), so bq refuses.
	/// </summary>
	internal class CommandBuilder
	{
		private readonly IDataAccess dataAccess;
		private string name;

		public CommandBuilder(IDataAccess dataAccess) { this.dataAccess = dataAccess; }

		public void U(string catalog, string schema, string name, string[] columns, string[] types) { this.name = name; }

		public void bq(ParameterSet parameters)
		{
			throw new ApiException("CoreException", MessageFormatter.Format("The procedure [{0}] can't be run: the schema-script runtime is not part of this build.", name));
		}
	}

	/// <summary>An error of the runtime, with a code naming where it arose.</summary>
	internal class ApiException : KeywordException
	{
		public ApiException(string code, string message) : base(code, message) { }
		public ApiException(string code, string message, Exception inner) : base(code, message, inner) { }
	}

	/// <summary>A failure worth another try; w is the wait before it in milliseconds (negative: double the last).</summary>
	internal class RetryableException : Exception
	{
		private readonly int wait;

		public RetryableException(string message, int wait) : base(message) { this.wait = wait; }
		public RetryableException(string message, int wait, Exception inner) : base(message, inner) { this.wait = wait; }

		public int w() { return wait; }
	}

	/// <summary>A lost session: the request is tried again after one reconnect; w is the message.</summary>
	internal class TransientFailure : Exception
	{
		public TransientFailure(string message) : base(message) { }
		public TransientFailure(string message, Exception inner) : base(message, inner) { }

		public string w() { return Message; }
	}

	/// <summary>What a reconnect renews: the session, or the whole request (retry).</summary>
	internal enum ReconnectMode
	{
		Retry,
		Session
	}
}
