/*
 * Builds an ArgumentWrapper over a new PropertyBag, calls s(true) on it, and returns it cast to
 * BuilderState.
 */
namespace ODataProvider
{
    internal class SessionFactory
    {
        public static BuilderState CreateSession()
        {
            PropertyBag bag = new PropertyBag();
            ArgumentWrapper builder = new ArgumentWrapper(bag);
            builder.s(true);
            return (BuilderState) builder;
        }
    }
}
