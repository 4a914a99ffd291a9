/*
 * Pushes parser frames onto a stack capped at 100 entries; on overflow it unwinds the stack,
 * reports "parser stack overflow" and flags the saved node.
 */
using System.Diagnostics;
using System.Data.Common;

namespace SshTransport
{
  internal partial class ParseStack
  {
    private static void HandleStackOverflow(ParseStack.ParserState state, ParseStack.Continuation continuation)
    {
      ParseStack.ParseNode node = state.u;
      // Undo the increment from PushFrame first, since no frame was stored at that index.
      --state.l;
      while (state.l >= 0)
      {
        ParseStack.wE(state);
      }
      ParseStack.fh<ParseStack.Continuation>(continuation);
      ParseStack.oX(node, "parser stack overflow", new object[0]);
      node.I = 1;
      state.u = node;
    }

    private static void PushFrame(ParseStack.ParserState state, int stateNumber, int major, ParseStack.Continuation continuation)
    {
      ParseStack.StackFrame frame = new ParseStack.StackFrame();
      ++state.l;
      // A push that would reach index 100 takes the overflow path and stores no frame.
      if (state.l >= 100)
      {
        ParseStack.HandleStackOverflow(state, continuation);
      }
      else
      {
        state.y[state.l] = frame;
        frame.U = stateNumber;
        frame.N = major;
        frame.H = continuation;
      }
    }
  }
}
