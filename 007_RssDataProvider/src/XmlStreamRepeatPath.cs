/*
 * Extends XmlStream so that flatten keys can carry sibling indexes such as "[1]". While xml.u() is
 * true, OnElementBegin builds swrp alongside xpath_dsn, inserting the parent's sibling index from
 * NodeStack when that parent repeats, and OnElementEnd unwinds it. StoreValue and StoreAttribute
 * try swrp-based keys first, remapped through WRP for "[0]" forms, and fall back to the base
 * lookups. The three mode flags come from mp.
 */
using System;

namespace RssDataProvider
{

	internal class XmlStreamRepeatPath : XmlStream
	{
		 /// <summary>
		 /// Set by mp when a key, ignoring any attribute part, has "[" after position 0.
		 /// </summary>
		 protected internal bool multipleSameNodeRepeatPath;

		 /// <summary>
		 /// Set when a key, ignoring any attribute part, ends in "]".
		 /// </summary>
		 protected internal bool repeatingElements;

		 /// <summary>
		 /// Set when a key has "[" and its first "[0]" is not its last three characters.
		 /// </summary>
		 protected internal bool wildcardRepeatingElements;

		 protected internal JsonBuilder swrp;

		 private int[] xpstackSWRP;
		 private int swrpIdx;

		 /// <summary>
		 /// Maps a key with every "[0]" removed to the key with only a trailing "[0]" dropped.
		 /// </summary>
		 protected internal ColumnMap<string, string> WRP;

		 protected internal string search_rfek;

		private bool wasFlattened;

		public override void mp(ClaimCollection inf)
		{
			ApplyFlattenKeys(inf, false);
			if (lookForFlattenRecords)
			{
				 ClaimEnumerator it = jsdn.GetKeyEnumerator();
				 while (it.MoveNext())
				 {
					 string temp = (string)it.GetCurrent();
					 string additionalAt = "";
					 int firstAt = temp.IndexOf('@');
					if (firstAt > 0)
					{
						 additionalAt = StringHelper.Substring(temp, firstAt);
						 temp = StringHelper.Substring(temp, 0, firstAt);
					}
					if (repeatingElements == false && temp.EndsWith("]"))
					{
						repeatingElements = true;
					}
					if (temp.IndexOf('[') > 0)
					{
						 multipleSameNodeRepeatPath = true;
						if (temp.IndexOf("[0]") < (temp.Length - 3))
						{
							wildcardRepeatingElements = true;
							 string truePath = JsonText.Replace(temp, "[0]", "");
							if (temp.EndsWith("[0]"))
							{
								temp = StringHelper.Substring(temp, 0, temp.Length - 3);
							}
							WRP.Put(truePath + additionalAt, temp + additionalAt);
						}
					}
				 }
			}
		}

		public override void OnElementBegin(string ns, string nodeName, string qname, bool flatten)
		{
			 if (this.error != null)
			 {
				return;
			 }


			wasFlattened = false;
			// Parent path, taken before the base class pushes this element.
			search_rfek = xpath_dsn.ToString();
			base.OnElementBegin(ns, nodeName, qname, flatten);
			if (xml.u())
			{
				 try
				 {
					// While swrp is deeper than the record path, the step is appended, with "[n]/"
					// in front when the parent repeats (index above 0), lies deeper than the
					// record path and holds text or children. Otherwise swrp restarts from the
					// full xpath_dsn.
					if (swrp.Length() > xml.o().Length)
					{
						if (stackOfOuterNodes.GetIndex(stackOfOuterNodes.Count() - 2) > 0 && search_rfek.Length > xml.o().Length && (this.xmlstr_append != null || fek_ftsr.ContainsKey(search_rfek)))
						{
							PushRepeatPath("[" + stackOfOuterNodes.GetIndex(stackOfOuterNodes.Count() - 2) + "]/" + rfek);
						}
						else
						{
							PushRepeatPath("/" + rfek);
						}
					}
					else
					{
						swrpIdx = -1;
						 swrp.SetLength(0);
						PushRepeatPath(xpath_dsn.ToString());
					}
					// While xml.u() is true, the base class's isUpdate call returns early because
					// this flag is still false; attributes are stored by the call below, with swrp
					// already extended.
					wasFlattened = true;
					AddAttributes();
				 }
				 catch (Exception ex)
				 {
					this.error = ex;
				 }
			}
		}

		public override void OnElementEnd(string ns, string nodeName, string qname, bool flatten)
		{
			 if (this.error != null)
			 {
				return;
			 }
			 try
			 {
				base.OnElementEnd(ns, nodeName, qname, flatten);
				PopRepeatPath();
			 }
			 catch (Exception ex)
			 {
				 error = ex;
			 }
		}

		protected internal override void AddAttributes()
		{
			if (xml.u() == false)
			{
				base.AddAttributes();
				return;
			}
			if (wasFlattened == false)
			{
				return;
			}
			 int as1 = reader.GetAttributeCount(); //attribute size
			for (int i = 0;i < as1;i++)
			{
				 string path_value;
				// For a repeated element that is a container below the record path, its sibling
				// index joins the key: swrp "/a/b" with index 2 gives "/a/b[2]@id".
				if (stackOfOuterNodes.CurrentIndex() > 0 && xpath_dsn.Length() > xml.o().Length && fek_ftsr.ContainsKey(xpath_dsn.ToString()))
				{
					path_value = swrp.ToString() + "[" + stackOfOuterNodes.CurrentIndex() + "]@" + reader.GetAttributeName(i);
				}
				else
				{
					path_value = swrp.ToString() + "@" + reader.GetAttributeName(i);
				}
				StoreAttribute(path_value, reader.GetAttributeName(i), reader.GetAttributeValue(i));
			}
		}
		protected  internal override void StoreValue(string keyname)
		{
			StoreValue(keyname, false);
		}

		/// <summary>
		/// Lookup order: the swrp path with the element's sibling index, then the bare swrp path,
		/// then the includeNulls store, and last the base flatten lookup on xpath_dsn. exact stops
		/// after the indexed lookup.
		/// </summary>
		protected  internal override void StoreValue(string keyname, bool exact)
		{
			string xpstr = swrp.ToString();
			 string full;
			if (wildcardRepeatingElements)
			{
				if (WRP.ContainsKey(xpstr))
				{
					xpstr = WRP.Get(xpstr);
				}
			}
			if (repeatingElements)
			{
				full = xpstr + "[" + stackOfOuterNodes.CurrentIndex() + "]";
				if (jsdn.ContainsKey(full))
				{
					xml.q(full, (string)jsdn.Get(full), flattenOutput ? null : xmlstr_path.ToString());
				}
			}
			if (exact)
			{
				 return;
			}
			if (multipleSameNodeRepeatPath)
			{
				if (jsdn.ContainsKey(xpstr))
				{
					xml.q(xpstr, (string)jsdn.Get(xpstr), flattenOutput ? null : xmlstr_path.ToString());
					if (xpstr.IndexOf('[') > 0)
					{
						base.StoreValue(keyname, true);
					}
					return;
				}
			}
			if (includeNulls && xml.u())
			{
				if (lookAheads && xpath_dsn.IndexOf(keyPeriodProtector) > 0)
				{
					base.StoreValue(keyname, false);
					return;
				}
				if (!(lookForFlattenRecords && jsdn.ContainsKey(xpstr)))
				{
					 xml.u(xpstr, flattenOutput ? null : xmlstr_path.ToString());
				}
				else
				{
					base.StoreValue(keyname, false);
					return;
				}
			}
			base.StoreValue(keyname, true);
		}

		 protected internal override void StoreAttribute(string path, string name, string val)
		{
			 string full;
			if (wildcardRepeatingElements)
			{
				if (WRP.ContainsKey(path))
				{
					path = WRP.Get(path);
				}
			}
			if (repeatingElements)
			{
				// Inserts the index before the attribute part: "/a/b@id" with index 2 and name
				// "id" gives "/a/b[2]@id".
				full = StringHelper.Substring(path, 0, path.LastIndexOf('@')) + "[" + stackOfOuterNodes.CurrentIndex() + "]@" + name;
				if (jsdn.ContainsKey(full))
				{
					xml.q(full, (string)jsdn.Get(full), val);
				}
			}
			if (multipleSameNodeRepeatPath)
			{
				if (jsdn.ContainsKey(path))
				{
					xml.q(path, (string)jsdn.Get(path), val);
					if (path.IndexOf("[") > 0)
					{
						 base.StoreAttribute(xpath_dsn.ToString() + "@" + name, name, val, true);
					}
					return;
				}
			}
			if (includeNulls && xml.u())
			{
				xml.u(path, val);
			}
			else
			{
				if (lookForFlattenRecords)
				{
					base.StoreAttribute(xpath_dsn.ToString() + "@" + name, name, val, true);
				}
			}
		}

		/// <summary>
		/// Same offset scheme as PushPath, applied to swrp and xpstackSWRP.
		/// </summary>
		private void PushRepeatPath(string _tagName)
		{
			   swrpIdx++;
			   xpstackSWRP[swrpIdx] = swrp.Length();
			   swrp.Append(_tagName);
		}

		private void PopRepeatPath()
		{
			 if (swrpIdx < 0)
			 {
				return;
			 }
			 swrp.SetLength(xpstackSWRP[swrpIdx]);
			 swrpIdx--;
		}
	}

}
