/*
 * Adapter around a HashEngine that sets fixed defaults, including the algorithm names "3DES" and
 * "SHA256". It passes Transform calls straight to the engine, rethrowing engine failures as
 * NativeErrorException. Status, detail and name/value callbacks are forwarded to the optional
 * listener.
 */
using System;
using FacebookConnector;


namespace FacebookConnector
{
	internal class EncryptionWrapper : HashBase, System.IDisposable
	{
		
		public EncryptionWrapper() : this(null)
		{
			
		}
		
		public EncryptionWrapper(IHashListener listener) : this(listener, null)
		{
			
		}
		private HashEngine engine = null;
		private IHashListener listener = null;
		
		public EncryptionWrapper(IHashListener listener, object context) : base()
		{
			this.listener = listener;
			try
			{
				// The strings "3DES" and "SHA256" are given to two different engine members. Any
				// EngineException during setup is ignored and skips the assignments that follow
				// it.
				this.engine = new HashEngine(this, context == null?this:context);
				this.engine.E(true);
				this.engine.P("3DES");
				this.engine.F(true);
				this.engine.T(false);
				this.engine.ll("");
				this.engine.lh(new byte[0]);
				this.engine.y("");
				this.engine.lU("");
				this.engine.d("SHA256");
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
		
		public string GetResult()
		{
			// GetResult reads through G() and calls rI() on that result with no exception
			// wrapping.
			string result = this.engine.G().rI();
			return result;
		}
		
		public string Transform(string input)
		{
			try
			{
				return this.engine.O(input);
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public virtual void OnStatus(int code, string message)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.T(code, message);
			}
		}
		
		public virtual void OnDetail(string name, string value, string detail)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.h(name, value, detail);
			}
		}
		
		public virtual void OnNamedValue(string name, string value)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.n(name, value);
			}
		}
	}
}
