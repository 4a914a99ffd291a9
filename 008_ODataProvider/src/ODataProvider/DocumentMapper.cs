/*
 * Turns a loaded document into flat records. The constructor feeds the text to a MetadataReader,
 * ResolvePaths expands a slash-separated path into concrete indexed node paths, and ReadRecords
 * visits each one, filling a NameValueStore from configured attribute specs, raw specs or, failing
 * those, every leaf below the node. Navigation is stateful: MoveTo repositions the shared Reader
 * and every positional accessor then reads from there, so each helper moves before it reads and
 * callers cannot rely on the position afterwards. A repeated key holds a string at first and
 * becomes an EventQueue of all its values. The static BuildErrorMessage separately builds an error
 * message from a JSON or XML body.
 */
using System;
namespace ODataProvider {
internal class DocumentMapper {
protected internal CommandArguments DataSource;
protected internal object Reader;
/// <summary>
/// Reads code paths q, message paths p and rules v out of body d, picking a JSON or XML reader by
/// whether content type g contains "json" or "xml". With neither, or with d empty or g null, it
/// returns the default message n. Any exception during parsing is swallowed, keeping whatever was
/// gathered. If a rule matched, it throws a FilterRule carrying the last code found (or default k)
/// and the message instead of returning.
/// </summary>
public static string BuildErrorMessage(string d, string g, string k, string n, ItemCollection<string> p, ItemCollection<string> q, ItemCollection<FilterRule> v){
string x = k;
CamlStringBuilder aa = new CamlStringBuilder();
FilterRule ab = null;
ItemCollection<string> ac = new ItemCollection<string>();
bool ar;
try {
ar = StringHelper.IsNullOrEmpty(d) || g == null;
if(!ar){
	g = g.ToLower();
	ar = g.IndexOf("json") > -1;
	if(ar){
		ContentCursor ad = new ContentCursor();
		ad.n(d);
		ar = v != null;
		if(ar){
			// Keeps the first rule whose value at its path either contains (operator CONTAINS, any
			// case) or exactly equals its expected value; later rules are not checked.
			for(int ae = 0; ae < v.r(); ae++){
				FilterRule af = v.K(ae);
				ar = ad.R(af.W());
				if(ar){
					ad.Y(af.W());
					string ag = StringHelper.DecodeXmlReferences(ad.x(), true);
					ar = StringHelper.EqualsIgnoreCase(af.O(), "CONTAINS");
					if(ar){
						ar = ag.Contains(af.F());
						if(ar){
							ab = af;
							break;
						}
					}
					else{
						ar = ag.Equals(af.F());
						if(ar){
							ab = af;
							break;
						}
					}
				}
			}
		}
		// Each non-empty code goes in front as "[code] ", so codes A then B give "[B] [A] "; the
		// last one found becomes the code of a thrown FilterRule.
		ar = q != null;
		if(ar){
			foreach ( string ah in q ){
				ar = ad.R(ah);
				if(ar){
					ad.Y(ah);
					string ag = ad.b() == JsonValueType.Null ? null : StringHelper.DecodeXmlReferences(ad.x(), true);
					ar = StringHelper.IsNullOrEmpty(ag);
					if(!ar){
						ar = aa.X() > 0;
						if(ar){
							aa.AS(0, "[" + ag + "] ");
						}
						else{
							aa.vQ("[" + ag + "] ");
						}
						x = ag;
					}
				}
			}
		}
		// Messages are appended once each, followed by ". " or, if already ending in a period, by
		// " "; code E1 and message Bad input give "[E1] Bad input. ".
		ar = p != null;
		if(ar){
			foreach ( string aj in p ){
				ar = ad.R(aj);
				if(ar){
					ad.Y(aj);
					string ag = StringHelper.DecodeXmlReferences(ad.x(), true);
					ar = StringHelper.IsNullOrEmpty(ag) || ac.Contains(ag);
					if(!ar){
						aa.vQ(ag + (ag.EndsWith(".") ? " " : ". "));
						ac.Add(ag);
					}
				}
			}
		}
	}
	else{
		ar = g.IndexOf("xml") > -1;
		if(ar){
			MetadataReader ak = new MetadataReader();
			ak.SetValue(d);
			// In the XML branch both the rule check and the code lookup run only when a code list
			// is given.
			ar = q != null;
			if(ar){
				ar = v != null;
				if(ar){
					for(int ae = 0; ae < v.r(); ae++){
						FilterRule af = v.K(ae);
						ar = ak.CheckValue(af.W());
						if(ar){
							ak.SetStringValue(af.W());
							string ag = StringHelper.DecodeXmlReferences(ak.GetStringJq(), true);
							ar = StringHelper.EqualsIgnoreCase(af.O(), "CONTAINS");
							if(ar){
								ar = ag.Contains(af.F());
								if(ar){
									ab = af;
									break;
								}
							}
							else{
								ar = ag.Equals(af.F());
								if(ar){
									ab = af;
									break;
								}
							}
						}
					}
				}
				ar = q != null;
				if(ar){
					foreach ( string ah in q ){
						string al = ah;
						string am = null;
						// An entry written as path@name reads the named attribute at path; a
						// trailing '@' with nothing after it keeps the whole entry as the path.
						ar = ah.IndexOf('@') > -1 && ah.IndexOf('@') < ah.Length - 1;
						if(ar){
							al = TextHelper.Substring(ah, 0, ah.IndexOf('@'));
							am = TextHelper.Substring(ah, ah.IndexOf('@') + 1);
						}
						ar = ak.CheckValue(al);
						if(ar){
							ak.SetStringValue(al);
							string ag = "";
							ar = am != null;
							if(ar){
								ag = StringHelper.DecodeXmlEntities(ak.ParseValue(am));
							}
							else{
								ag = StringHelper.DecodeXmlEntities(ak.GetStringJq());
							}
							ar = StringHelper.IsNullOrEmpty(ag);
							if(!ar){
								ar = aa.X() > 0;
								if(ar){
									aa.AS(0, "[" + ag + "] ");
								}
								else{
									aa.vQ("[" + ag + "] ");
								}
								x = ag;
							}
						}
					}
				}
			}
			ar = p != null;
			if(ar){
				foreach ( string aj in p ){
					ar = ak.CheckValue(aj);
					if(ar){
						string al = aj;
						string am = null;
						ar = aj.IndexOf('@') > -1 && aj.IndexOf('@') < aj.Length - 1;
						if(ar){
							al = TextHelper.Substring(aj, 0, aj.IndexOf('@'));
							am = TextHelper.Substring(aj, aj.IndexOf('@') + 1);
						}
						ar = ak.CheckValue(al);
						if(ar){
							ak.SetStringValue(al);
							string ag = "";
							ar = am != null;
							if(ar){
								ag = StringHelper.DecodeXmlEntities(ak.ParseValue(am));
							}
							else{
								ag = StringHelper.DecodeXmlEntities(ak.GetStringJq());
							}
							ar = StringHelper.IsNullOrEmpty(ag) || ac.Contains(ag);
							if(!ar){
								aa.vQ(ag + (ag.EndsWith(".") ? " " : ". "));
								ac.Add(ag);
							}
						}
					}
				}
			}
		}
	}
}
}
catch (System.Exception) 
{
}
// The default message is used only when nothing was gathered.
string ao = n;
ar = aa.X() > 0;
if(ar){
	ao = aa.ToString();
}
ar = ab != null;
if(ar){
	FilterRule ap = new FilterRule(x, ao);
	ap.O(ab);
	throw ap;
}
return ao;
}
/// <summary>
/// Attribute specs from the data source's "attr#" variables; when present and non-empty they make
/// ReadRecords collect just these instead of every leaf.
/// </summary>
private string[] attributeNames = null;
/// <summary>
/// Leaves DataSource and Reader unset; every accessor below casts Reader, so it must be assigned
/// before any of them runs unless they are overridden.
/// </summary>
protected internal DocumentMapper() {
}
/// <summary>
/// The reader is configured before SetValue(g) loads the document text, then positioned with
/// MoveTo("//") before the attribute specs are read.
/// </summary>
public DocumentMapper(CommandArguments d, string g){
	DataSource = d;
	Reader = new MetadataReader();
	((MetadataReader)Reader).SetFlag(true);
	((MetadataReader)Reader).ConvertValue("CacheContent=true");
	((MetadataReader)Reader).SetValue(g);
	MoveTo("//");
	bool k = DataSource != null;
	if(k){
		this.attributeNames = DataSource.GetVariables().GetValues("attr#");
	}
}
/// <summary>
/// Expands each path in d by one segment g; an empty g returns d unchanged. An indexed segment such
/// as entry[2] is appended as is; otherwise each path is replaced by one indexed path per matching
/// child, so /feed/ with three entry children gives /feed/entry[1] to /feed/entry[3].
/// </summary>
private EventQueue ExpandPaths(EventQueue d, string g){
	bool ag = !g.Equals("");
	if(!ag){
		return d;
	}
	bool k = false;
	// First pass registers a custom namespace for each child that lacks one and notes whether any
	// child name equals g exactly; that flag turns off prefix stripping below.
	for(int n = 0; n < d.F(); n++){
		string p = (string)d.vJ(n);
		MoveTo(p);
		int q = GetLength();
		for(int v = 0; v < q; v++){
			string x = GetLocalNameAt(v);
			string aa = GetNamespaceAt(v);
			string ab = GetPrefixAt(v);
			ag = StringHelper.IsNullOrEmpty(x) || !StringHelper.IsNullOrEmpty(aa);
			if(!ag){
				SetConfig("CustomNamespace=" + x + ":" + customNamespaceBase + x);
			}
			ag = !ab.Equals(g);
			if(!ag){
				k = true;
			}
		}
	}
	EventQueue ac = new EventQueue();
	ag = !IsIndexedSegment(g);
	if(!ag){
		for(int n = 0; n < d.F(); n++){
			string p = (string)d.vJ(n);
			ac.Add(p + (p.EndsWith("/") ? "" : "/") + g);
		}
	}
	else{
		for(int n = 0; n < d.F(); n++){
			string p = (string)d.vJ(n);
			// The root path returns at once with g and a trailing slash appended, without
			// consulting the document.
			ag = p.Equals("/");
			if(ag){
				p = p + g + "/";
				ac.Add(p);
				EventQueue af = ac;
				return af;
			}
			MoveTo(p);
			int q = GetLength();
			int ad = 0;
			for(int v = 0; v < q; v++){
				string ab = GetPrefixAt(v);
				string x = GetLocalNameAt(v);
				string aa = GetNamespaceAt(v);
				// A child placed in the custom namespace has its name cut after the colon, so it
				// can still match a plain segment.
				ag = k || StringHelper.IsNullOrEmpty(x) || !aa.Equals(customNamespaceBase + x);
				if(!ag){
					ab = TextHelper.Substring(ab, ab.IndexOf(':') + 1);
				}
				ag = !ab.Equals(g);
				if(!ag){
					ad++;
					string ae = p + (p.EndsWith("/") ? "" : "/") + g + "[" + ad + "]";
					ac.Add(ae);
				}
			}
		}
	}
	return ac;
}
/// <summary>
/// Starts from the root and expands one segment at a time; any empty segment leaves the set
/// unchanged.
/// </summary>
private EventQueue ResolvePaths(string d){
	string[] g = TextHelper.Split(d, "/");
	EventQueue k = new EventQueue();
	k.Add("/");
	for(int n = 0; n < g.Length; n++){
		k = ExpandPaths(k, g[n]);
	}
	return k;
}
/// <summary>
/// Lists indexed child paths under every path d resolves to, keeping only children named g (any
/// case) unless g is empty; an indexed g is simply appended. Counts restart per parent: children a,
/// b, a give a[1], b[1], a[2]. For d equal to "/" it returns one entry holding the root's
/// GetCurrentText, not a path.
/// </summary>
public EventQueue ResolveChildPaths(string d, string g){
	NameValueStore k = new NameValueStore();
	EventQueue n = new EventQueue();
	string p = d;
	bool aj = !d.Equals("/");
	if(!aj){
		MoveTo(d);
		n.Add(GetCurrentText());
		return n;
	}
	aj = p != null;
	if(!aj){
		p = "";
	}
	EventQueue v = ResolvePaths(p);
	for(int x = 0; x < v.F(); x++){
		k.Clear();
		p = (string)v.vJ(x);
		MoveTo(p);
		aj = !IsIndexedSegment(g);
		if(!aj){
			n.Add(p + "/" + g);
		}
		else{
			bool aa = p.EndsWith("/");
			int ab = GetLength();
			for(int ac = 0; ac < ab; ac++){
				string ad = GetLocalNameAt(ac);
				string ae = GetNamespaceAt(ac);
				aj = StringHelper.IsNullOrEmpty(ad) || !StringHelper.IsNullOrEmpty(ae);
				if(!aj){
					SetConfig("CustomNamespace=" + ad + ":" + customNamespaceBase + ad);
				}
				string af = GetPrefixAt(ac);
				aj = StringHelper.IsNullOrEmpty(g) || TextHelper.EqualsIgnoreCase(g, af);
				if(!aj){
					continue;
				}
				int q;
				aj = k.ContainsKey(af);
				if(!aj){
					k.s(af, "1".ToString());
				}
				else{
					q = int.Parse((string)k.r(af));
					q++;
					k.s(af, q.ToString());
				}
				q = int.Parse((string)k.r(af));
				string ag = p;
				aj = aa;
				if(!aj){
					ag += "/";
				}
				n.Add(ag + af + "[" + q + "]");
			}
		}
	}
	return n;
}
/// <summary>
/// True only when the last segment, or d itself, ends in a bracketed integer: entry[2] is indexed,
/// entry is not, and entry[x] is not because the FormatException is caught.
/// </summary>
public bool IsIndexedSegment(string d){
	bool g = false;
	string k = d;
	bool aj = !d.StartsWith("/") || !(d.Length > 1);
	if(!aj){
		k = TextHelper.Substring(d, d.LastIndexOf('/') + 1);
	}
	int n = k.IndexOf('[');
	aj = n > -1 && k.EndsWith("]") && k.Length > 2;
	if(!aj){
		return g;
	}
	string p = TextHelper.Substring(k, n + 1, k.Length - 1);
	bool q = true;
	try {
		int.Parse(p);
	}
	catch (System.FormatException) 
	{
		q = false;
	}
	aj = !q;
	if(!aj){
		g = true;
	}
	return g;
}
/// <summary>
/// Builds one NameValueStore per node d resolves to and tags it with its path under "rss:title";
/// nodes that yield no values are dropped. Any exception ends the walk and returns the records
/// built so far.
/// </summary>
public EventQueue ReadRecords(string d){
	EventQueue g = new EventQueue();
	try {
		EventQueue k = ResolvePaths(d);
		for(int n = 0; n < k.F(); n++){
			string p = (string)k.vJ(n);
			NameValueStore q = new NameValueStore();
			bool ag = this.attributeNames != null;
			// Each spec is passed its index, which selects the matching "attrname" variable as an
			// override key.
			if(ag){
				for(int v = 0; v < this.attributeNames.Length; v++){
					MoveTo(p);
					this.AddAttributeValues(p, this.attributeNames[v], false, v, q);
				}
			}
			ag = !UseDefaultOutput();
			if(!ag){
				MoveTo((string)k.vJ(n));
				this.AddAttributeValues(p, "@", false, 0, q);
			}
			// Each "rawxml#" variable names another variable whose value is a spec read in raw
			// mode, stored as name="value" text.
			string[] x = DataSource != null ? DataSource.GetVariables().GetValues("rawxml#") : new string[0];
			for(int v = 0; v < x.Length; v++){
				this.AddAttributeValues((string)k.vJ(n), DataSource.GetVariable(x[v]), true, v, q);
			}
			// Without configured specs every leaf below the node is collected; a child with its
			// own children is flattened by CollectValues under that child's name.
			bool aa = this.attributeNames != null && this.attributeNames.Length != 0;
			if(!aa){
				MoveTo((string)k.vJ(n));
				EventQueue ab = ResolveChildPaths((string)k.vJ(n), "");
				ag = ab.F() > 0;
				if(ag){
					for(int v = 0; v < ab.F(); v++){
						MoveTo((string)ab.vJ(v));
						ag = GetLength() > 0;
						if(ag){
							CollectValues(ResolveChildPaths((string)ab.vJ(v), ""), GetCurrentName(), this.attributeNames, q);
							continue;
						}
						ag = !UseDefaultOutput();
						if(!ag){
							this.AddAttributeValues((string)ab.vJ(v), "@" + GetCurrentName() + "_", false, 0, q);
						}
						string ac = this.MapAttributeName(DataSource, GetCurrentName());
						string ad = ReadValue();
						ag = ad != null;
						if(!ag){
							continue;
						}
						// A first value is stored as a string, a second turns the entry into an
						// EventQueue holding both, and later values are appended.
						ag = q.r(ac) != null;
						if(!ag){
							q.s(ac, ad);
							continue;
						}
						ag = !(q.r(ac) is string);
						if(!ag){
							EventQueue ae = new EventQueue();
							ae.Add(q.r(ac));
							ae.Add(ad);
							q.s(ac, ae);
						}
						else{
							ag = !(q.r(ac) is EventQueue);
							if(!ag){
								((EventQueue)q.r(ac)).Add(ad);
								continue;
							}
						}
					}
				}
				else{
					// A node without children contributes its own value under its own name, if
					// that value is non-empty.
					ag = StringHelper.IsNullOrEmpty(ReadValue());
					if(!ag){
						q.s(GetCurrentName(), ReadValue());
					}
				}
			}
			ag = q.e() <= 0;
			if(!ag){
				q.s("rss:title", (string)k.vJ(n));
				g.Add(q);
			}
		}
	}
	catch (System.Exception) 
	{
	}
	return g;
}
/// <summary>
/// Recursively flattens the subtree at each path into n, joining ancestor names with underscores,
/// so a name leaf under author is keyed by the mapped form of author_name. Null values are skipped
/// and repeats become an EventQueue, as in ReadRecords.
/// </summary>
private void CollectValues(EventQueue d, string g, string[] k, NameValueStore n){
	string p = "";
	bool ab = StringHelper.IsNullOrEmpty(g);
	if(!ab){
		p = g + "_";
	}
	for(int q = 0; q < d.F(); q++){
		MoveTo((string)d.vJ(q));
		ab = !UseDefaultOutput();
		if(!ab){
			this.AddAttributeValues((string)d.vJ(q), "@" + p + GetCurrentName() + "_", false, 0, n);
		}
		ab = GetLength() > 0;
		if(!ab){
			string v = this.MapAttributeName(DataSource, p + GetCurrentName());
			string x = ReadValue();
			ab = x != null;
			if(!ab){
				continue;
			}
			ab = !n.ContainsKey(v);
			if(!ab){
				ab = !(n.r(v) is string);
				if(!ab){
					EventQueue aa = new EventQueue();
					aa.Add(n.r(v));
					aa.Add(x);
					n.s(v, aa);
				}
				else{
					EventQueue aa = (EventQueue)n.r(v);
					aa.Add(x);
				}
			}
			else{
				n.s(v, x);
			}
			continue;
		}
		CollectValues(ResolveChildPaths((string)d.vJ(q), ""), p + GetCurrentName(), k, n);
	}
}
private bool AddAttributeValues(string d, string g, bool k, int n, NameValueStore p){
	EventQueue q = null;
	string v = g;
	string x = null;
	bool aa = false;
	string ab = "";
	string ac = "";
	// A spec without '@' names an element, so it gains a leading '/' and takes the path branch.
	bool av = !(g.IndexOf('@') == -1);
	if(!av){
		g = (g.StartsWith("/") ? "" : "/") + g;
	}
	MoveTo(d);
	av = !(g.IndexOf('/') == -1);
	if(!av){
		int ad = g.IndexOf('@');
		g = TextHelper.Substring(g, ad + 1);
		string[] ae = StringHelper.Uw(g, ':');
		av = ae.Length > 1;
		if(av){
			ab = ae[0];
			ac = ae[1];
		}
		else{
			ab = "";
			ac = ae[0];
		}
		av = !UseDefaultOutput();
		// In default output the text after '@' becomes a key prefix instead of a name to match, so
		// @author_ stores attribute href under author_ plus its mapped name.
		if(!av){
			ab = ac;
		}
		for(int af = 0; af < GetCount(); af++){
			string ag = this.GetNameAt(af);
			// In default output every attribute is taken and the loop continues; otherwise it
			// stops at the first whose type and name both match.
			av = (GetTypeAt(af).Equals(ab) && GetNameAt(af).Equals(ac)) || UseDefaultOutput();
			if(!av){
				continue;
			}
			x = GetRawValueAt(af);
			ac = ag;
			aa = true;
			av = k || DataSource == null;
			if(!av){
				ac = this.MapAttributeName(DataSource, ac);
				av = StringHelper.IsNullOrEmpty(DataSource.GetVariableAt("attrname", n));
				if(!av){
					ac = DataSource.GetVariableAt("attrname", n);
				}
			}
			av = !UseDefaultOutput();
			if(!av){
				ac = ab + ac;
			}
			av = !k;
			if(!av){
				ac = StringHelper.DecodeXmlName(ac);
				x = ac + "=\"" + x + "\"";
			}
			av = p.r(ac) != null;
			if(!av){
				p.s(ac, x);
			}
			else{
				av = !(p.r(ac) is string);
				if(!av){
					EventQueue ah = new EventQueue();
					ah.Add(p.r(ac));
					ah.Add(x);
					p.s(ac, ah);
				}
				else{
					av = !(p.r(ac) is EventQueue);
					if(!av){
						((EventQueue)p.r(ac)).Add(x);
					}
				}
			}
			av = UseDefaultOutput();
			if(!av){
				break;
			}
		}
	}
	else{
		string aj = TextHelper.Substring(g, g.LastIndexOf('/') + 1);
		bool ak = true;
		int ad = aj.IndexOf('@');
		av = ad > -1;
		if(av){
			ac = TextHelper.Substring(aj, ad + 1);
			// v keeps the element path without its attribute segment, so link/@href becomes link.
			v = TextHelper.Substring(v, 0, v.LastIndexOf('/'));
			string[] ae = StringHelper.Uw(ac, ':');
			av = ae.Length > 1;
			if(av){
				ab = ae[0];
				ac = ae[1];
			}
			else{
				ab = "";
				ac = ae[0];
			}
		}
		else{
			ak = false;
		}
		av = !d.EndsWith("/");
		if(!av){
			// This drops only the trailing "/".
			d = TextHelper.Substring(d, 0, d.Length - 1);
		}
		av = !v.StartsWith("/");
		if(!av){
			v = TextHelper.Substring(v, 1);
		}
		string ao = d + "/" + v;
		q = ResolvePaths(ao);
		bool ap = false;
		string aq = "";
		// An override key applies to every resolved node: a map: entry that changes the name,
		// superseded by a non-empty attrname variable.
		av = k || DataSource == null;
		if(!av){
			string ar = this.MapAttributeName(DataSource, ac);
			av = ar.Equals(ac);
			if(!av){
				aq = ar;
				ap = true;
			}
			string @as = DataSource.GetVariableAt("attrname", n);
			av = StringHelper.IsNullOrEmpty(@as);
			if(!av){
				aq = @as;
				ap = true;
			}
		}
		for(int an = 0; an < q.F(); an++){
			MoveTo((string)q.vJ(an));
			av = !ak;
			if(!av){
				for(int af = 0; af < GetCount(); af++){
					av = !(GetTypeAt(af).Equals(ab) && GetNameAt(af).Equals(ac));
					if(!av){
						x = GetRawValueAt(af);
						aa = true;
						av = !k;
						if(!av){
							ac = StringHelper.DecodeXmlName(ac);
							x = ac + "=\"" + x + "\"";
						}
						break;
					}
				}
			}
			else{
				x = ReadValue();
				av = !k;
				if(!av){
					x = GetNodeText();
				}
			}
			// Without an override the key is the whole spec with one leading '@' or '/' removed,
			// then decoded.
			string at = StringHelper.DecodeXmlName(TrimLeadingMarker(g));
			av = !ap;
			if(!av){
				at = aq;
			}
			av = p.r(at) != null;
			if(!av){
				p.s(at, x);
			}
			else{
				av = !(p.r(at) is string);
				if(!av){
					EventQueue ah = new EventQueue();
					ah.Add(p.r(at));
					ah.Add(x);
					p.s(at, ah);
				}
				else{
					av = !(p.r(at) is EventQueue);
					if(!av){
						((EventQueue)p.r(at)).Add(x);
					}
				}
			}
		}
	}
	return aa;
}
/// <summary>
/// Takes a single key=value pair, else throws ArgumentException. defaultoutputall (any case) sets
/// the flag, and a CompileException from parsing leaves it false; every other pair goes to the
/// reader's ConvertValue.
/// </summary>
public void SetConfig(string d){
	string[] g = StringHelper.Uw(d, '=');
	bool n = g.Length == 2;
	if(!n){
		throw new System.ArgumentException("The config must be a key-value pair.");
	}
	n = !g[0].ToLower().Equals("defaultoutputall");
	if(!n){
		try {
			this.defaultOutputAll = BooleanParser.IsTrue(g[1]);
		}
		catch (CompileException) 
		{
			this.defaultOutputAll = false;
		}
	}
	else{
		((MetadataReader)Reader).ConvertValue(d);
	}
}
/// <summary>
/// True only when enabled and no attribute specs are configured, so default output never mixes with
/// explicit specs.
/// </summary>
public bool UseDefaultOutput(){
	return this.defaultOutputAll && (this.attributeNames == null || this.attributeNames.Length == 0);
}
private string TrimLeadingMarker(string d){
	return d.StartsWith("@") || d.StartsWith("/") ? TextHelper.Substring(d, 1) : d;
}
/// <summary>
/// Returns g unchanged without a data source. Otherwise it keeps only the part after the last colon
/// in each underscore-separated piece, so atom:author_atom:name becomes author_name, unless a map:
/// variable whose name after its first four characters equals the original g, ignoring case,
/// supplies the key; with map:title set to Headline, Title maps to Headline.
/// </summary>
public string MapAttributeName(CommandArguments d, string g){
	bool ad = !(DataSource == null);
	if(!ad){
		return g;
	}
	string k = "";
	string[] n = StringHelper.Uw(g, '_');
	for(int p = 0; p < n.Length; p++){
		string[] q = StringHelper.Uw(n[p], ':');
		ad = p > 0;
		if(ad){
			k += "_";
		}
		k += q[q.Length - 1];
	}
	string[] v = new string[1]{"map:*"};
	NameValueStore x = LoadNodeTable(d, v);
	KeyEnumerator aa = x.i();
	while(aa.Dn()){
		string ab = (string)aa.DS();
		ad = g == null || ab == null || !g.ToLower().Equals(TextHelper.Substring(ab, 4).ToLower());
		if(!ad){
			k = (string)x.r(ab);
			break;
		}
	}
	return k;
}
/// <summary>
/// Collects every variable matching one of the patterns in g into a store keyed by variable name.
/// </summary>
public static NameValueStore LoadNodeTable(CommandArguments d, string[] g){
	NameValueStore k = new NameValueStore();
	for(int n = 0; n < g.Length; n++){
		string[] p = d.GetVariables().GetValues(g[n]);
		for(int q = 0; q < p.Length; q++){
			string v = p[q];
			string x = d.GetVariable(v);
			k.s(v, x);
		}
	}
	return k;
}
/// <summary>
/// With no children the current value is returned; otherwise each child's node text is appended
/// after a space, so the result then begins with a space.
/// </summary>
public string GetCombinedText(string d){
	string g = "";
	EventQueue k = ResolveChildPaths(d, "");
	bool x = !(k.F() == 0);
	if(!x){
		g = ReadValue();
	}
	for(int n = 0; n < k.F(); n++){
		string p = (string)k.vS(n);
		MoveTo(p);
		string q = GetNodeText();
		g = g + " " + q;
	}
	return g;
}
/// <summary>
/// Each virtual accessor from here down forwards one call to the MetadataReader held in Reader, so
/// a subclass can supply another source by overriding them.
/// </summary>
public virtual int GetCount(){
	return ((MetadataReader)Reader).GetCountB();
}
public virtual string GetNameAt(int d){
	return ((MetadataReader)Reader).GetNameB(d);
}
public virtual string GetValueAt(int d){
	return ((MetadataReader)Reader).GetValueB(d);
}
public virtual string GetTypeAt(int d){
	return ((MetadataReader)Reader).GetTypeB(d);
}
public virtual string GetRawValueAt(int d){
	return ((MetadataReader)Reader).GetDescriptionB(d);
}
public virtual int GetLength(){
	return ((MetadataReader)Reader).GetCountC();
}
public virtual string GetPrefixAt(int d){
	return ((MetadataReader)Reader).GetNameC(d);
}
public virtual string GetNamespaceAt(int d){
	return ((MetadataReader)Reader).GetValueC(d);
}
public virtual string GetLocalNameAt(int d){
	return ((MetadataReader)Reader).GetTypeC(d);
}
public virtual string GetKeyAt(int d){
	return ((MetadataReader)Reader).GetDescriptionC(d);
}
public virtual string GetCurrentName(){
	return ((MetadataReader)Reader).GetStringH();
}
public virtual string GetCurrentPath(){
	return ((MetadataReader)Reader).GetStringM();
}
public virtual string GetCurrentNamespace(){
	return ((MetadataReader)Reader).GetStringX();
}
public virtual string GetCurrentText(){
	return ((MetadataReader)Reader).GetStringB();
}
/// <summary>
/// Repositions the shared reader; every positional accessor afterwards reads from this node.
/// </summary>
public virtual void MoveTo(string d){
	((MetadataReader)Reader).SetStringValue(d);
}
/// <summary>
/// Sends the expression as a HasXPath= setting and converts the reply with ToBool, passing false as
/// its default.
/// </summary>
public virtual bool TestXPath(string d){
	bool g = StringHelper.ToBool(((MetadataReader)Reader).ConvertValue("HasXPath=" + d), false);
	return g;
}
public virtual string GetRootName(){
	return ((MetadataReader)Reader).GetStringZ();
}
public virtual string GetNodeText(){
	return ((MetadataReader)Reader).GetStringJO();
}
public virtual string ReadValue(){
	return ((MetadataReader)Reader).GetStringJq();
}
public virtual string GetPathAt(int d){
	return ((MetadataReader)Reader).GetNameA(d);
}
public virtual int GetDepth(){
	return ((MetadataReader)Reader).GetCountA();
}
public virtual string GetChildNameAt(int d){
	return ((MetadataReader)Reader).GetValueA(d);
}
public static string PathSeparator = "/";
/// <summary>
/// Set only through SetConfig; read by UseDefaultOutput.
/// </summary>
private bool defaultOutputAll = false;
/// <summary>
/// Base of the namespace given to children without one; the child's local name is appended, and
/// ExpandPaths recognises such children by comparing against that sum.
/// </summary>
private string customNamespaceBase = "http://www.w3.org/XML/melmetro/namespace/";
}
}
