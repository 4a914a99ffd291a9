/*
 * Adapter around a FileEngine. The constructor sets fixed starting values, including the text
 * "0755" and the number 1. Write, setters, Process and Flush forward to the engine, with each
 * EngineException rethrown as FileException. ReadAll is not wrapped. Progress and action callbacks
 * go to the optional listener.
 */
using System;
using FacebookConnector;


namespace FacebookConnector
{
	internal class FileWrapper : FileBase, System.IDisposable
	{
		
		public FileWrapper() : this(null)
		{
			
		}
		
		public FileWrapper(IFileListener listener) : this(listener, null)
		{
			
		}
		private FileEngine engine = null;
		private IFileListener listener = null;
		
		public FileWrapper(IFileListener listener, object context) : base()
		{
			this.listener = listener;
			try
			{
				// The wrapper acts as its own context when none is given. An EngineException here
				// ends setup silently.
				this.engine = new FileEngine(this, context == null?this:context);
				this.engine.G("");
				this.engine.N("");
				this.engine.d("");
				this.engine.S(0);
				this.engine.Td("0755");
				this.engine.I(false);
				this.engine.M(1);
			}
			catch (EngineException)
			{
				
			}
		}
		
		public void Dispose()
		{
			bool disposed = this.engine == null;
			if (!disposed)
			{
				this.engine.Dispose();
				this.engine = null;
			}
		}
		
		public void Write(byte[] data)
		{
			try
			{
				this.engine.x(data);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public byte[] ReadAll()
		{
			byte[] data = this.engine.S();
			return data;
		}
		
		public void SetName(string name)
		{
			try
			{
				this.engine.N(name);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public void SetSize(int size)
		{
			try
			{
				this.engine.S(size);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public void SetEnabled(bool enabled)
		{
			try
			{
				this.engine.I(enabled);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public string Process(string input)
		{
			try
			{
				// Process and Flush call two overloads of the engine's O, one taking a string and
				// returning one, the other taking no arguments.
				return this.engine.O(input);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public void Flush()
		{
			try
			{
				this.engine.O();
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		/// <summary>
		/// Forwarded only if a listener was supplied at construction.
		/// </summary>
		public virtual void OnProgress(int code, string message)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.G(code, message);
			}
		}
		
		public virtual void OnAction(int action)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.e(action);
			}
		}
	}
}
