using System;
using System.Collections.Generic;

namespace FacebookConnector
{
	// Types that the part's interfaces of the socket, row-set and template components name
	// (IConnectionCommands, IStreamReader, IRowSet ..., INodeFactory, IErrorSink ...) and that stand
	// nowhere in its source. Their callers use no member of them: each is the type alone.

	/// <summary>A row, as the row-set interfaces hand it (GetRow, GetRows, GetTable).</summary>
	internal interface IRowData
	{
	}

	/// <summary>A row set opened by name (IConnectionCommands.Open).</summary>
	internal interface IRowSetHandle
	{
	}

	/// <summary>A table opened from bytes (IConnectionCommands.OpenTable).</summary>
	internal interface IRowTableHandle
	{
	}

	/// <summary>A session of the connection commands (CreateSession, Connect).</summary>
	internal interface ICommandSession
	{
	}

	/// <summary>The options a connection is made with (Connect, Reconnect).</summary>
	internal interface IConnectOptions
	{
	}

	/// <summary>The handler of the connection commands (SetHandler).</summary>
	internal interface IConnectionCommandsHandler
	{
	}

	/// <summary>The handler of the stream reader (IStreamReader.SetHandler).</summary>
	internal interface IStreamReaderHandler
	{
	}

	/// <summary>The three status codes that StatusCodes sets: v, G and f.</summary>
	internal class StatusCodesBase
	{
		protected internal static int v;
		protected internal static int G;
		protected internal static int f;
	}


	/// <summary>An error a component reports to its listener (OnError, OnClose, OnTimeout, SetError).</summary>
	internal class ProviderException : ConnectorException
	{
		public ProviderException(string code, string message) : base(code, message)
		{
		}
	}

	/// <summary>A path a filter is matched on (IFilter).</summary>
	internal class PathHelper
	{
	}

	/// <summary>A tag of the template language (IJoinWriter).</summary>
	internal class TagElement
	{
	}

	/// <summary>A node a node factory makes (INodeFactory, NamespaceRegistry).</summary>
	internal class FactoryNode
	{
	}

	/// <summary>The parent of a child node factory (INodeFactoryWithChild).</summary>
	internal class NodeFactoryParent
	{
	}

	/// <summary>A compound filter node (IFilterEvaluator).</summary>
	internal class CompoundNode
	{
	}

	/// <summary>An entry of a file store listing (IFileStore.List).</summary>
	internal class FileEntry
	{
	}


	/// <summary>The schema of a table a replication log is begun for (ChangeListener.BeginReplicationLog).</summary>
	internal class TableSchema
	{
	}
}
