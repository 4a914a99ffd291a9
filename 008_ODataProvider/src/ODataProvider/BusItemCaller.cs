/*
 * Adapts an ExecutionContext into the CommandArguments surface that script code uses to call
 * operations, run queries, read variables and push results. The constructor wraps the context's
 * work item, variables and result item in ArgumentWrapper objects, and marks the work and result
 * items as outputs. The Call, StartAsync and Query methods unwrap these and other wrappers into
 * PropertyBag values and pass them to context.Call, context.CallAsync or context.Query. Most
 * public overloads are thin entry points that route to a shared Core method taking either an
 * operation name or a ConnectionCommandBase. Results leave through the work item: PushResult hands
 * it to the response handler and then removes its properties.
 */
using System;
using System.Security.Cryptography;
using System.Threading;
namespace ODataProvider
{
    internal sealed class BusItemCaller : CommandArguments
    {
        /// <summary>
        /// Taken from the context by the first constructor; PushResult refuses to run while this is
        /// null.
        /// </summary>
        private IResponseHandler responseHandler = null;
        private ExecutionContext context = null;
        /// <summary>
        /// Variables are never marked with SetOutput(true) here, unlike the work and result items;
        /// the output checks in the Call and StartAsync methods rely on that flag.
        /// </summary>
        private ArgumentWrapper variables = null;
        private ArgumentWrapper resultItem = null;
        private ArgumentWrapper workItem = null;

        /// <summary>
        /// Each of the three items is wrapped only when the context supplies one, so any of these
        /// fields can stay null. Members that use them directly, such as GetVariable, SetProperty
        /// and PushResult, assume the context had that item.
        /// </summary>
        public BusItemCaller(ExecutionContext context)
        {
            this.context = context;
            PropertyBag item = context.GetWorkItem();
            if (item != null)
            {
                workItem = new ArgumentWrapper(item);
                workItem.SetOutput(true);
            }
            item = context.GetVariables();
            if (item != null)
            {
                variables = new ArgumentWrapper(item);
            }
            item = context.GetResultItem();
            if (item != null)
            {
                resultItem = new ArgumentWrapper(item);
                resultItem.SetOutput(true);
            }
            responseHandler = context.GetResponseHandler();
        }

        /// <summary>
        /// Takes wrappers that are already built. workItem and resultItem must be non-null because
        /// SetOutput(true) is called on both, while variables is stored as given.
        /// </summary>
        public BusItemCaller(ExecutionContext context, ArgumentWrapper variables, ArgumentWrapper workItem, ArgumentWrapper resultItem, IResponseHandler responseHandler)
        {
            this.context = context;
            this.workItem = workItem;
            this.workItem.SetOutput(true);
            this.variables = variables;
            this.resultItem = resultItem;
            this.resultItem.SetOutput(true);
            this.responseHandler = responseHandler;
        }

        /// <summary>
        /// Calls by name with no input, callback or outputs; a null name is rejected before it
        /// reaches the context.
        /// </summary>
        public void InvokeOperation(string operation)
        {
            if (operation == null)
            {
                throw new CompileException("mirorel:call", "The operation must be specified.");
            }
            context.Call(operation, null, null, null, null);
        }

        public override void InvokeOperation(ConnectionCommandBase command)
        {
            if (command == null)
            {
                throw new CompileException("mirorel:call", "The operation must be specified.");
            }
            context.Call(command, null, null, null, null);
        }

        public void StartAsync(string operation)
        {
            StartAsyncCore(operation, null, null, null, null);
        }

        public override void CallWithInput(ConnectionCommandBase command, BuilderState input)
        {
            CallSyncCore(null, command, input);
        }

        public void CallWithInput(string operation, BuilderState input)
        {
            CallSyncCore(operation, null, input);
        }

        /// <summary>
        /// At least one of operation or command is needed, and the operation name wins when both
        /// are given. A null input becomes a fresh empty PropertyBag wrapper, so the callee always
        /// receives a bag. Any BuilderState that is not an ArgumentWrapper is rejected, because
        /// only a wrapper can give up its underlying PropertyBag through GetItem.
        /// </summary>
        public void CallSyncCore(string operation, ConnectionCommandBase command, BuilderState input)
        {
            ArgumentWrapper inputItem = null;
            if (operation == null && command == null)
            {
                throw new CompileException("mirorel:call", "The operation must be specified.");
            }
            if (input == null)
            {
                input = new ArgumentWrapper(new PropertyBag());
            }
            if (input is ArgumentWrapper)
            {
                inputItem = (ArgumentWrapper)input;
            }
            else
            {
                throw new CompileException("mirorel:call", "The input item used with the call is not a valid MelmeTro item.");
            }
            if (operation != null)
            {
                context.Call(operation, inputItem.GetItem(), null, null, null);
            }
            else
            {
                context.Call(command, inputItem.GetItem(), null, null, null);
            }
        }

        public void StartAsyncWithInput(string operation, BuilderState input)
        {
            StartAsyncCore(operation, input, null, null, null);
        }

        public void CallWithCallback(string operation, BuilderState input, ScriptSource callback)
        {
            CallWithCallbackCore(operation, null, input, callback);
        }

        public override void CallWithCallback(ConnectionCommandBase command, BuilderState input, ScriptSource callback)
        {
            CallWithCallbackCore(null, command, input, callback);
        }

        /// <summary>
        /// Handles input the same way as CallSyncCore, and also wraps the script callback in a
        /// CallbackHandler that is passed as the handler argument to context.Call.
        /// </summary>
        public void CallWithCallbackCore(string operation, ConnectionCommandBase command, BuilderState input, ScriptSource callback)
        {
            ArgumentWrapper inputItem = null;
            CallbackHandler handler = null;
            if (operation == null && command == null)
            {
                throw new CompileException("mirorel:call", "The operation must be specified.");
            }
            if (input == null)
            {
                input = new ArgumentWrapper(new PropertyBag());
            }
            if (input is ArgumentWrapper)
            {
                inputItem = (ArgumentWrapper)input;
            }
            else
            {
                throw new CompileException("mirorel:call", "The input item used with the call is not a valid MelmeTro item.");
            }
            handler = new CallbackHandler(callback);
            if (operation != null)
            {
                context.Call(operation, inputItem.GetItem(), handler, null, null);
            }
            else
            {
                context.Call(command, inputItem.GetItem(), handler, null, null);
            }
        }

        public void StartAsyncWithCallback(string operation, BuilderState input, ScriptSource callback)
        {
            StartAsyncCore(operation, input, callback, null, null);
        }

        public void CallWithOutput(string operation, BuilderState input, ScriptSource callback, BuilderState output)
        {
            CallWithOutputCore(operation, null, input, callback, output);
        }

        public void CallWithOutput(ConnectionCommandBase command, BuilderState input, ScriptSource callback, BuilderState output)
        {
            CallWithOutputCore(null, command, input, callback, output);
        }

        /// <summary>
        /// Adds an output item to the callback call. A null output is replaced by a fresh bag
        /// marked as output. A supplied output must already report IsOutput(), which CreateItem
        /// arranges for new items and the constructors arrange for the work and result items.
        /// </summary>
        public void CallWithOutputCore(string operation, ConnectionCommandBase command, BuilderState input, ScriptSource callback, BuilderState output)
        {
            ArgumentWrapper inputItem = null;
            ArgumentWrapper outputItem = null;
            CallbackHandler handler;
            if (operation == null && command == null)
            {
                throw new CompileException("mirorel:call", "The operation must be specified.");
            }
            if (input == null)
            {
                input = new ArgumentWrapper(new PropertyBag());
            }
            if (output == null)
            {
                // The default output is flagged here so that it passes the IsOutput check below.
                output = new ArgumentWrapper(new PropertyBag());
                ((ArgumentWrapper)output).SetOutput(true);
            }
            if (input is ArgumentWrapper)
            {
                inputItem = (ArgumentWrapper)input;
            }
            else
            {
                throw new CompileException("mirorel:call", "The input item used with the call is not a valid MelmeTro item.");
            }
            if (output is ArgumentWrapper)
            {
                outputItem = (ArgumentWrapper)output;
            }
            else
            {
                throw new CompileException("mirorel:call", "The input item used with the call is not a valid MelmeTro item.");
            }
            if (!outputItem.IsOutput())
            {
                throw new CompileException("mirorel:call", "Input item cannot be used as an output item for another operation.");
            }
            handler = null;
            handler = new CallbackHandler(callback);
            if (operation != null)
            {
                context.Call(operation, inputItem.GetItem(), handler, outputItem.GetItem(), null);
            }
            else
            {
                context.Call(command, inputItem.GetItem(), handler, outputItem.GetItem(), null);
            }
        }

        public void StartAsyncWithOutputs(string operation, BuilderState input, ScriptSource callback, BuilderState output)
        {
            StartAsyncCore(operation, input, callback, output, null);
        }

        public void CallWithTwoOutputs(string operation, BuilderState input, ScriptSource callback, BuilderState output, BuilderState secondOutput)
        {
            CallWithTwoOutputsCore(operation, null, input, callback, output, secondOutput);
        }

        /// <summary>
        /// Two-output variant of CallWithOutputCore: both outputs get the same defaulting and
        /// output-flag checks, and both bags become the last two context.Call arguments.
        /// </summary>
        public void CallWithTwoOutputsCore(string operation, ConnectionCommandBase command, BuilderState input, ScriptSource callback, BuilderState output, BuilderState secondOutput)
        {
            ArgumentWrapper inputItem = null;
            ArgumentWrapper outputItem = null;
            ArgumentWrapper secondOutputItem = null;
            CallbackHandler handler;
            if (operation == null)
            {
                throw new CompileException("mirorel:call", "The operation must be specified.");
            }
            if (input == null)
            {
                input = new ArgumentWrapper(new PropertyBag());
            }
            if (output == null)
            {
                output = new ArgumentWrapper(new PropertyBag());
                ((ArgumentWrapper)output).SetOutput(true);
            }
            if (secondOutput == null)
            {
                secondOutput = new ArgumentWrapper(new PropertyBag());
                ((ArgumentWrapper)secondOutput).SetOutput(true);
            }
            if (input is ArgumentWrapper)
            {
                inputItem = (ArgumentWrapper)input;
            }
            else
            {
                throw new CompileException("mirorel:call", "The input item used with the call is not a valid MelmeTro item.");
            }
            if (output is ArgumentWrapper)
            {
                outputItem = (ArgumentWrapper)output;
            }
            else
            {
                throw new CompileException("mirorel:call", "The input item used with the call is not a valid MelmeTro item.");
            }
            if (secondOutput is ArgumentWrapper)
            {
                secondOutputItem = (ArgumentWrapper)secondOutput;
            }
            else
            {
                throw new CompileException("mirorel:call", "The input item used with the call is not a valid MelmeTro item.");
            }
            if (!outputItem.IsOutput())
            {
                throw new CompileException("mirorel:call", "Input item cannot be used as an output item for another operation.");
            }
            if (!secondOutputItem.IsOutput())
            {
                throw new CompileException("mirorel:call", "Input item cannot be used as an output item for another operation.");
            }
            handler = null;
            handler = new CallbackHandler(callback);
            if (operation != null)
            {
                context.Call(operation, inputItem.GetItem(), handler, outputItem.GetItem(), secondOutputItem.GetItem());
            }
            else
            {
                context.Call(command, inputItem.GetItem(), handler, outputItem.GetItem(), secondOutputItem.GetItem());
            }
        }

        /// <summary>
        /// Every StartAsync overload comes through here, and it accepts only an operation name.
        /// Unlike the synchronous Core methods, it passes null input or outputs on as null bags
        /// instead of replacing them with empty ones. It also hands the raw ScriptSource to
        /// context.CallAsync without a CallbackHandler. Output wrappers must still report
        /// IsOutput().
        /// </summary>
        public void StartAsyncCore(string operation, BuilderState input, ScriptSource callback, BuilderState output, BuilderState secondOutput)
        {
            if (operation == null)
            {
                throw new CompileException("mirorel:callasync", "The operation must be specified.");
            }
            PropertyBag inputItem = null;
            PropertyBag outputItem = null;
            PropertyBag secondOutputItem = null;
            if (input != null)
            {
                inputItem = ((ArgumentWrapper)input).GetItem();
            }
            if (output != null)
            {
                outputItem = ((ArgumentWrapper)output).GetItem();
            }
            if (secondOutput != null)
            {
                secondOutputItem = ((ArgumentWrapper)secondOutput).GetItem();
            }
            if (output != null && !((ArgumentWrapper)output).IsOutput())
            {
                throw new CompileException("mirorel:call", "Input item cannot be used as an output item for another operation.");
            }
            if (secondOutput != null && !((ArgumentWrapper)secondOutput).IsOutput())
            {
                throw new CompileException("mirorel:call", "Input item cannot be used as an output item for another operation.");
            }
            context.CallAsync(operation, inputItem, callback, outputItem, secondOutputItem);
        }

        /// <summary>
        /// Removes the named property from the work item; PushResult passes "*" here after each
        /// write.
        /// </summary>
        public void DeleteProperty(string name)
        {
            workItem.Remove(name);
        }

        /// <summary>
        /// New items are flagged as output so that script code can pass them as the output of
        /// CallWithOutput or of the StartAsync variants.
        /// </summary>
        public override BuilderState CreateItem()
        {
            PropertyBag bag = new PropertyBag();
            ArgumentWrapper wrapper = new ArgumentWrapper(bag);
            wrapper.SetOutput(true);
            return wrapper;
        }

        public ExecutionContext GetContext()
        {
            return context;
        }

        /// <summary>
        /// The script name for the query is the top of ScriptStack cast to string, so the stack
        /// must hold a string at its top when this is called.
        /// </summary>
        public BuilderState[] QueryItems(string operation, BuilderState input)
        {
            QueryCommand query = new QueryCommand(context, (string)context.ScriptStack.Peek(), operation);
            return RunQuery(query, input, null);
        }

        public BuilderState[] QueryItemsWithFilter(string operation, BuilderState input, BuilderState filter)
        {
            QueryCommand query = new QueryCommand(context, (string)context.ScriptStack.Peek(), operation);
            return RunQuery(query, input, filter);
        }

        /// <summary>
        /// Variable lookups go straight to the variables wrapper, so they need the context to have
        /// supplied variables.
        /// </summary>
        public override string GetVariable(string name)
        {
            return variables.GetValue(name);
        }

        public override string GetVariableAt(string name, int index)
        {
            return variables.GetValueAt(name, index);
        }

        public override int GetVariableIndex(string name)
        {
            return variables.GetIndex(name);
        }

        public override BuilderState GetVariables()
        {
            return variables;
        }

        public BuilderState GetResultItem()
        {
            return resultItem;
        }

        public override BuilderState GetWorkItem()
        {
            return workItem;
        }

        /// <summary>
        /// A null reference comes back as null without consulting ScriptHelper.
        /// </summary>
        public string ResolveReference(string reference)
        {
            string result;
            if (reference == null)
            {
                result = null;
            }
            else
            {
                result = ScriptHelper.ResolveReference(context, reference);
            }
            return result;
        }

        /// <summary>
        /// Writes the current work item as one response item. When the request asks for normalized
        /// output, the result of PropertyBag.Normalize(item, true) is written instead. The removal
        /// in finally runs even when the handler throws.
        /// </summary>
        public override void PushResult()
        {
            if (responseHandler == null)
            {
                throw new CompileException("mirorel:push", "Callback can't be null.");
            }
            try
            {
                PropertyBag item = workItem.GetItem();
                if (context.Request.NormalizeOutput)
                {
                    PropertyBag normalized = PropertyBag.Normalize(item, true);
                    item = normalized;
                }
                responseHandler.WriteItem(context, item);
            }
            finally
            {
                DeleteProperty("*");
            }
        }

        /// <summary>
        /// Sets rss:title and rss:description on the work item, then pushes it as a normal result,
        /// so these values go out together with any properties the item already holds.
        /// </summary>
        public override void PushFeed(string title, string description)
        {
            workItem.SetValue("rss:title", title);
            workItem.SetValue("rss:description", description);
            PushResult();
        }

        public override void SetProperty(string name, string value)
        {
            workItem.SetValue(name, value);
        }

        public void SetPropertyAt(string name, string value, int index)
        {
            workItem.SetValueAt(name, value, index);
        }

        public object GetContextValue(string name)
        {
            return context.GetValue(name);
        }

        public override object GetContextProperty(string name)
        {
            return context.GetProperty(name);
        }

        public override void SetContextValue(string name, object value)
        {
            context.SetValue(name, value);
        }

        public BuilderState[] QueryItems(ConnectionCommandBase command, BuilderState input)
        {
            QueryCommand query = new QueryCommand(context, (string)context.ScriptStack.Peek(), command);
            return RunQuery(query, input, null);
        }

        public BuilderState[] QueryItemsWithFilter(ConnectionCommandBase command, BuilderState input, BuilderState filter)
        {
            QueryCommand query = new QueryCommand(context, (string)context.ScriptStack.Peek(), command);
            return RunQuery(query, input, filter);
        }

        /// <summary>
        /// Unwraps input and filter when they are given, and passes the result item's bag as the
        /// query output if a result item exists. Each row of the returned EventQueue is wrapped in
        /// a new ArgumentWrapper. Three rows give a three-element array, and no rows give an empty
        /// array.
        /// </summary>
        private BuilderState[] RunQuery(QueryCommand query, BuilderState input, BuilderState filter)
        {
            PropertyBag inputItem = null;
            if (input != null)
            {
                inputItem = ((ArgumentWrapper)input).GetItem();
            }
            PropertyBag filterItem = null;
            if (filter != null)
            {
                filterItem = ((ArgumentWrapper)filter).GetItem();
            }
            PropertyBag outputItem = null;
            if (resultItem != null)
            {
                outputItem = resultItem.GetItem();
            }
            EventQueue rows = context.Query(query, inputItem, filterItem, outputItem);
            BuilderState[] items = new BuilderState[rows.Size()];
            for (int i = 0; i < rows.Size(); i++)
            {
                items[i] = new ArgumentWrapper((PropertyBag)rows.ItemAt(i));
            }
            return items;
        }

        /// <summary>
        /// The cursor receives this caller, so it works against the same context and the same
        /// items.
        /// </summary>
        public IItemCursor OpenCursor(ConnectionCommandBase command, BuilderState input)
        {
            return new ItemCursor(this, command, input);
        }

        public IItemCursor OpenCursor(string operation, BuilderState input)
        {
            return new ItemCursor(this, operation, input);
        }
    }
}
