/*
 * Static constructor sets inherited fields g, N, B to 0, 1, 2.
 */
namespace Twitter.Connector
{
  internal sealed class StreamState : StreamStateBase
  {
    static StreamState()
    {
      g = 0;
      N = 1;
      B = 2;
    }
  }
}
