using System;

namespace SshTransport
{
	/// <summary>
	/// The parser stack the statement parser pushes its frames on (PushFrame): a state holds the
	/// frames (y), the index of the top one (l, -1 when empty) and the node being parsed (u); a
	/// frame holds its state number (U), its major symbol (N) and the continuation of the caller
	/// (H). wE pops a frame, fh hands a continuation back, oX records an error on a node.
	/// </summary>
	internal partial class ParseStack
	{
		internal sealed class ParserState
		{
			public ParseNode u;
			public int l = -1;
			public StackFrame[] y = new StackFrame[100];
		}

		internal sealed class StackFrame
		{
			public int U;
			public int N;
			public Continuation H;
		}

		/// <summary>What the caller of the parser runs when a frame is done.</summary>
		internal class Continuation
		{
			public Action Resume;
		}

		/// <summary>A node of the parse: I is 1 once it failed, Error the message.</summary>
		internal sealed class ParseNode
		{
			public int I;
			public string Error;
		}

		internal static void wE(ParserState state)
		{
			state.y[state.l] = null;
			state.l--;
		}

		/// <summary>Hands the continuation back to its caller, which goes on with the (failed) parse.</summary>
		internal static void fh<T>(T continuation) where T : Continuation
		{
			if (continuation != null && continuation.Resume != null) continuation.Resume();
		}

		internal static void oX(ParseNode node, string format, object[] arguments)
		{
			if (node != null) node.Error = string.Format(format, arguments);
		}
	}
}
