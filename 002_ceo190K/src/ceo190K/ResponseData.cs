using EvdeFen.Sql;

namespace ceo190K {
    /// <summary>
    /// Holds one response body as raw bytes or text, plus the HttpExchange connection it came from.
    /// </summary>
    internal sealed class ResponseData {
        internal byte[] Bytes = null;
        internal string Text = null;
        internal HttpExchange Connection = null;
    }
}
