/*
 * Keeps named TokenStoreBase entries in a string-keyed dictionary and runs them all at once.
 * RunAll calls Aw on every entry, logs any exception at level 4 through the optional logger and
 * moves on, then clears the dictionary, so a registered entry runs at most once per registration.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;
    using System;

    internal class TaskRegistry : BatchManager
    {
        public TaskRegistry(ILogger a)
        {
            this.tasks = new StringDictionary<string, TokenStoreBase>();
            this.logger = a;
        }

        public override void RunAll()
        {
            KeyEnumerator keys = this.tasks.b();
            while (keys.Dn())
            {
                TokenStoreBase task = this.tasks.e((string) keys.DS());
                try
                {
                    task.Aw();
                }
                catch (Exception exception)
                {
                    if (this.logger != null)
                    {
                        this.logger.Log(4, "", ErrorFormatter.GetMessage(exception));
                    }
                }
            }
            // Entries are cleared even when some of them failed.
            this.tasks.Clear();
        }

        public override TokenStoreBase Find(string a)
        {
            // An unknown name gives null.
            if (this.tasks.ContainsKey(a))
            {
                return this.tasks.e(a);
            }
            return null;
        }

        public void Remove(string a)
        {
            this.tasks.h(a);
        }

        public override void Register(string a, TokenStoreBase b)
        {
            this.tasks.O(a, b);
        }

        private StringDictionary<string, TokenStoreBase> tasks;
        private ILogger logger;
    }
}
