/*
 * Adapter around a KeyStoreEngine. Key data, key file, store index and password are set through
 * the object returned by engine.O(). Other settings and actions go to the engine directly, and
 * Commit triggers the engine's x(). Every wrapped call rethrows EngineException as
 * NativeErrorException. GetOutput is read without wrapping, and status and progress callbacks
 * reach the optional listener.
 */
using System;
using FacebookConnector;


namespace FacebookConnector
{
	internal class KeyStoreWrapper : KeyStoreBase, System.IDisposable
	{
		
		public KeyStoreWrapper() : this(null)
		{
			
		}
		
		public KeyStoreWrapper(IKeyStoreListener listener) : this(listener, null)
		{
			
		}
		private KeyStoreEngine engine = null;
		private IKeyStoreListener listener = null;
		
		public KeyStoreWrapper(IKeyStoreListener listener, object context) : base()
		{
			this.listener = listener;
			try
			{
				// Starts M at 2 and clears the byte and string values. Setup errors are swallowed,
				// so later calls may meet a null or partly configured engine.
				engine = new KeyStoreEngine(this, context == null?this:context);
				engine.M(2);
				engine.y(new byte[0]);
				engine.G(new byte[0]);
				engine.C("");
				engine.q(new byte[0]);
				engine.d("");
				engine.l(false);
				engine.I(false);
			}
			catch (EngineException)
			{
				
			}
		}
		
		public void Dispose()
		{
			bool disposed = engine == null;
			if (!disposed)
			{
				engine.Dispose();
				engine = null;
			}
		}
		
		public void Reset()
		{
			try
			{
				// Each call passes a fresh ResetRequest to the engine.
				engine.fM(new ResetRequest());
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public void SetKeyData(string data)
		{
			try
			{
				// The string goes through BufferUtil.XG before reaching the engine's O() object.
				engine.O().F(BufferUtil.XG(data));
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public void SetKeyFile(string file)
		{
			try
			{
				engine.O().q(file);
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public void SetStoreIndex(int storeType)
		{
			try
			{
				engine.O().x(storeType);
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		/// <summary>
		/// The EngineExceptions thrown inside are caught below and reach the caller as
		/// NativeErrorException.
		/// </summary>
		public void SetStoreTypeName(string name)
		{
			try
			{
				bool isNull = !(name == null);
				if (!isNull)
				{
					throw new EngineException("The Enum string value can't be null.");
				}
				switch (name.ToUpper())
				{
					case "USER":
					{
						SetStoreIndex(0);
						break;
					}
					
					case "MACHINE":
					{
						SetStoreIndex(1);
						break;
					}
					
					case "PFXFILE":
					{
						SetStoreIndex(2);
						break;
					}
					
					case "PFXBLOB":
					{
						SetStoreIndex(3);
						break;
					}
					
					case "JKSFILE":
					{
						SetStoreIndex(4);
						break;
					}
					
					case "JKSBLOB":
					{
						SetStoreIndex(5);
						break;
					}
					
					case "PEMKEY_FILE":
					{
						SetStoreIndex(6);
						break;
					}
					
					case "PEMKEY_BLOB":
					{
						SetStoreIndex(7);
						break;
					}
					
					case "PUBLIC_KEY_FILE":
					{
						SetStoreIndex(8);
						break;
					}
					
					case "PUBLIC_KEY_BLOB":
					{
						SetStoreIndex(9);
						break;
					}
					
					case "SSHPUBLIC_KEY_BLOB":
					{
						SetStoreIndex(10);
						break;
					}
					
					case "P7BFILE":
					{
						SetStoreIndex(11);
						break;
					}
					
					case "P7BBLOB":
					{
						SetStoreIndex(12);
						break;
					}
					
					case "SSHPUBLIC_KEY_FILE":
					{
						SetStoreIndex(13);
						break;
					}
					
					case "PPKFILE":
					{
						SetStoreIndex(14);
						break;
					}
					
					case "PPKBLOB":
					{
						SetStoreIndex(15);
						break;
					}
					
					case "XMLFILE":
					{
						SetStoreIndex(16);
						break;
					}
					
					case "XMLBLOB":
					{
						SetStoreIndex(17);
						break;
					}
					
					case "JWKFILE":
					{
						SetStoreIndex(18);
						break;
					}
					
					case "JWKBLOB":
					{
						SetStoreIndex(19);
						break;
					}
					
					default:
					{
						throw new EngineException("The Enum string value '" + name + "' is invalid.");
					}
					
				}
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public void SetPassword(string password)
		{
			try
			{
				engine.O().E(password);
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public void SetOption(int option)
		{
			try
			{
				// The constructor also calls M with an int, using 2.
				engine.M(option);
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public byte[] GetOutput()
		{
			byte[] output = engine.y();
			return output;
		}
		
		public void SetInput(string input)
		{
			try
			{
				// The input goes through TextUtil.C together with the value from the no-argument M
				// overload, which is read at call time.
				engine.q(TextUtil.C(input, engine.M()));
			}
			catch (EngineException error)
			{
				throw new NativeErrorException(error);
			}
		}
		
		public void Commit()
		{
			try
			{
				// Errors raised by the engine's x() reach the caller as NativeErrorException.
				engine.x();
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
				listener.a(code, message);
			}
		}
		
		public virtual void OnProgress(long position, int percent)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.e(position, percent);
			}
		}
	}
}
