/*
 * Holds a helper that returns the default flag, which is always false.
 */
namespace ODataProvider
{
    static class FlagHelper  {
        public static bool GetDefaultFlag()
        {
            bool b;
            b = false;
            return b;
        }
    }
}
