/*
 * Turns JSON reader events into rows sent to an OperationContext. s runs when a token opens and
 * adds a path segment to U, M stores the token's text in q, and g runs when it closes: it stores
 * the value, finishes collections and removes the segment again. Values under the alz path are
 * collected in ame as the column header. Values under the v row path are collected in amf.
 * Finished objects go out through SendObjects and finished rows through SendRows. After an
 * exception is stored in j, every handler returns at once.
 */
namespace ceo190K {
	using System;
	using System.Security;
	using System.Windows.Forms;

	internal class VO : VL, IJsonReaderEvents {

		/// <summary>
		/// These are compared with h.X(): mode 5 drops the text, mode 2 JSON-unescapes it, and g
		/// treats modes 0 and 1 as flat values that are never stored.
		/// </summary>
		private const int NoValueMode = 5;

		private const int DecodeValueMode = 2;

		private const int FirstFlatMode = 0;

		private const int SecondFlatMode = 1;

		public static string l = "columnname";

		protected internal ODataList<string> aly;

		protected internal string alz;

		protected internal string ama;

		protected internal string v;

		protected internal string amb;

		protected internal OrderedNameMap amc;

		protected internal OrderedNameMap amd;

		private string columnTag;

		private string columnPrefix;

		protected internal gE ame;

		protected internal gE amf;

		protected internal string q;

		private Vd structure;

		private string lastText;

		protected internal TextBuilder U;

		/// <summary>
		/// Holds the length of U before each Q, so T can cut the path back; stackTop points at the
		/// top entry.
		/// </summary>
		private int[] lengthStack;

		private int stackTop;

		protected internal bool I;

		protected internal bool amh;

		private int columnMapping;

		internal bool amj = false;

		internal int b = -1;

		internal bool amk = false;

		protected internal OrderedNameMap L;

		protected internal bool aml;

		protected internal OperationContext amm;

		protected internal JsonEventReader h;

		protected internal VW amn = null;

		protected internal bool amo;

		public static int alx = 0;

		public static int P = 1;

		protected internal bool H;

		public virtual void K(OrderedNameMap columns) {
			amc = this.W(columns, B);
			I = columns != null && columns.Size() > 0;
		}

		public virtual void M(string text) {
			if (this.j != null) return;
			try {
				if (h.X() == NoValueMode)
					q = null;
				else if (h.X() == DecodeValueMode)
					q = AL.JsonUnescape(text, true);
				else
					q = text;
				// lastText is kept only while structure.j() is false, for structure.I in g.
				if (!structure.j())
					lastText = text;
				aml = false;

			} catch (Exception ex) {
				this.j = ex;
			}
		}

		public virtual void s(string token) {
			if (this.j != null) return;
			aml = false;
			try {
				// Q increments stackTop before writing, so at Length-1 the next push would write
				// past the end.
				if (this.stackTop == lengthStack.Length - 1) this.GrowStack();
				this.amo = false;
				this.H = false;
				if (token.Equals("{")) {
					this.amo = true;
				} else if (token.Equals("[")) {
					this.H = true;
				} else {
					// Only named tokens add a segment; "{" and "[" do not, so g does not call T
					// for "}" or "]".
					this.Q("/" + token);
				}
				if (this.amo || this.H) {
					// Pending objects or rows are flushed before a new container starts, so the
					// buffers never mix two records.
					if (!ame.N() && !amj)
						this.SendObjects();
					else if (!amf.N())
						this.SendRows();
					string path = U.ToString();
					// A container at alz starts header collection; otherwise one at v, resolved
					// through FindRowPath when amk is set, starts a row.
					if (!amj && alz.Equals(path))
						ame.T(path);
					else {
						if (amk)
							path = this.FindRowPath(path);
						if (v.Equals(path)) {
							amf.T(path);
							if (structure.j() && VL.T(h, h.D() - 1)) {
								structure.Q(path);
								this.b++;
							}
							// Makes SendRows build an ordinal map of the columns.
							if (!amj) columnMapping = VO.P;
						}
					}
					if (this.H && amf.N()) {
						aml = true;
					}
					if (!structure.j()) {
						if (H)
							structure.B(h.E(h.D() - 2));
						else if (amo) structure.H(h.E(h.D() - 2));
					}

				}
				this.q = null;
			} catch (Exception ex) {
				this.j = ex;
			}
		}

		public virtual void g(string token) {
			if (this.j != null) return;
			bool emptyText = false;
			int depth = h.D() - 1;
			try {
				if (structure.j()) {
				} else if (token.Equals("]")) {
					structure.x();
					if (structure.E()) {
						m(structure.B(), structure.W());
						structure.T();
						return;
					}
				} else if (token.Equals("}")) {
					structure.H();
					if (structure.E()) {
						m(structure.B(), structure.W());
						structure.T();
						return;
					}
				} else if (!AL.IsNullOrEmpty(token) && (h.X() == FirstFlatMode || h.X() == SecondFlatMode)) {

				} else {
					if (!structure.E()) {
						structure.I(token, lastText);
					}
				}
			} catch (Exception ex) {
				this.j = ex;
			} finally {
				this.lastText = null;
			}
			string path = U.ToString();
			if (token.Equals("}") || token.Equals("]") || depth == 0) {
				try {
					// Closing the header sends it. amj turns on when ama is empty or equals alz,
					// so later containers at alz count as rows.
					if (ame.N() && path.Equals(ame.I())) {
						ame.r();
						this.SendObjects();
						if (AL.IsNullOrEmpty(this.ama) || this.ama.Equals(this.alz))
							amj = true;
					} else if (amf.N() && (amk && AL.Wm(amf.I(), path + "/" + VL.V) || amf.I().Equals(path))) {
						if (AL.IsNullOrEmpty(this.amb) || !token.Equals("}")) {
							amf.r();
							b = -1;
							if (aml && !amf.N() && amf.u() && !VL.E(this.h, depth)) {
								amf.S();
							}
						}

					} else if (ame.u()) {
						this.SendObjects();
					}
					aml = false;
					// At depth 0 the document has ended: remaining rows are sent and the last
					// segment is removed.
					if (depth == 0) {
						this.SendRows();
						this.T();
					}
				} catch (Exception ex) {
					this.j = ex;
				}
			} else {
				// An empty token either restarts the header collection at the same path or moves
				// on to the next row column b.
				if (AL.IsNullOrEmpty(token)) {
					emptyText = true;
					if (ame.N() && path.Equals(ame.I())) {
						try {
							ame.r();
							this.SendObjects();
							ame.T(path);
						} catch (Exception ex) {
							this.j = ex;
						}
					} else if (amf.N())
						b++;
				} else if (amf.N() && (!AL.IsNullOrEmpty(amb))) {
					// When amb is set, a path that does not match it is removed again and its
					// value is not stored.
					if (amk && AL.Wm(amb, path))
						b++;
					else {
						if (amb.Equals(path))
							b++;
						else {
							this.T();
							return;
						}
					}
				}
				if (!amj && !emptyText && path.Equals(alz)) {
					if (!ame.N() && aly.V() == 0) {
						// With no columns found yet, the header path moves up one level; for
						// example "/a/b" becomes "/a".
						alz = alz.Substring(0, alz.LastIndexOf('/'));
						ame.T(alz);
					} else
						amj = true;
				}
				if (!emptyText && (h.X() == FirstFlatMode || h.X() == SecondFlatMode))
					this.T();
				else {
					try {
						bool sent = this.m();
						if (sent && !structure.j()) {
							structure.T();
						}
					} catch (Exception ex) {
						this.j = ex;
					}
					this.q = null;
					// The segment is removed unless the token is empty and the element at this
					// depth is "[".
					if ((!emptyText || !h.E(depth).Equals("["))) {
						this.T();
					}
				}
			}
		}

		public void R(int c, string k) {
		}

		public void a(string c) {
		}

		public void X(string c) {
		}

		protected internal virtual bool m() {
			bool sent = this.m(U.ToString(), this.q);
			return sent;
		}

		/// <summary>
		/// Returns false when the value matches no target. In header mode a value at ama becomes a
		/// column name, taken from q and renamed through amd or prefixed. A path in amc maps
		/// straight to its column; otherwise the value is stored under path[b].
		/// </summary>
		protected internal virtual bool m(string path, string value) {
			string name;
			if (ame.N()) {
				if (ama.Equals(path)) {
					name = this.q;
					if (amh && amd.ContainsKey(name))
						name = (string) this.amd.Get(name);
					else if (!AL.IsNullOrEmpty(columnPrefix))
						name = columnPrefix + ":" + name;
					aly.Add(name);
					ame.G(path, this.columnTag, name);
					return true;
				}
				ame.T(path, value);
				return true;
			}
			if (I && amc.ContainsKey(path)) {
				amf.G(path, (string) amc.Get(path), value);
				return true;
			}
			if (amf.N() && (structure.j() || structure.E())) {
				if (!amj) {
					amf.T(path + "[" + this.b + "]", value);
				} else {
					// b must be a valid index into aly; with 3 columns, b=3 throws.
					if (b < 0 || (b >= aly.V()))
						throw new OperationException("JsonStreamRow", "Invalid column index (" + b + ") for the identified columns (size = " + aly.V() + ").");
					if (amk && !AL.IsNullOrEmpty(amb))
						amf.G(amb + "[" + b + "]", aly.H(b), value);
					else amf.G(path + "[" + b + "]", aly.H(b), value);
				}
				return true;
			}
			return false;
		}

		protected internal void Q(string name) {
			this.stackTop++;
			lengthStack[this.stackTop] = U.Length();
			U.Append(name);
		}

		protected internal void T() {
			U.SetLength(lengthStack[this.stackTop]);
			this.stackTop--;
		}

		/// <summary>
		/// Sends each pending object as a new item, through amn when it is set and through amm
		/// otherwise.
		/// </summary>
		private void SendObjects() {
			while (ame.u()) {
				OperationItem row = amm.qX();
				row.nv(true);
				row.nz(ame.S());
				row.nk(ame.o());
				if (amn == null) amm.qP();
				else amn.P(amm);
			}
		}

		/// <summary>
		/// Works only after amj is set. In ordinal mode every aly name gets its position. When amf
		/// holds more columns than aly, the amc columns found there are added, lowercased when B is
		/// set.
		/// </summary>
		private void SendRows() {
			if (amj) {
				while (amf.u()) {
					OperationItem row = amm.qX();
					row.nv(true);
					row.nz(amf.S());
					if (columnMapping == VO.P) {
						OrderedNameMap ordinals = new OrderedNameMap();
						for (int i = 0; i < aly.V(); i++) {
							ordinals.Put(aly.H(i), i); // All values will be mapped by ordinal
						}
						if (I && amf.o().o() > aly.V()) {
							KeyCursor keys = amc.GetKeyCursor();
							while (keys.MoveNext()) {
								string key = (string) keys.Key();
								string column = (B) ? ((string)amc.Get(key)).ToLower() : ((string)amc.Get(key));
								if (amf.o().ContainsKey(column))
									ordinals.Put(column, (int)amf.o().p(column));
							}
						}
						row.nk(ordinals);
						amf.I(ordinals);
					}
					row.nk(amf.o());
					if (amn == null) amm.qP();
					else amn.r(amm);
				}
			}
		}

		/// <summary>
		/// Doubles the capacity and copies entries 0 through stackTop.
		/// </summary>
		private void GrowStack() {
			int size = this.lengthStack.Length * 2;
			int[] grown = new int[size];
			for (int i = 0; i <= stackTop; i++)
				grown[i] = lengthStack[i];
			lengthStack = grown;
		}

		/// <summary>
		/// Results are cached in L. An uncached path returns "" and is not stored, unless AL.Wm(v,
		/// path) holds, v ends with VL.V and L(path, v) is false; then the path maps to v.
		/// </summary>
		private string FindRowPath(string path) {
			string rowPath;
			if (L.ContainsKey(path))
				rowPath = (string) L.Get(path);
			else {
				if (AL.Wm(v, path)) {
					if (v.EndsWith(VL.V) && !L(path, v)) {
						L.Put(path, v);
						return v;
					}
				}
				rowPath = "";
			}
			return rowPath;
		}

	}

}
