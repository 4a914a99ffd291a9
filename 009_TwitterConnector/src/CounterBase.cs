using System.Resources;
using System.Security.Cryptography;

namespace Twitter.Connector
{
  internal abstract class CounterBase : ConnectorException
  {
    /// <summary>
    /// Returns the inherited field Count unchanged.
    /// </summary>
    public int GetCount()
    {
			int v = this.Count;
			return v;
    }
  }
}
