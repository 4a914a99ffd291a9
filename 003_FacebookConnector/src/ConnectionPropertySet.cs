/*
 * Holds the state of a partial enumerator class: five read-only string arrays, plus the current
 * value, position, length, item array and finished flag used for stepping.
 */
namespace FacebookConnector
{
    internal partial class ConnectionPropertySet : System.Collections.IEnumerator
    {
        internal readonly string[] Headers;
        internal readonly string[] Bodies;
        internal readonly string[] Footers;
        internal readonly string[] Separators;
        internal readonly string[] Tails;
        private string current;
        private int position;
        private int length;
        private readonly string[] items;
        private bool finished;
    }
}
