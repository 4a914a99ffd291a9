/*
 * Adapter that owns an ArchiveEngine, hands it this object as owner, and passes its getters,
 * setters and actions through by name. Setters and Refresh wrap any EngineException in a
 * FileException. Plain getters call the engine outside any try block, so engine errors reach the
 * caller unwrapped. The engine calls the virtual On* methods back, and each one forwards to the
 * optional IArchiveListener only when one was supplied, so subclasses can override them instead.
 * Dispose releases the engine, after which every other member fails on the null field.
 */
using System;
using FacebookConnector;


namespace FacebookConnector
{
	internal class ArchiveWrapper : ArchiveBase, System.IDisposable
	{
		
		public ArchiveWrapper() : this(null)
		{
			
		}
		
		public ArchiveWrapper(IArchiveListener listener) : this(listener, null)
		{
			
		}
		private ArchiveEngine engine = null;
		private IArchiveListener listener = null;
		
		/// <summary>
		/// When context is null, the wrapper itself is given to the engine as context. The fixed
		/// starting values are applied in order. An EngineException stops the remaining assignments
		/// silently, and if it comes from the engine's own constructor it leaves engine null.
		/// </summary>
		public ArchiveWrapper(IArchiveListener listener, object context) : base()
		{
			this.listener = listener;
			try
			{
				engine = new ArchiveEngine(this, context == null?this:context);
				engine.r(true);
				engine.d("");
				engine.P("");
				engine.E("");
				engine.W("");
				engine.y(false);
				engine.S(true);
				engine.T("");
				engine.z("");
				engine.q("");
				engine.dr("");
				engine.j("");
			}
			catch (EngineException)
			{
				
			}
		}
		
		public void Dispose()
		{
			// Clearing the field after disposing makes a second Dispose call a no-op.
			bool disposed = engine == null;
			if (!disposed)
			{
				engine.Dispose();
				engine = null;
			}
		}
		
		public void SetFlag(bool flag)
		{
			try
			{
				engine.r(flag);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public void SetName(string name)
		{
			try
			{
				engine.d(name);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public int GetCount()
		{
			// The collection is fetched from the engine on each call, so the count reflects the
			// engine's state at that moment.
			int count = (engine.M()).Count;
			return count;
		}
		
		public string GetValueAt(int index)
		{
			// Casts the element at index to ArchiveItem. An element of another type raises
			// InvalidCastException rather than a FileException.
			string value = ((ArchiveItem) engine.M()[index]).V();
			return value;
		}
		
		public string GetKeyAt(int index)
		{
			string key = ((ArchiveItem) engine.M()[index]).j();
			return key;
		}
		
		public string GetCurrentPath()
		{
			string path = engine.y();
			return path;
		}
		
		public void SetPath(string path)
		{
			try
			{
				engine.q(path);
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public string GetLabel()
		{
			string label = engine.S();
			return label;
		}
		
		public void Refresh()
		{
			try
			{
				engine.H();
			}
			catch (EngineException error)
			{
				throw new FileException(error);
			}
		}
		
		public virtual void OnOpen(string name)
		{
			// Shared by every callback: with no listener, the event is dropped and nothing else
			// happens.
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.V(name);
			}
		}
		
		public virtual void OnClose(string name)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.e(name);
			}
		}
		
		public virtual void OnCopy(string source, string target, string detail, bool overwrite)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				// OnMove below has the same four-argument shape but calls a different listener
				// member, so the two must not be swapped.
				listener.I(source, target, detail, overwrite);
			}
		}
		
		public virtual void OnDelete(string name)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.q(name);
			}
		}
		
		public virtual void OnStatusText(int code, string message)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.M(code, message);
			}
		}
		
		public virtual void OnBatch(string name, string[] items)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.b(name, items);
			}
		}
		
		public virtual void OnRemove(string name)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.u(name);
			}
		}
		
		public virtual void OnRename(string name)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.n(name);
			}
		}
		
		public virtual void OnRefresh(string name)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.R(name);
			}
		}
		
		public virtual void OnLink(string source, string target)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.c(source, target);
			}
		}
		
		public virtual void OnMove(string source, string target, string detail, bool overwrite)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.X(source, target, detail, overwrite);
			}
		}
		
		public virtual void OnAttach(string source, string target)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.X(source, target);
			}
		}
		
		public virtual void OnLock(string name)
		{
			bool noListener = listener == null;
			if (!noListener)
			{
				listener.L(name);
			}
		}
	}
}
