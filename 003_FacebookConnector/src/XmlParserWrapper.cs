/*
 * Adapter around an XmlParserEngine. Setters and actions pass values to the engine and rethrow
 * EngineException as FileException. The path getters and the three indexed collections read the
 * engine directly without wrapping. Callbacks from the engine arrive at the virtual On* methods,
 * which forward to the optional IXmlParserListener, so a subclass can override them or a listener
 * can receive them. Dispose frees the engine and leaves the field null.
 */
using System;
using FacebookConnector;


namespace FacebookConnector
{
	/// <summary>
	/// Wraps a XmlParserEngine and exposes three item collections by index, converting engine
	/// failures in setters and actions to FileException.
	/// </summary>
	internal class XmlParserWrapper : XmlParserBase, System.IDisposable
	{
		
		public XmlParserWrapper() : this(null)
		{
			
		}
		
		public XmlParserWrapper(IXmlParserListener listener) : this(listener, null)
		{
			
		}
		private XmlParserEngine engine = null;
		private IXmlParserListener listener = null;
		
		public XmlParserWrapper(IXmlParserListener listener, object context) : base()
		{
			this.listener = listener;
			try
			{
				// bO, bW and bH start as true and bd starts as the empty string. An
				// EngineException ends setup silently and skips the remaining values.
				engine = new XmlParserEngine(this, context == null?this:context);
				engine.bO(true);
				engine.bW(true);
				engine.bH(true);
				engine.bd("");
			}
			catch (EngineException)
			{
				
			}
		}
		
		public void Dispose()
		{
			// A second Dispose finds engine null and does nothing.
			bool disposed = engine == null;
			if (!disposed)
			{
				engine.Dispose();
				engine = null;
			}
		}
		
		public void SetRecursive(bool recursive)
		{
			try
			{
				// This is the same engine member the constructor sets to true.
				engine.bO(recursive);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		/// <summary>
		/// The first collection holds XmlNamespaceItem objects; counts and items are fetched from the
		/// engine on every call.
		/// </summary>
		public int GetFirstCount()
		{
			int count = (engine.oE()).Count;
			return count;
		}
		
		public string GetFirstNameAt(int index)
		{
			// Casts the element to XmlNamespaceItem, so a different element type raises
			// InvalidCastException rather than FileException.
			string value = ((XmlNamespaceItem) engine.oE()[index]).A();
			return value;
		}
		
		public string GetFirstValueAt(int index)
		{
			string value = ((XmlNamespaceItem) engine.oE()[index]).H();
			return value;
		}
		
		public void SetSecondFlag(bool flag)
		{
			try
			{
				// This is the same engine member the constructor sets to true.
				engine.bH(flag);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public int GetSecondCount()
		{
			int count = (engine.oI()).Count;
			return count;
		}
		
		public string GetSecondNameAt(int index)
		{
			// The second collection holds ArchiveItem objects, the same item type ArchiveWrapper
			// reads. Each getter re-fetches oI() and casts the element at index.
			string value = ((ArchiveItem) engine.oI()[index]).V();
			return value;
		}
		
		public string GetSecondValueAt(int index)
		{
			string value = ((ArchiveItem) engine.oI()[index]).d();
			return value;
		}
		
		public string GetSecondTypeAt(int index)
		{
			string value = ((ArchiveItem) engine.oI()[index]).S();
			return value;
		}
		
		public string GetSecondPathAt(int index)
		{
			string value = ((ArchiveItem) engine.oI()[index]).j();
			return value;
		}
		
		/// <summary>
		/// The third collection holds XmlElementItem objects, and every field, including size and
		/// date, comes back as a string.
		/// </summary>
		public int GetThirdCount()
		{
			int count = (engine.oG()).Count;
			return count;
		}
		
		public string GetThirdNameAt(int index)
		{
			// Each third-collection getter fetches oG() again and casts to XmlElementItem before
			// reading one field.
			string value = ((XmlElementItem) engine.oG()[index]).N();
			return value;
		}
		
		public string GetThirdOwnerAt(int index)
		{
			string value = ((XmlElementItem) engine.oG()[index]).O();
			return value;
		}
		
		public string GetThirdSizeAt(int index)
		{
			string value = ((XmlElementItem) engine.oG()[index]).P();
			return value;
		}
		
		public string GetThirdDateAt(int index)
		{
			string value = ((XmlElementItem) engine.oG()[index]).M();
			return value;
		}
		
		public string GetRootPath()
		{
			// The path getters return the engine's string unchanged. Because they sit outside any
			// try block, an EngineException here is not converted to FileException.
			string path = engine.oz();
			return path;
		}
		
		public string GetHomePath()
		{
			string path = engine.FU();
			return path;
		}
		
		public string GetWorkingPath()
		{
			string path = engine.Fo();
			return path;
		}
		
		public string GetParentPath()
		{
			string path = engine.FI();
			return path;
		}
		
		public void SetCurrentPath(string path)
		{
			try
			{
				// Same engine member the constructor initialises with the empty string.
				engine.bd(path);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public string GetTempPath()
		{
			string path = engine.FF();
			return path;
		}
		
		public string GetRemotePath()
		{
			string path = engine.oN();
			return path;
		}
		
		public string GetLocalPath()
		{
			string path = engine.Fl();
			return path;
		}
		
		public string Resolve(string path)
		{
			try
			{
				// Resolve and Normalize call the engine's q and O respectively, each taking and
				// returning a path string.
				return engine.q(path);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public string Normalize(string path)
		{
			try
			{
				return engine.O(path);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public bool IsValidPath(string path)
		{
			try
			{
				return engine.bm(path);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public void ChangeDirectory(string path)
		{
			try
			{
				engine.T(path);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public void Clear()
		{
			try
			{
				engine.oF();
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public virtual void OnCreate(string path)
		{
			// Without a listener the event is dropped.
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.mi(path);
			}
		}
		
		public virtual void OnDelete(string path)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.mw(path);
			}
		}
		
		public virtual void OnMove(string source, string target, string detail, bool overwrite)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.v(source, target, detail, overwrite);
			}
		}
		
		public virtual void OnCopy(string path)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.mB(path);
			}
		}
		
		public virtual void OnStatus(int code, string message)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.te(code, message);
			}
		}
		
		public virtual void OnList(string path, string[] entries)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.th(path, entries);
			}
		}
		
		public virtual void OnLink(string path)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.mf(path);
			}
		}
		
		public virtual void OnUnlink(string path)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.mD(path);
			}
		}
		
		public virtual void OnTouch(string path)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.ma(path);
			}
		}
		
		public virtual void OnRename(string source, string target)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.tR(source, target);
			}
		}
		
		public virtual void OnTransfer(string source, string target, string detail, bool overwrite)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				// OnMove and OnTransfer take the same four arguments but reach different listener
				// members.
				listener.e(source, target, detail, overwrite);
			}
		}
		
		public virtual void OnAttach(string source, string target)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.tJ(source, target);
			}
		}
	}
}
