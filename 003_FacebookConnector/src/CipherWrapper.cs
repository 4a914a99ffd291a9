/*
 * Adapter around a CipherEngine, built the same way as the other engine wrappers: the constructor
 * applies fixed starting values and swallows engine errors. Data goes in through Feed, Finish ends
 * the run, and the engine's result is read back with GetOutput. Setters and actions rethrow
 * EngineException as NativeErrorException. Message and progress callbacks are forwarded to the
 * optional listener.
 */
using System;
using FacebookConnector;


namespace FacebookConnector
{
	internal class CipherWrapper : EngineBase, System.IDisposable
	{
		
		public CipherWrapper() : this(null)
		{
			
		}
		
		public CipherWrapper(IEngineListener listener) : this(listener, null)
		{
			
		}
		private CipherEngine engine = null;
		private IEngineListener listener = null;
		
		public CipherWrapper(IEngineListener listener, object context) : base()
		{
			this.listener = listener;
			try
			{
				// Starts with level 2 and empty byte arrays. Any EngineException during this setup
				// is discarded.
				this.engine = new CipherEngine(this, context == null?this:context);
				this.engine.y(2);
				this.engine.S(true);
				this.engine.u("");
				this.engine.k(new byte[0]);
				this.engine.C(new byte[0]);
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
		
		public void SetLevel(int level)
		{
			try
			{
				this.engine.y(level);
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public void SetAllowed(bool allowed)
		{
			try
			{
				this.engine.S(allowed);
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public byte[] GetOutput()
		{
			// GetOutput is not wrapped, so engine errors here propagate as they are.
			byte[] output = this.engine.d();
			return output;
		}
		
		public void Feed(byte[] buffer, int offset, int count)
		{
			try
			{
				// buffer, offset and count go through BufferUtil.b, and the engine receives that
				// result instead of the raw array.
				this.engine.k(BufferUtil.b(buffer, offset, count));
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public void Finish()
		{
			try
			{
				this.engine.E();
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public virtual void OnMessage(int code, string message)
		{
			bool noListener = this.listener == null;
			if (!noListener)
			{
				this.listener.f(code, message);
			}
		}
		
		public virtual void OnProgress(long position, int percent)
		{
			bool noListener = this.listener == null;
			if (!noListener)
			{
				this.listener.i(position, percent);
			}
		}
	}
}
