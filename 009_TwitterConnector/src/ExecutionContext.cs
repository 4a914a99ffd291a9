/*
 * Holds the per-run state of a script execution: named items, stacks of input, output, meta and
 * callback entries, path prefixes, bindings, named objects and the request options. The
 * constructor seeds each stack with a base entry and registers the built-in underscore items. It
 * adds web-request items only when a current request exists, and it installs the script pipeline
 * last. Register and RegisterService push the given items and callback, run an action against this
 * context, then pop those same entries in a finally block, so each nested call sees its own values
 * on top. ApplyFormat turns "@"-prefixed input values into Options settings. The two clone methods
 * build fresh contexts with the same engine, data source, mode and listener, and copy the named
 * objects into each one.
 */
using System;
using System.Reflection;
using System.Collections.Generic;
namespace Twitter.Connector
{
	internal sealed class ExecutionContext
	{
		/// <summary>
		/// Stack of step handlers. The constructor pushes the initial callback at its base, Run
		/// pushes one per nested call, and GetCallback reads the top.
		/// </summary>
		private ValueStack callbacks;
		/// <summary>
		/// Stack of input items whose base entry, pushed by the constructor, is the _output item;
		/// Run and Process push and pop above it.
		/// </summary>
		private ValueStack inputs;
		internal ItemBag Items;
		internal Compiler Compiler;
		/// <summary>
		/// Stack of meta items whose base is the _meta item; CloneForHandler swaps that base for
		/// the parent's meta.
		/// </summary>
		private ValueStack metas;
		/// <summary>
		/// Stack of output items whose base is the _output item; GetOutputItem reads the top and
		/// PeekOutput reads index 0.
		/// </summary>
		private ValueStack outputs;
		internal ServiceRegistry Services;
		/// <summary>
		/// Stack of path prefixes; Register resolves action names under the top entry.
		/// </summary>
		internal ValueStack Prefixes;
		private Engine engine = null;
		internal ItemBag Globals = new ItemBag();
		internal ProcessListener Listener = null;
		/// <summary>
		/// Line break text, switched to "&lt;br/&gt;" by the constructor when a current web request
		/// exists.
		/// </summary>
		internal string Newline = "\n";
		public RequestOptions Options = new RequestOptions();
		/// <summary>
		/// Keyed by Helpers.BindingKey of each binding's name; CloneForHandler hands this same bag
		/// instance to its clone.
		/// </summary>
		internal ItemBag Bindings = new ItemBag();
		internal int Phase = 0;
		internal bool Flag = false;
		internal bool OtherFlag = false;
		public BinaryBlob Response = null;
		public Provider Provider = null;
		internal string Prefix = "";
		internal BinaryBlob Handler = null;
		internal OperationCaller Pipeline = null;
		internal ItemBag Locals = new ItemBag();
		/// <summary>
		/// Named objects keyed by the upper-cased name, so GetObject and SetObject ignore case.
		/// </summary>
		private ItemBag objects = new ItemBag();
		private DataSource dataSource = null;
		/// <summary>
		/// Compared against fixed values by IsScope; the constructor always overwrites this default
		/// with its argument.
		/// </summary>
		private int mode = 8;
		/// <summary>
		/// Items are registered before the stacks are seeded. InitPipeline runs last because it
		/// needs Compiler, which is read from the engine a few lines earlier.
		/// </summary>
		public ExecutionContext(Engine engine, IStepHandler callback, BinaryBlob response, BinaryBlob handler, DataSource dataSource, int mode)
		{
			this.engine = engine;
			this.dataSource = dataSource;
			this.mode = mode;
			Provider = engine.GetProvider();
			Compiler = engine.GetCompiler();
			Pipeline = engine.GetCaller();
			Services = new ServiceRegistry();
			SetHandlerBlob(handler);
			Response = response;
			Items = new ItemBag();
			inputs = new ValueStack();
			outputs = new ValueStack();
			metas = new ValueStack();
			this.callbacks = new ValueStack();
			Prefixes = new ValueStack();
			// The null base entry stays on top when IsScope(8) holds, because then nothing else is
			// pushed, and Register then resolves names with a null prefix.
			Prefixes.Push(null);
			Item input = EnsureItem("_input");
			this.GetItems().Add("_input", input);
			Item meta = EnsureItem("_meta");
			Item output = EnsureItem("_output");
			// Output is linked to the input item. The same output item is then pushed as the base
			// of both the input and output stacks, so GetInput and GetOutputItem both return it
			// until a nested call pushes something else.
			output.SetLinked(input);
			this.GetItems().Add("_output", output);
			PushInput(output);
			PushOutput(output);
			PushMeta(meta);
			this.callbacks.Push(callback);
			// The "_" item wraps this context itself.
			Item self = new CallbackItem(this);
			this.GetItems().Add("_", self);
			// The request-specific setup below is skipped entirely when mode equals 8.
			bool skip = this.IsScope(8);
			if (!skip)
			{
				// With no current request, the engine's prefix is pushed. With one, the header,
				// request, response and cookie items are registered and the prefix becomes the
				// request's resolved "~" path.
				QueryResult request = SessionFactory.GetCurrent();
				skip = !(request == null);
				if (!skip)
				{
					Prefixes.Push(engine.GetPrefix());
				}
				else
				{
					Newline = "<br/>";
					HttpHeaders headers = new HttpHeaders(this);
					this.GetItems().Add("_httpheaders", headers);
					RequestItem requestItem = new RequestItem();
					this.GetItems().Add("_request", requestItem);
					ResponseItem responseItem = new ResponseItem(this);
					this.GetItems().Add("_response", responseItem);
					CookiesItem cookies = new CookiesItem(this);
					this.GetItems().Add("_cookies", cookies);
					// The session item is registered only when the request has a session.
					skip = request.GetSession() == null;
					if (!skip)
					{
						SessionItem session = new SessionItem();
						this.GetItems().Add("_session", session);
					}
					Prefixes.Push(request.ResolvePath("~"));
				}
			}
			ServerItem server = new ServerItem(this);
			this.GetItems().Add(ServerItem.ItemName, server);
			AboutItem about = new AboutItem(this);
			this.GetItems().Add("_about", about);
			ContextItem contextItem = new ContextItem(this);
			this.GetItems().Add("_context", contextItem);
			MirorelItem mirorel = new MirorelItem(this);
			this.GetItems().Add(MirorelItem.ItemName, mirorel);
			SettingsItem settingsItem = new SettingsItem(this);
			this.GetItems().Add("_mirorel", settingsItem);
			// _settings is registered only when mode equals 7.
			skip = !this.IsScope(7);
			if (!skip)
			{
				SettingsService settings = new SettingsService(this);
				this.GetItems().Add("_settings", settings);
			}
			InitPipeline();
		}
		/// <summary>
		/// Stores the binding under the key from Helpers.BindingKey. RemoveBinding uses the same
		/// key, so a binding is removed by name and not by instance.
		/// </summary>
		public void AddBinding(Binding binding)
		{
			Bindings.Add(Helpers.BindingKey(binding.Name), binding);
		}
		public void RemoveBinding(Binding binding)
		{
			// Removal is attempted only when an entry exists for the key, so removing an unknown
			// binding does nothing.
			bool missing = Bindings.Get(Helpers.BindingKey(binding.Name)) == null;
			if (!missing)
			{
				Bindings.Remove(Helpers.BindingKey(binding.Name));
			}
		}
		/// <summary>
		/// True only when the context's mode equals the given value exactly.
		/// </summary>
		public bool IsScope(int scope)
		{
			bool result = mode == scope;
			return result;
		}
		/// <summary>
		/// Resolves the action from the name under the current top prefix, then runs it through Run
		/// with that name as the operation name.
		/// </summary>
		public void Register(string name, Item input, IStepHandler callback, Item output, Item meta)
		{
			ItemAction action = Helpers.ResolveAction(this, (string)Prefixes.Peek(), name);
			this.Run(action, input, callback, output, meta, name);
		}
		/// <summary>
		/// Wraps the command in a ServiceAction and runs it, using Helpers.CommandName as the
		/// operation name.
		/// </summary>
		public void RegisterService(ICommand command, Item input, IStepHandler callback, Item output, Item meta)
		{
			ItemAction action = new ServiceAction(command);
			this.Run(action, input, callback, output, meta, Helpers.CommandName(command));
		}
		/// <summary>
		/// Pushes each non-null argument onto its stack, runs the action, and in the finally block
		/// pops exactly the stacks it pushed. The stacks therefore return to their earlier depth
		/// even when the action throws. A null argument leaves the caller's value on top for the
		/// action to see.
		/// </summary>
		private void Run(ItemAction action, Item input, IStepHandler callback, Item output, Item meta, string name)
		{
			bool skip;
			try
			{
				skip = input == null;
				if (!skip)
				{
					PushInput(input);
				}
				skip = output == null;
				if (!skip)
				{
					PushOutput(output);
				}
				skip = meta == null;
				if (!skip)
				{
					PushMeta(meta);
				}
				skip = callback == null;
				if (!skip)
				{
					PushCallback(callback);
				}
				// Only the first named call sets OperationName; nested calls keep the outermost
				// name.
				skip = !(this.Options.OperationName == null);
				if (!skip)
				{
					this.Options.OperationName = name;
				}
				action.Run(this, true);
			}
			finally
			{
				skip = input == null;
				if (!skip)
				{
					PopInput();
				}
				skip = output == null;
				if (!skip)
				{
					PopOutput();
				}
				skip = meta == null;
				if (!skip)
				{
					PopMeta();
				}
				skip = callback == null;
				if (!skip)
				{
					PopCallback();
				}
			}
		}
		/// <summary>
		/// Passes straight to the engine's caller, adding this context's data source.
		/// </summary>
		public void Call(string name, Item input, IRowReceiver receiver, Item output, Item meta)
		{
			Pipeline.Call(name, input, receiver, output, meta, this.dataSource);
		}
		public Item NewItem()
		{
			Item item = new Item();
			return item;
		}
		/// <summary>
		/// Runs a query handler with the input on top of the input stack and treats the first
		/// returned row apart. When there are at least two rows, the first is merged into output
		/// only if no parameters were given and output is non-null, and rows from index 1 on are
		/// returned. With zero or one row, the returned list is empty and output is untouched.
		/// Example: three rows give a list holding rows 1 and 2.
		/// </summary>
		public ItemList Process(QueryHandler handler, Item input, Item parameters, Item output)
		{
			ItemList results = new ItemList();
			handler.W = QueryHandler.P;
			ItemList rows;
			try
			{
				bool skip = input == null;
				if (!skip)
				{
					handler.HasInput = true;
					PushInput(input);
				}
				else
				{
					handler.HasInput = false;
				}
				// Without parameters the handler runs plainly; with them, RunWithParameters
				// receives them.
				skip = !(parameters == null);
				if (!skip)
				{
					handler.Run(this);
				}
				else
				{
					handler.RunWithParameters(this, parameters);
				}
				rows = handler.GetRows();
				skip = rows == null || rows.Count() <= 1;
				if (!skip)
				{
					skip = parameters != null || output == null;
					if (!skip)
					{
						output.AddValues((Item)rows.Get(0), true);
					}
					int index = 1;
					while (index < rows.Count())
					{
						results.Add(rows.Get(index));
						index++;
					}
				}
			}
			finally
			{
				// Pops only when an input was pushed above, which keeps the stack balanced on
				// failure.
				bool skip = input == null;
				if (!skip)
				{
					PopInput();
				}
			}
			ItemList result = results;
			return result;
		}
		/// <summary>
		/// Chains the pipelines as a ScriptPipeline wrapping a ReturnPipeline and stores the result
		/// in Options, where GetPipeline reads it.
		/// </summary>
		private void InitPipeline()
		{
			Pipeline returns = new ReturnPipeline(Compiler, this.dataSource);
			Pipeline script = new ScriptPipeline(returns, Compiler);
			this.Options.Pipeline = script;
		}
		/// <summary>
		/// Reads a named value from the data source as text. Byte arrays, BinaryBlobs and streams
		/// are decoded through StringHelper.FromUtf8, tested in that order, and any other non-null
		/// value uses ToString. Returns null when there is no data source or the value is null.
		/// </summary>
		public string ReadValue(string name)
		{
			string text = null;
			object value;
			string result;
			bool skip = this.dataSource == null;
			if (!skip)
			{
				value = this.dataSource.GetValue(name);
				skip = !(value is byte[]);
				if (!skip)
				{
					text = StringHelper.FromUtf8((byte[])value);
				}
				else
				{
					skip = !(value is BinaryBlob);
					if (!skip)
					{
						text = StringHelper.FromUtf8(StringHelper.GetBytes((BinaryBlob)value));
					}
					else
					{
						skip = !(value is System.IO.Stream);
						if (!skip)
						{
							text = StringHelper.FromUtf8(StringHelper.GetBytes(new BinaryBlob((System.IO.Stream)value)));
						}
						else
						{
							skip = value == null;
							if (!skip)
							{
								text = value.ToString();
							}
						}
					}
				}
			}
			result = text;
			return result;
		}
		/// <summary>
		/// Removes a user item by name. Names starting with '_' are left in place, and a name
		/// rejected by Helpers.CheckItemName is ignored because its ConnectorException is caught.
		/// </summary>
		public void RemoveItem(string name)
		{
			try
			{
				string key = Helpers.CheckItemName(name);
				bool skip = !(key[0] == '_');
				if (!skip)
				{
					return;
				}
				Item item = (Item)this.GetItems().Get(key);
				skip = item == null;
				if (!skip)
				{
					this.GetItems().Remove(key);
					// The removed item's ContextName is cleared so it no longer carries the key it
					// was stored under.
					item.ContextName = "";
				}
			}
			catch (ConnectorException)
			{
			}
		}
		/// <summary>
		/// Enter, Leave and Fail forward to the listener when one is set and do nothing otherwise.
		/// </summary>
		public void Enter(Directive directive)
		{
			bool skip = Listener == null;
			if (!skip)
			{
				Listener.OnEnter(this, directive);
			}
		}
		public void Leave(Directive directive)
		{
			bool skip = Listener == null;
			if (!skip)
			{
				Listener.OnLeave(this, directive);
			}
		}
		public void Fail(Directive directive, ConnectorException error)
		{
			bool skip = Listener == null;
			if (!skip)
			{
				Listener.OnFail(this, directive, error);
			}
		}
		/// <summary>
		/// Reads the entry at index 0 of the output stack, whereas GetOutputItem reads the top with
		/// Peek.
		/// </summary>
		public Item PeekOutput()
		{
			Item item = (Item)outputs.GetAt(0);
			return item;
		}
		public ItemBag GetItems()
		{
			ItemBag items = Items;
			return items;
		}
		public CompiledObject GetService(string name)
		{
			CompiledObject service = Services.GetService(name, this);
			return service;
		}
		public TemplateObject GetTemplate(string name)
		{
			TemplateObject template = Services.GetTemplate(name, this);
			return template;
		}
		/// <summary>
		/// Calls a static method found by Services.GetFunction. When its first parameter is
		/// IOperationContext, a ContextWrapper for this context goes first and the string arguments
		/// shift by one. For a method (IOperationContext, string, string) and args ["a", "b"], the
		/// call receives [wrapper, "a", "b"]. A parameter count that differs from args plus that
		/// offset fails in the copy or in Invoke.
		/// </summary>
		public object CallFunction(string source, string function, string[] args)
		{
			object value = null;
			MethodInfo method;
			ParameterInfo[] parameters;
			object[] arguments;
			int offset;
			string message;
			object result;
			try
			{
				method = Services.GetFunction(source, function, args, this);
				parameters = method.GetParameters();
				arguments = new object[parameters.Length];
				offset = 0;
				bool skip = parameters.Length < 1 || !(parameters[0].ParameterType == typeof(IOperationContext));
				if (!skip)
				{
					arguments[0] = new ContextWrapper(this);
					offset = 1;
				}
				ArrayUtil.Copy(args, 0, arguments, offset, args.Length);
				// Invoke with a null target works only for static methods.
				value = method.Invoke(null, arguments);
			}
			catch (Exception ex)
			{
				// Any failure, whether in lookup, argument copying or the invoked method, becomes
				// one ConnectorException. The inner message is appended because reflection wraps
				// exceptions thrown by the target method in a TargetInvocationException.
				message = "Execute '" + source + "." + function + "' function failed: " + ErrorFormatter.GetExceptionMessage(ex);
				bool skip = ex.InnerException == null;
				if (!skip)
				{
					message = message + " " + ErrorFormatter.GetExceptionMessage(ex.InnerException);
				}
				throw new ConnectorException("mirorel:invoke_function", message);
			}
			result = value;
			return result;
		}
		public Item GetItem(string name)
		{
			Item item = FindItem(name);
			return item;
		}
		/// <summary>
		/// Returns the existing item for the checked name, or creates and registers a new one. A
		/// new name starting with '_' is rejected only when RequestOptions.IsFlagSet(0) is true,
		/// and an existing '_' item is returned either way.
		/// </summary>
		public Item CreateItem(string name)
		{
			string key = Helpers.CheckItemName(name);
			Item item = (Item)this.GetItems().Get(key);
			Item result;
			bool missing = item == null;
			if (missing)
			{
				bool reserved = RequestOptions.IsFlagSet(0);
				if (reserved)
				{
					reserved = key[0] == '_';
					if (reserved)
					{
						throw new ConnectorException("mirorel:create_item", "Item names starting with the character '_' are reserved for internal items.Such items cannot be created.  Item name \"" + key + "\".");
					}
				}
				item = new Item();
				this.GetItems().Add(key, item);
				item.ContextName = key;
			}
			result = item;
			return result;
		}
		/// <summary>
		/// Works like CreateItem but skips both the name check and the '_' restriction, which lets
		/// the constructor register internal items such as _input.
		/// </summary>
		public Item EnsureItem(string name)
		{
			Item item = (Item)this.GetItems().Get(name);
			Item result;
			bool missing = item == null;
			if (missing)
			{
				item = new Item();
				this.GetItems().Add(name, item);
				item.ContextName = name;
			}
			result = item;
			return result;
		}
		public ProviderHandler ResolveHandler(string name)
		{
			ProviderHandler handler = Services.GetHandler(name, this);
			return handler;
		}
		/// <summary>
		/// Validated lookup: an invalid name yields null instead of an exception, while LookupItem
		/// uses the raw name with no check.
		/// </summary>
		public Item FindItem(string name)
		{
			try
			{
				string key = Helpers.CheckItemName(name);
				return (Item)this.GetItems().Get(key);
			}
			catch (ConnectorException)
			{
				return null;
			}
		}
		public Item LookupItem(string name)
		{
			Item item = (Item)this.GetItems().Get(name);
			return item;
		}
		public Pipeline GetPipeline()
		{
			Pipeline pipeline = this.Options.Pipeline;
			return pipeline;
		}
		public ICommand GetSource(string name)
		{
			ICommand command = Services.GetOperation(name, this);
			return command;
		}
		public DefinitionObject GetDefinition(string name)
		{
			DefinitionObject definition = Services.GetDefinition(name, this);
			return definition;
		}
		public BinaryBlob GetHandlerBlob()
		{
			BinaryBlob blob = GetHandlerValue();
			return blob;
		}
		/// <summary>
		/// Finds the first free item name formed from the prefix and a counter starting at 1; a
		/// null or empty prefix becomes "_default". Example: with "row1" and "row2" present,
		/// NextName("row") returns "row3". The lock covers only the search, and the name is not
		/// registered here.
		/// </summary>
		public string NextName(string prefix)
		{
			string candidate;
			int counter;
			string result;
			bool taken = prefix != null && !prefix.Equals("");
			if (!taken)
			{
				prefix = "_default";
			}
			ExecutionContext locked;
			System.Threading.Monitor.Enter(locked = this);
			try
			{
				counter = 1;
				do
				{
					candidate = prefix + counter++;
					taken = LookupItem(candidate) != null;
				}
				while (taken);
				result = candidate;
			}
			finally
			{
				System.Threading.Monitor.Exit(locked);
			}
			return result;
		}
		/// <summary>
		/// Creates a fresh context with the same engine, data source and mode, then copies the
		/// given meta values into the clone's own meta item. It also copies the named-object
		/// entries and shares the listener. Bindings are not carried over, and a null callback
		/// throws.
		/// </summary>
		public ExecutionContext CloneWith(IStepHandler callback, BinaryBlob response, BinaryBlob handler, Item meta)
		{
			ExecutionContext clone;
			Cursor keys;
			object key;
			ExecutionContext result;
			bool skip = callback == null;
			if (skip)
			{
				throw new ConnectorException("newCleanContext", "Callback can't be null.");
			}
			clone = new ExecutionContext(engine, callback, response, handler, this.dataSource, mode);
			skip = meta == null;
			if (!skip)
			{
				clone.GetMeta().AddValues(meta, true);
			}
			keys = objects.GetCursor();
			while (keys.MoveNext())
			{
				key = keys.GetCurrent();
				// Entries go into the clone's own bag, so later additions or removals stay
				// separate, though both contexts refer to the same object instances.
				clone.objects.Add(key, objects.Get(key));
			}
			clone.Listener = Listener;
			result = clone;
			return result;
		}
		/// <summary>
		/// Works like CloneWith, but the clone uses this context's meta item itself and the same
		/// Bindings bag, so changes to meta or bindings show in both contexts.
		/// </summary>
		public ExecutionContext CloneForHandler(IStepHandler callback, BinaryBlob response, BinaryBlob handler)
		{
			ExecutionContext clone;
			Item meta;
			Cursor keys;
			object key;
			ExecutionContext result;
			bool skip = callback == null;
			if (skip)
			{
				throw new ConnectorException("newCleanContext", "Callback can't be null.");
			}
			clone = new ExecutionContext(engine, callback, response, handler, this.dataSource, mode);
			meta = GetMeta();
			clone.Items.Add("_meta", meta);
			// The clone's own base meta is popped and replaced with this context's meta, so
			// GetMeta on the clone returns the shared item.
			clone.PopMeta();
			clone.PushMeta(meta);
			clone.Bindings = Bindings;
			keys = objects.GetCursor();
			while (keys.MoveNext())
			{
				key = keys.GetCurrent();
				clone.objects.Add(key, objects.Get(key));
			}
			clone.Listener = Listener;
			result = clone;
			return result;
		}
		/// <summary>
		/// Creates a new service instance for each of three exact names, and returns null for any
		/// other name or for null.
		/// </summary>
		public object CreateService(string name)
		{
			object service;
			bool skip = name == null;
			if (!skip)
			{
				skip = !name.Equals("file.service");
				if (!skip)
				{
					service = new FileService(this);
				}
				else
				{
					skip = !name.Equals("language.service");
					if (!skip)
					{
						service = new LanguageService(this);
					}
					else
					{
						skip = !name.Equals("log.service");
						if (!skip)
						{
							service = new LogService(this);
						}
						else
						{
							service = null;
						}
					}
				}
			}
			else
			{
				service = null;
			}
			return service;
		}
		/// <summary>
		/// Reads the top of the callback stack.
		/// </summary>
		public IStepHandler GetCallback()
		{
			IStepHandler handler = (IStepHandler)this.callbacks.Peek();
			return handler;
		}
		public Item GetInput()
		{
			Item item = (Item)inputs.Peek();
			return item;
		}
		public Item GetMeta()
		{
			Item item = (Item)metas.Peek();
			return item;
		}
		public Item GetOutputItem()
		{
			Item item = (Item)outputs.Peek();
			return item;
		}
		/// <summary>
		/// The four Pop methods swallow any exception from the stack and return null, so a pop with
		/// nothing to remove does not throw.
		/// </summary>
		public IStepHandler PopCallback()
		{
			IStepHandler handler;
			try
			{
				handler = (IStepHandler)this.callbacks.Pop();
			}
			catch (Exception)
			{
				handler = null;
			}
			return handler;
		}
		public Item PopInput()
		{
			Item item;
			try
			{
				item = (Item)inputs.Pop();
			}
			catch (Exception)
			{
				item = null;
			}
			return item;
		}
		public Item PopMeta()
		{
			Item item;
			try
			{
				item = (Item)metas.Pop();
			}
			catch (Exception)
			{
				item = null;
			}
			return item;
		}
		public Item PopOutput()
		{
			Item item;
			try
			{
				item = (Item)outputs.Pop();
			}
			catch (Exception)
			{
				item = null;
			}
			return item;
		}
		/// <summary>
		/// Scans the input values whose names start with "@" and maps them onto Options: format,
		/// mode, callback, chunk size and namespace declarations. Only the first value of each name
		/// is used. Names without "@" are ignored, and the checks run in order, so the first
		/// matching branch wins.
		/// </summary>
		public void ApplyFormat()
		{
			Item input = EnsureItem("_input");
			Item meta = GetMeta();
			ItemList names = input.GetNames("*");
			bool formatGiven = false;
			int index = 0;
			while (index < names.Count())
			{
				string name = (string)names.Get(index);
				string value = (string)input.GetValues(name, true).Get(0);
				bool skip = !name.StartsWith("@");
				if (!skip)
				{
					// @format is rewritten to "@" plus its value and then runs through the same
					// chain, so "@format=json" acts like "@json". A value that matches no branch
					// reaches the formatGiven check below and is used as the format name
					// unchanged.
					skip = !name.Equals("@format");
					if (!skip)
					{
						formatGiven = true;
						name = "@" + value;
					}
					skip = !name.Equals("@html");
					if (!skip)
					{
						this.Options.Format = "html";
					}
					else
					{
						skip = !name.Equals("@html-x");
						if (!skip)
						{
							this.Options.Format = "html";
							Helpers.AddOptions("ex_non_rss", this.Options);
						}
						else
						{
							skip = !name.Equals("@info");
							if (!skip)
							{
								this.Options.Mode = "info";
							}
							else
							{
								skip = !name.Equals("@info-j");
								if (!skip)
								{
									this.Options.Format = "info-j";
									this.Options.Mode = "info";
								}
								else
								{
									skip = !name.Equals("@x-http-method");
									if (!skip)
									{
										// The lowercased method value is stored only when the meta
										// attribute read with an empty name is null, "post" or
										// "get", compared ignoring case.
										string method = meta.GetAttribute("", false);
										skip = method != null && !StringHelper2.EqualsIgnoreCase(method, "post") && !StringHelper2.EqualsIgnoreCase(method, "get");
										if (!skip)
										{
											meta.SetAttribute("data:httpmethod", value.ToLower());
										}
									}
									else
									{
										skip = !name.Equals("@odata");
										if (!skip)
										{
											this.Options.Format = "odata";
										}
										else
										{
											skip = !name.Equals("@odataj");
											if (!skip)
											{
												this.Options.Format = "odata_json";
											}
											else
											{
												skip = !name.Equals("@infoxml");
												if (!skip)
												{
													this.Options.Format = "infoxml";
													this.Options.Mode = "info";
												}
												else
												{
													skip = !name.Equals("@json");
													if (!skip)
													{
														this.Options.Format = "json";
													}
													else
													{
														skip = !name.Equals("@json-x");
														if (!skip)
														{
															this.Options.Format = "json";
															Helpers.AddOptions("ex_non_rss", this.Options);
														}
														else
														{
															// The callback name comes from the value itself,
															// else the first "callback" input value, else the
															// first "jsonp" value, else "jsonpResponse".
															// Example: "@jsonp" with an empty value and
															// callback=cb gives Callback "cb".
															skip = !name.Equals("@jsonp") && !name.Equals("@callback");
															if (!skip)
															{
																this.Options.Format = "jsonp";
																ItemList values;
																skip = !Helpers.IsNullOrEmpty(value);
																if (!skip)
																{
																	values = input.GetValues("callback", true);
																	skip = values == null;
																	if (!skip)
																	{
																		value = (string)values.Get(0);
																	}
																}
																skip = !Helpers.IsNullOrEmpty(value);
																if (!skip)
																{
																	values = input.GetValues("jsonp", true);
																	skip = values == null;
																	if (!skip)
																	{
																		value = (string)values.Get(0);
																	}
																}
																skip = !Helpers.IsNullOrEmpty(value);
																if (!skip)
																{
																	value = "jsonpResponse";
																}
																this.Options.Callback = value;
															}
															else
															{
																skip = !name.Equals("@rss");
																if (!skip)
																{
																	this.Options.Format = "rss";
																}
																else
																{
																	skip = !name.Equals("@csv");
																	if (!skip)
																	{
																		this.Options.Format = "csv";
																	}
																	else
																	{
																		skip = !name.Equals("@console");
																		if (!skip)
																		{
																			this.Options.Format = "console";
																		}
																		else
																		{
																			skip = !name.Equals("@csv-x");
																			if (!skip)
																			{
																				this.Options.Format = "csv";
																				Helpers.AddOptions("ex_non_rss", this.Options);
																			}
																			else
																			{
																				skip = !name.Equals("@tsv");
																				if (!skip)
																				{
																					this.Options.Format = "tsv";
																				}
																				else
																				{
																					skip = !name.Equals("@tsv-x");
																					if (!skip)
																					{
																						this.Options.Format = "tsv";
																						Helpers.AddOptions("ex_non_rss", this.Options);
																					}
																					else
																					{
																						skip = !name.Equals("@ctable");
																						if (!skip)
																						{
																							this.Options.blu = true;
																						}
																						else
																						{
																							skip = !name.Equals("@infocon");
																							if (!skip)
																							{
																								this.Options.Mode = "info";
																								this.Options.Format = "infocon";
																							}
																							else
																							{
																								skip = !name.Equals("@igoogle");
																								if (!skip)
																								{
																									// Only the exact value "info" switches to info mode
																									// and the gadget info format.
																									skip = !value.Equals("info");
																									if (!skip)
																									{
																										this.Options.Mode = "info";
																										this.Options.Format = "googlegadgetinfo";
																									}
																									else
																									{
																										this.Options.b = true;
																									}
																								}
																								else
																								{
																									skip = !name.Equals("@xls");
																									if (!skip)
																									{
																										this.Options.Format = "iqy";
																										this.Options.Mode = "info";
																									}
																									else
																									{
																										skip = !name.Equals("@xls-x");
																										if (!skip)
																										{
																											this.Options.Format = "iqy";
																											this.Options.Mode = "info";
																											Helpers.AddOptions("ex_non_rss", this.Options);
																										}
																										else
																										{
																											skip = !name.Equals("@atom");
																											if (!skip)
																											{
																												this.Options.Format = "atom";
																											}
																											else
																											{
																												skip = !name.Equals("@csize");
																												if (!skip)
																												{
																													this.Options.ChunkSize = value;
																												}
																												else
																												{
																													skip = !name.Equals("@soap");
																													if (!skip)
																													{
																														this.Options.Format = "soap";
																													}
																													else
																													{
																														skip = !name.Equals("@fmtoptions");
																														if (!skip)
																														{
																															Helpers.AddOptions(value, this.Options);
																														}
																														else
																														{
																															skip = !name.Equals("@wsdl");
																															if (!skip)
																															{
																																this.Options.Mode = "info";
																																this.Options.Format = "wsdl";
																															}
																															else
																															{
																																// Exact "@odata" and "@odataj" are caught earlier,
																																// so this prefix test handles only other names
																																// beginning with "@odata".
																																skip = !name.StartsWith("@odata");
																																if (!skip)
																																{
																																	this.Options.Format = "odata";
																																}
																																else
																																{
																																	skip = !name.StartsWith("@dsdefault");
																																	if (!skip)
																																	{
																																		this.Options.Format = "dsdefault";
																																	}
																																	else
																																	{
																																		skip = !name.Equals("@phone");
																																		if (!skip)
																																		{
																																			this.Options.Format = "phone";
																																		}
																																		else
																																		{
																																			skip = !name.Equals("@phoneinfo");
																																			if (!skip)
																																			{
																																				this.Options.Format = "phoneinfo";
																																				this.Options.Mode = "info";
																																			}
																																			else
																																			{
																																				skip = !name.Equals("@" + Constants.R);
																																				if (!skip)
																																				{
																																					this.Options.x = value;
																																				}
																																				else
																																				{
																																					skip = !formatGiven;
																																					if (!skip)
																																					{
																																						this.Options.Format = value;
																																					}
																																					else
																																					{
																																						// An "@ns:" name becomes the same name=value text as
																																						// in the "@xmlns:" branch by putting "xml" before
																																						// its tail. The parsed declaration is added to the
																																						// input only when a name results.
																																						skip = !name.StartsWith("@ns:");
																																						if (!skip)
																																						{
																																							KeyValue declaration = new KeyValue();
																																							declaration.Parse("xml" + StringHelper2.Substring(name, 1) + "=" + value);
																																							skip = declaration.Name == null;
																																							if (!skip)
																																							{
																																								input.DeclareNamespace(declaration.Name, declaration.Value);
																																							}
																																						}
																																						else
																																						{
																																							skip = !name.StartsWith("@xmlns:");
																																							if (!skip)
																																							{
																																								KeyValue declaration = new KeyValue();
																																								declaration.Parse(StringHelper2.Substring(name, 1) + "=" + value);
																																								skip = declaration.Name == null;
																																								if (!skip)
																																								{
																																									input.DeclareNamespace(declaration.Name, declaration.Value);
																																								}
																																							}
																																							else
																																							{
																																								// Any other "@" name reaches SetAttribute with a
																																								// null list.
																																								input.SetAttribute(name, (ItemList)null);
																																							}
																																						}
																																					}
																																				}
																																			}
																																		}
																																	}
																																}
																															}
																														}
																													}
																												}
																											}
																										}
																									}
																								}
																							}
																						}
																					}
																				}
																			}
																		}
																	}
																}
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
				index++;
			}
		}
		public void PushCallback(IStepHandler handler)
		{
			this.callbacks.Push(handler);
		}
		public void PushInput(Item item)
		{
			inputs.Push(item);
		}
		/// <summary>
		/// Hands the item to the handler on top of the callback stack; InvokeTopCallback, below,
		/// uses the entry at index 0 instead.
		/// </summary>
		public void InvokeCallback(Item item)
		{
			IStepHandler handler = GetCallback();
			handler.HandleItem(this, item);
		}
		public void InvokeTopCallback(Item item)
		{
			IStepHandler handler = (IStepHandler)this.callbacks.GetAt(0);
			handler.HandleItem(this, item);
		}
		public void PushMeta(Item item)
		{
			metas.Push(item);
		}
		public void PushOutput(Item item)
		{
			outputs.Push(item);
		}
		/// <summary>
		/// Inserts at index 0 of the callback stack, the same index InvokeTopCallback reads.
		/// </summary>
		public void InsertCallback(IStepHandler handler)
		{
			this.callbacks.Insert(handler, 0);
		}
		public void SetPhase(int phase)
		{
			Phase = phase;
		}
		public void SetHandlerBlob(BinaryBlob blob)
		{
			Handler = blob;
		}
		public BinaryBlob GetHandlerValue()
		{
			BinaryBlob blob = Handler;
			return blob;
		}
		public RequestOptions GetOptions()
		{
			RequestOptions options = this.Options;
			return options;
		}
		/// <summary>
		/// Looks up a named object case-insensitively by upper-casing the name; a null name or an
		/// unknown key yields null.
		/// </summary>
		public object GetObject(string name)
		{
			string key;
			object value;
			bool found = name != null;
			if (!found)
			{
				value = null;
			}
			else
			{
				key = name.ToUpper();
				found = objects.ContainsKey(key);
				if (!found)
				{
					value = null;
				}
				else
				{
					value = objects.Get(key);
				}
			}
			return value;
		}
		/// <summary>
		/// Stores a named object under the upper-cased name. A null value removes any existing
		/// entry instead of storing null, and a null name throws.
		/// </summary>
		public void SetObject(string name, object value)
		{
			string key;
			bool present = name != null;
			if (!present)
			{
				throw new ConnectorException("mirorel:setObject", "The 'objName' can not be null.");
			}
			key = name.ToUpper();
			present = value != null;
			if (!present)
			{
				present = objects.ContainsKey(key);
				if (present)
				{
					objects.Remove(key);
				}
			}
			else
			{
				objects.Add(key, value);
			}
		}
	}
}
