/*
 * Wraps one object reference for IValueHolder: GetValue returns it until Release sets it to null,
 * after which GetValue returns null.
 */
namespace Twitter.Connector
{
    using EvdeFen.CLR.ServiceInterface.Entry;

    internal sealed class ValueHolder : IValueHolder
    {
        private object value;

        public ValueHolder(object oObject)
        {
            this.value = oObject;
        }

        public void Release()
        {
            this.value = null;
        }

        public object GetValue()
        {
            return this.value;
        }
    }
}
