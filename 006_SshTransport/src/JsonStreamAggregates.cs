/*
 * Extends JsonStreamBase so that each mapped element's whole content is captured as one aggregated
 * value. ScanPaths fills pendingKeys with the keys of R, and WriteValue removes them as their
 * values arrive. WriteName starts keyTracker at a mapped path and passes it nested arrays and
 * objects. CloseName closes those levels and, once keyTracker.X() holds, writes the collected text
 * through base.Q.D. CaptureKey, WriteName and CloseName store exceptions in h and then do nothing
 * while h is set.
 */
namespace SshTransport
{
	using System;

	internal class JsonStreamAggregates : JsonStreamBase
	{
		/// <summary>
		/// Whether names are processed even when the current row check fails. </summary>
		private bool forceProcess;

		/// <summary>
		/// Whether mapped paths that have not been seen yet are tracked. </summary>
		private bool trackingKeys;

		/// <summary>
		/// Mapped paths that have not been seen yet. </summary>
		private NameMap pendingKeys;

		/// <summary>
		/// Tracks the element whose content is aggregated. </summary>
		private PathTracker keyTracker;

		/// <summary>
		/// The last captured key </summary>
		private string currentKey;

		/// <summary>
		/// Whether the last closed name started an aggregated element. </summary>
		internal bool isClosingKey;

		public override void ScanPaths(NameMap names)
		{
			base.ScanPaths(names);
			KeyEnumerator keys;
			// Every key of R is copied into pendingKeys with an empty value, so WriteValue can
			// tell which mapped paths are still unseen.
			if (base.p)
			{
				pendingKeys = new NameMap(R.i());
				keys = R.P();
				while (keys.hW())
				{
					pendingKeys.w((string) keys.hN(), "");
				}
				trackingKeys = true;
			}
			else
			{
				trackingKeys = false;
			}
		}

		public override void CaptureKey(string key)
		{
			if (this.h != null)
			{
				return;
			}
			base.CaptureKey(key);
			try
			{
				if (!keyTracker.O())
				{
					currentKey = key;
				}
			}
			catch (Exception ex)
			{
				this.h = ex;
			}
		}

		public override void WriteName(string name)
		{
			string path, rootPath;
			if (this.h != null)
			{
				return;
			}
			base.WriteName(name);
			// Names are ignored unless base.Q.i() holds or forceProcess is set.
			if (!( base.Q.i() || forceProcess ))
			{
				return;
			}
			if (ahq && ahf.K() == base.Q.c().Length && !JsonNames.G(ahn, ahn.a() - 1))
			{
				return;
			}
			try
			{
				if (trackingKeys)
				{
					if (ahq || ahp)
					{
						path = aho.D(ahf);
						if (R.ContainsKey(path))
						{
							// Tracking restarts at this path unless the tracker already holds a
							// path starting with it. Clearing pendingKeys also ends the removal
							// work in WriteValue.
							if (keyTracker.O() || !keyTracker.G().StartsWith(path))
							{
								keyTracker.H(path);
								pendingKeys = null;
							}
						}
						else if (keyTracker.O() && ( ahp || JsonNames.G(ahn, ahn.a() - 1) ) && R.ContainsKey(path + "/" + JsonNames.Y))
						{
							// Falls back to the mapped path with "/" plus JsonNames.Y appended,
							// when the plain path has no mapping.
							path = path + "/" + JsonNames.Y;
							keyTracker.H(path);
							pendingKeys = null;
						}
						if (hasPendingRoot)
						{
							rootPath = aho.D(pathStack);
							if (R.ContainsKey(rootPath))
							{
								if (keyTracker.O() || !keyTracker.G().Equals(rootPath))
								{
									keyTracker.H(rootPath);
									pendingKeys = null;
								}
							}
						}
					}
					// While an element is tracked, nested arrays and objects pass it the
					// second-to-last ahn entry.
					if (!keyTracker.O())
					{
						if (ahq)
						{
							keyTracker.b(ahn.a(ahn.a() - 2));
						}
						else if (ahp)
						{
							keyTracker.D(ahn.a(ahn.a() - 2));
						}
					}
				}
			}
			catch (Exception ex)
			{
				this.h = ex;
			}
		}

		public override void CloseName(string name)
		{
			if (this.h != null)
			{
				return;
			}
			try
			{
				if (!keyTracker.O())
				{
					if (name.Equals("]"))
					{
						keyTracker.U();
						if (keyTracker.X())
						{
							base.Q.D(keyTracker.G(), (string) R.K(keyTracker.G()), keyTracker.T());
							keyTracker.r();
							// ahl is cleared only when an array closes the tracked element, not an
							// object.
							ahl = false;
						}
					}
					else if (name.Equals("}"))
					{
						keyTracker.S();
						if (keyTracker.X())
						{
							base.Q.D(keyTracker.G(), (string) R.K(keyTracker.G()), keyTracker.T());
							keyTracker.r();
						}
					}
					else if (SecurityHelpers.mg(name) || ahn.M() != 0 && ahn.M() != 1)
					{
						if (!keyTracker.X())
						{
							// The closed name is paired with the last key from CaptureKey.
							keyTracker.G(name, currentKey);
							this.isClosingKey = true;
						}
					}
				}
				base.CloseName(name);
			}
			catch (Exception ex)
			{
				this.h = ex;
			}
			finally
			{
				// Reset even after an exception, so a captured key applies to only one close.
				currentKey = null;
				this.isClosingKey = false;
			}
		}

		protected internal override void WriteValue(string value)
		{
			int index;
			string key, path, rootPath;
			if (this.isClosingKey && SecurityHelpers.mg(value))
			{
				if (inArrayElement)
				{
					index = ahn.a() - 1;
					// For example, a path "a/b" with index 2 gives the key "a/b[2]".
					key = aho.D(pathStack) + "[" + ahn.M(index) + "]";
					if (R.ContainsKey(key))
					{
						base.Q.D(key, (string) R.K(key), x);
					}
				}
			}
			else
			{
				if (trackingKeys && pendingKeys != null && pendingKeys.i() > 0)
				{
					path = aho.D(ahf);
					if (pendingKeys.ContainsKey(path))
					{
						pendingKeys.Remove(path);
					}
					if (hasPendingRoot)
					{
						rootPath = aho.D(pathStack);
						if (pendingKeys.ContainsKey(rootPath))
						{
							pendingKeys.Remove(rootPath);
						}
					}
					// Once every mapped path has been seen, tracking stops and later values skip
					// this lookup.
					if (pendingKeys.i() == 0)
					{
						pendingKeys = null;
						trackingKeys = false;
					}
				}
				base.WriteValue(value);
			}
		}
	}

}
