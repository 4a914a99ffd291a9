/*
 * Holds at most one pending call for a ProtocolHandler and makes that call later while holding the
 * owner's lock. Each Queue method stores an action code and the arguments that action needs.
 * Dispatch locks the object taken from the owner's dny field, takes and clears the code, and calls
 * the matching handler method with the stored arguments. IsIdle reports whether any code is still
 * waiting.
 */
namespace GoogleSheets
{
    internal sealed class ActionDispatcher
    {
        /// <summary>
        /// Takes the owner's dny object as its lock, so Dispatch cannot run while any other code
        /// holds a lock on that same object.
        /// </summary>
        internal ActionDispatcher(ProtocolHandler owner)
        {
            this.handler = owner;
            this.syncRoot = owner.dny;
        }

        /// <summary>
        /// Queue methods take no lock and overwrite pendingAction. A second Queue call before
        /// Dispatch replaces the first action, and argument fields the new action does not use keep
        /// their old values.
        /// </summary>
        internal void QueueCompletion(ComponentException exception)
        {
            this.pendingAction = 4;
            this.error = exception;
        }

        internal void QueueNamedAction(string actionName, ComponentException exception)
        {
            this.pendingAction = 7;
            this.name = actionName;
            this.error = exception;
        }

        internal void QueueFinalization(ComponentException exception)
        {
            this.pendingAction = 5;
            this.error = exception;
        }

        internal void QueueDataWrite(byte[] buffer, string first, string second, string value, bool[] options)
        {
            this.pendingAction = 3;
            this.data = buffer;
            this.firstText = first;
            this.secondText = second;
            this.text = value;
            this.flags = options;
        }

        internal void QueueTextWrite(string value)
        {
            this.pendingAction = 2;
            this.text = value;
        }

        internal void QueueReset(ComponentException exception)
        {
            this.pendingAction = 8;
            this.error = exception;
            this.firstArgument = null;
            this.secondArgument = null;
        }

        internal void Dispatch()
        {
            int action;
            object lockObject;
            System.Threading.Monitor.Enter(lockObject = this.syncRoot);
            try
            {
                action = this.pendingAction;
                // The code is cleared before the handler runs. An action the handler queues during
                // its call therefore stays pending, and a handler that throws is not called again
                // by the next Dispatch.
                this.pendingAction = 0;

                // Code 0, or any code without a case here, makes no handler call, but the
                // XmppHashUtil.p call after the switch still runs.
                switch (action)
                {
                    case 2:
                        this.handler.RU(this.text);
                        break;
                    case 3:
                        this.handler.C(this.data, this.firstText, this.secondText, this.text, this.flags);
                        break;
                    case 6:
                        this.handler.t(this.error, this.firstArgument, this.secondArgument);
                        break;
                    case 8:
                        this.handler.Rx(this.error);
                        break;
                    case 4:
                        this.handler.RR(this.error);
                        break;
                    case 7:
                        this.handler.y(this.name, this.error);
                        break;
                    case 5:
                        this.handler.Ry(this.error);
                        break;
                }

                XmppHashUtil.p(this.syncRoot);
            }
            finally
            {
                // Releasing the lock in finally frees it even when a handler method throws.
                System.Threading.Monitor.Exit(lockObject);
            }
        }

        internal bool IsIdle()
        {
            // Reads the code without taking the lock.
            bool idle = this.pendingAction == 0;
            return idle;
        }

        private ProtocolHandler handler;
        private object syncRoot;
        private int pendingAction;
        private ComponentException error;
        private string name;
        private object firstArgument;
        private object secondArgument;
        private byte[] data;
        private string firstText;
        private string secondText;
        private string text;
        private bool[] flags;
    }
}
