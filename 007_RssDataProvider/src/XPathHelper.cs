/*
 * Evaluates a small XPath subset against an XmlReaderHandle, and runs an OAuth access-token
 * operation. XPathHelper parses a path into XPathNode steps with ParsePath. It then walks the
 * handle by building position strings such as "/[1]/[3]/", which HasFeature tests and
 * SetCurrentBaseUri moves to; SelectSingleValue reads one value and SelectNodes returns the
 * position strings of matched nodes. The handle's current position is shared state: navigation
 * moves it, while SelectNodes, FindPredicateMatch and MatchesPredicates set it back before they
 * return. GetAccessTokenOperation.Execute lets OAuthSettingsCopier fill empty OAuth settings from
 * the "_connection" reader, builds an OAuthContext, and writes the returned token, secret and
 * parameters back as one output row.
 */
namespace RssDataProvider
{
    using System;
    using System.Text;
#pragma warning disable 1591

    /// <summary>
    /// Holds no state of its own: every method reads and moves the current position of the
    /// XmlReaderHandle it is given, so results depend on where that handle stands when called.
    /// </summary>
    internal sealed class XPathHelper
    {
        public static string SelectSingleValue(XmlReaderHandle b, string d)
        {
            StringList<XPathNode> e;
            XPathNode g;
            string k;
            if (b == null)
            {
                throw new CacheException("XPathHelper", "XPath handler must be set");
            }
            // An empty path is not an error; it simply reads as no value.
            if (StringUtil2.IsNullOrEmpty(d))
            {
                k = null;
            }
            else
            {
                e = ParsePath(d);
                if (e == null)
                {
                    k = null;
                }
                else
                {
                    if (NavigateTo(b, e))
                    {
                        // The last step decides what is read. NavigateTo leaves an attribute step
                        // out of the position, so the handle sits on the owning element when
                        // GetAttribute runs.
                        g = e.Get(e.Size() - 1);
                        if (g.Kind == 1)
                        {
                            k = b.GetAttribute(g.Name);
                        }
                        else
                        {
                            k = b.GetCurrentValue();
                        }
                    }
                    else
                    {
                        k = null;
                    }
                }
            }
            return k;
        }

        /// <summary>
        /// Returns position strings of the selected nodes, in a form SetCurrentBaseUri accepts.
        /// When e is true, each step is matched level by level by probing the children of every
        /// current candidate. When e is false, the path is navigated once with NavigateTo, and the
        /// result is that node or it and its numbered siblings. An empty path gives an empty list,
        /// and the handle's position is restored in the finally block.
        /// </summary>
        public static StringList<string> SelectNodes(XmlReaderHandle b, string d, bool e)
        {
            StringList<string> g;
            string k, l;
            bool m;
            StringList<XPathNode> n, r;
            XPathNode v;
            int x;
            string y;
            StringBuilder z;
            int aa;
            XPathNode ab;
            StringList<string> ad;
            XPathNode ae;
            bool af;
            string ag;
            int ah;
            char ai, aj;
            int ak;
            string al;
            StringList<string> am;
            if (b == null)
            {
                throw new CacheException("XPathHelper", "XPath handler must be set");
            }
            g = new StringList<string>();
            if (StringUtil2.IsNullOrEmpty(d))
            {
                am = g;
            }
            else
            {
                k = d;
                if (k.Length > 1 && k.EndsWith("/*"))
                {
                    k = k.Substring(0, k.Length - 1);
                }
                // This tests the original d, so only the exact path "/" takes this shortcut,
                // answering with the first top-level position "/[1]/".
                if ("/".Equals(d))
                {
                    g.Add("/[1]/");
                    am = g;
                }
                else
                {
                    // l is the handle's current position, or "/" when it is empty; relative paths
                    // are resolved against it, and the finally block puts it back.
                    l = StringUtil2.IfEmpty(b.GetCurrentBaseUri(), "/");
                    m = k.StartsWith("/");
                    n = null;
                    r = null;
                    // A relative path under a non-root position is parsed on top of that
                    // position's steps, so ".." in k can climb out of it. In e mode the base steps
                    // are copied first, because ParsePath appends into the list it is given and n
                    // must stay unchanged for the common-prefix comparison below.
                    if (!m && !l.Equals("/"))
                    {
                        n = ParsePath(l);
                        if (e)
                        {
                            r = new StringList<XPathNode>();
                            foreach (XPathNode t in n)
                            {
                                r.Add(t);
                            }
                            r = ParsePath(k, r);
                        }
                        else
                        {
                            r = ParsePath(k, n);
                        }
                    }
                    else
                    {
                        // A relative path at the root is made absolute by seeding an empty-named
                        // root step, the same step a leading "/" produces; an absolute path gets a
                        // fresh list from ParsePath.
                        if (!m)
                        {
                            m = true;
                            r = new StringList<XPathNode>();
                            v = new XPathNode();
                            v.Name = "";
                            r.Add(v);
                        }
                        r = ParsePath(k, r);
                    }
                    if (r == null || r.Size() <= 0)
                    {
                        am = g;
                    }
                    else
                    {
                        try
                        {
                            if (e)
                            {
                                // x is the index of the next step to match, and y the position
                                // string matching starts from.
                                x = 0;
                                y = l;
                                if (m)
                                {
                                    // Absolute matching starts at "/[1]/". Step 0 is the empty
                                    // root, and step 1 is checked against the node at that
                                    // position, then matching resumes at step 2. A step 1 that is
                                    // a plain "[1]" without predicates names that position
                                    // directly and needs no check.
                                    b.SetCurrentBaseUri(y = "/[1]/");
                                    v = r.Size() > 1 ? r.Get(1) : null;
                                    if (v != null && (v.Kind != 0 || !"[1]".Equals(v.Name) || (v.Predicates != null && v.Predicates.Size() > 0)) && !MatchesNode(b, y, v))
                                    {
                                        return g;
                                    }
                                    x = 2;
                                }
                                else
                                {
                                    // For a relative path, x becomes the number of leading steps
                                    // the current position and the combined path share. Fewer than
                                    // two shared steps means the path climbed above the first
                                    // top-level node, so nothing is returned.
                                    while (x < n.Size() && x < r.Size() && n.Get(x).Equals(r.Get(x)))
                                    {
                                        x++;
                                    }
                                    if (x < 2)
                                    {
                                        return g;
                                    }
                                    // When ".." removed steps, the start position is rebuilt from
                                    // the shared step names. Example: base "/[1]/[3]/" parses to
                                    // "", "[1]", "[3]", and k "../item" gives "", "[1]", "item".
                                    // Then x is 2, y becomes "/[1]/", and "item" is matched from
                                    // there.
                                    if (x < n.Size())
                                    {
                                        z = new StringBuilder();
                                        for (aa = 0; aa < x; aa++)
                                        {
                                            z.Append(n.Get(aa).Name).Append("/");
                                        }
                                        b.SetCurrentBaseUri(y = z.ToString());
                                    }
                                    else
                                    {
                                        // Otherwise the current position is used as it is, with a
                                        // trailing slash so step names can be appended to it.
                                        if (!y.EndsWith("/"))
                                        {
                                            y += "/";
                                        }
                                    }
                                }
                                // A trailing slash adds an unnamed step. MatchesNode treats a
                                // null name as a wildcard, so every child at that level matches.
                                if (k.EndsWith("/"))
                                {
                                    ab = new XPathNode();
                                    ab.Name = null;
                                    r.Add(ab);
                                }
                                // g holds the candidate positions of the current level, starting
                                // with y alone. Each pass moves it into ad and fills a new g with
                                // the children that match step x. The loop ends when the steps run
                                // out or no candidate is left.
                                ad = new StringList<string>();
                                g.Add(y);
                                while (x < r.Size() && g.Size() > 0)
                                {
                                    // Clears the list from two passes back, which nothing refers
                                    // to any more, before ad takes over the previous level; on the
                                    // first pass this is the empty starter list.
                                    ad.Clear();
                                    ad = g;
                                    g = new StringList<string>();
                                    ae = r.Get(x);
                                    // af is true for a plain element step without predicates whose
                                    // name ends in a bracket and whose text after the first "["
                                    // passes StringUtil2.IsNumber, such as "[3]" or "item[2]".
                                    // Such a step is looked up directly instead of scanning every
                                    // child.
                                    af = ae.Kind == 0 && ae.Name != null && (ae.Predicates == null || ae.Predicates.Size() <= 0) && (ae.Name.Contains("[") && ae.Name.EndsWith("]")) && StringUtil2.IsNumber(StringUtil.Substring(ae.Name, ae.Name.IndexOf('[') + 1, ae.Name.Length - 1));
                                    for (aa = 0; aa < ad.Size(); aa++)
                                    {
                                        ag = ad.Get(aa);
                                        // Each candidate is entered before its step is tested,
                                        // because the relative strings given to HasFeature and
                                        // SetCurrentBaseUri below are read from the position just
                                        // set.
                                        b.SetCurrentBaseUri(ag);
                                        if (af)
                                        {
                                            // A hit extends the candidate's position by the step
                                            // name, e.g. "/[1]/" with step "[2]" gives
                                            // "/[1]/[2]/".
                                            if (b.HasFeature(ae.Name))
                                            {
                                                g.Add(ag + ae.Name + "/");
                                            }
                                        }
                                        else
                                        {
                                            // Probes the children "[1]", "[2]", ... until HasFeature
                                            // fails. Each hit goes back up with ".." so the next
                                            // sibling is probed from the same parent.
                                            ah = 1;
                                            // k is reused as the probe name here, so the path text
                                            // is gone after this loop; nothing later in this
                                            // branch reads it.
                                            k = "[1]";
                                            while (b.HasFeature(k))
                                            {
                                                b.SetCurrentBaseUri(k);
                                                y = ag + k + "/";
                                                // y is the child's full position, passed on so
                                                // predicate evaluation can return the handle to it.
                                                if (MatchesNode(b, y, ae))
                                                {
                                                    g.Add(y);
                                                }
                                                b.SetCurrentBaseUri("..");
                                                k = "[" + (ah = ah + 1) + "]";
                                            }
                                        }
                                    }
                                    x++;
                                }
                                ad.Clear();
                                // A match needs every step consumed; if the loop stopped early
                                // because no candidate was left, the result is empty.
                                if (x < r.Size())
                                {
                                    g.Clear();
                                }
                            }
                            else
                            {
                                // NavigateTo resolves predicates to positions and leaves the
                                // handle on the target, whose position string is then read back as
                                // y.
                                if (NavigateTo(b, r))
                                {
                                    y = b.GetCurrentBaseUri();
                                    // The trailing slash of y is made to agree with that of the
                                    // requested path: if y ends in '/' and k does not, the slash
                                    // is dropped; if k ends in '/' and y does not, one is added.
                                    ai = k[k.Length - 1];
                                    aj = y[y.Length - 1];
                                    if (ai != aj)
                                    {
                                        if (aj == '/')
                                        {
                                            y = y.Substring(0, y.Length - 1);
                                        }
                                        else if (ai == '/')
                                        {
                                            y += '/';
                                        }
                                    }
                                    // A path ending in an explicit position such as "item[2]"
                                    // selects just that node.
                                    if (k.EndsWith("]"))
                                    {
                                        g.Add(y);
                                    }
                                    else
                                    {
                                        // Otherwise the node and its numbered siblings are listed.
                                        // For k "/rss/channel/item", with y read back as
                                        // "/rss/channel/item/", the slash is dropped,
                                        // "/rss/channel/item[1]" is added unchecked, and
                                        // "item[2]", "item[3]" and so on follow while HasFeature
                                        // accepts them. For k ending in '/', probing starts at
                                        // "[1]", so every child is listed.
                                        ak = 1;
                                        if (ai != '/')
                                        {
                                            g.Add(y + "[1]");
                                            ak = 2;
                                        }
                                        while (true)
                                        {
                                            al = y + "[" + ak++ + "]";
                                            if (b.HasFeature(al))
                                            {
                                                g.Add(al);
                                            }
                                            else
                                            {
                                                break;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        finally
                        {
                            // Runs on every exit, including the early returns inside the try, so
                            // callers get their position back.
                            b.SetCurrentBaseUri(l);
                        }
                        am = g;
                    }
                }
            }
            return am;
        }

        /// <summary>
        /// Builds a position string step by step and succeeds only when HasFeature accepts the whole
        /// string. Steps with predicates are first resolved to a positional "[n]" by
        /// FindPredicateMatch, so any predicate that fails gives false right away.
        /// </summary>
        private static bool NavigateTo(XmlReaderHandle b, StringList<XPathNode> d)
        {
            StringBuilder e;
            int g;
            XPathNode k;
            string l;
            bool m;
            if (b == null)
            {
                throw new CacheException("XPathHelper", "XPath handler must be set");
            }
            if (d == null || d.Size() == 0)
            {
                m = false;
            }
            else
            {
                e = new StringBuilder();
                // Each step adds its name or resolved position followed by '/', so steps "",
                // "rss", "channel" build "/rss/channel/".
                for (g = 0; g < d.Size(); g++)
                {
                    k = d.Get(g);
                    // An attribute step may only come last. It adds nothing to the position
                    // string, so a path to an attribute navigates to its element.
                    if (k.Kind == 1)
                    {
                        if (g == d.Size() - 1)
                        {
                            break;
                        }
                        else
                        {
                            throw new CacheException("XPathHelper", "@Attribute should at end of xpath");
                        }
                    }
                    l = k.Name;
                    if (k.Predicates != null && k.Predicates.Size() > 0)
                    {
                        // Gets the prefix built so far and returns "[n]", the position of the
                        // first matching child under it, which stands in for the name in the
                        // position string.
                        l = FindPredicateMatch(b, e.ToString(), k);
                        if (StringUtil2.IsNullOrEmpty(l))
                        {
                            return false;
                        }
                    }
                    e.Append(l).Append("/");
                }
                // Only the complete string is tested, and the handle moves to it only when
                // HasFeature accepts it.
                if (!b.HasFeature(e.ToString()))
                {
                    m = false;
                }
                else
                {
                    b.SetCurrentBaseUri(e.ToString());
                    m = true;
                }
            }
            return m;
        }

        private static string FindPredicateMatch(XmlReaderHandle b, string d, XPathNode e)
        {
            int g;
            string k, l, m;
            if (b == null)
            {
                throw new CacheException("XPathHelper", "XPath handler must be set");
            }
            if (e == null || e.Kind != 0)
            {
                throw new CacheException("XPathHelper", "Node must be element type");
            }
            if (e.Predicates == null || e.Predicates.Size() <= 0)
            {
                m = e.Name;
            }
            else
            {
                // Quick rejection: when the prefix has no child of that name, no numbered child
                // can match either.
                if (!b.HasFeature(d + e.Name))
                {
                    m = null;
                }
                else
                {
                    try
                    {
                        // Counts children from 1 until HasFeature fails, so the scan stops at the first
                        // missing index.
                        for (g = 1; true; g++)
                        {
                            k = "[" + g + "]";
                            l = d + k;
                            if (b.HasFeature(l))
                            {
                                b.SetCurrentBaseUri(l);
                                // The count n runs over all children, not only those named like
                                // the step, so "[3]" means the third child of any name.
                                if (e.Name.Equals(b.GetCurrentName()))
                                {
                                    if (MatchesPredicates(b, l, e.Predicates))
                                    {
                                        return k;
                                    }
                                }
                            }
                            else
                            {
                                break;
                            }
                        }
                    }
                    finally
                    {
                        // The scan entered each child, so the prefix position is restored whether
                        // a match was returned or not.
                        b.SetCurrentBaseUri(d);
                    }
                    m = null;
                }
            }
            return m;
        }

        /// <summary>
        /// Tests the node the handle is on against one step. A null name, the wildcard step
        /// SelectNodes appends for a trailing slash, matches anything. An element step needs a name
        /// equal to GetCurrentName, compared case-sensitively, plus all its predicates true. An
        /// attribute step throws. d is the node's position, passed on so predicates can return to
        /// it.
        /// </summary>
        private static bool MatchesNode(XmlReaderHandle b, string d, XPathNode e)
        {
            bool g;
            if (e.Kind == 0 && e.Name == null)
            {
                g = true;
            }
            else if (e.Kind == 0 && e.Name.Equals(b.GetCurrentName()))
            {
                if (e.Predicates == null || e.Predicates.Size() <= 0)
                {
                    g = true;
                }
                else
                {
                    g = MatchesPredicates(b, d, e.Predicates);
                }
            }
            else if (e.Kind == 1)
            {
                throw new CacheException("XPathHelper", "@Attribute doesn't support for SelectNodes.");
            }
            else
            {
                g = false;
            }
            return g;
        }

        /// <summary>
        /// All predicates of a step must hold; they are checked in order, and checking stops at the
        /// first false one. An empty list is satisfied. A predicate whose two sides are the same
        /// text, such as 'a'='a', counts as true without evaluation. Before each predicate after
        /// the first, the handle goes back to d, because evaluating a path predicate moves it, and
        /// it is left at d on return.
        /// </summary>
        private static bool MatchesPredicates(XmlReaderHandle b, string d, StringList<string> e)
        {
            int g = 0;
            while (g < e.Size())
            {
                string[] k = SplitPredicate(e.Get(g));
                string l = k[0];
                string m = k[1];
                if (l.Equals(m))
                {
                }
                else
                {
                    if (g > 0)
                    {
                        b.SetCurrentBaseUri(d);
                    }
                    if (EvaluatePredicate(b, d, l, m))
                    {
                        g++;
                        continue;
                    }
                    break;
                }
                g++;
            }
            b.SetCurrentBaseUri(d);
            // g reaching the end means no predicate stopped the loop.
            if (g >= e.Size())
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        private static string[] SplitPredicate(string b)
        {
            bool d = b.StartsWith("\"") || b.StartsWith("'");
            char e = b[0];
            int g = d ? 1 : 0;
            while (g < b.Length)
            {
                char k = b[g];
                if (d && k == e)
                {
                    d = false;
                }
                else if (!d && k == '=')
                {
                    break;
                }
                g++;
            }
            // g stops on the '=' or at the end, so the '=' itself goes into neither part.
            string l = b.Substring(0, g);
            string m = null;
            if (g < b.Length)
            {
                m = b.Substring(g + 1);
            }
            string[] n = {
				l, m
			};
            return n;
        }

        private static bool EvaluatePredicate(XmlReaderHandle b, string d, string e, string g)
        {
            string k = null;
            string l;
            if (e.StartsWith("'") || e.StartsWith("\""))
            {
                k = StringUtil.Substring(e, 1, e.Length - 1);
            }
            else if (e.StartsWith("@"))
            {
                k = b.GetAttribute(e.Substring(1));
            }
            else if (e.Equals(".")) 
            {
                k = b.GetCurrentValue();
            }
            else
            {
                // Joins d and e with exactly one '/', e.g. "/[1]/[2]/" and "title" give
                // "/[1]/[2]/title", which SelectSingleValue navigates from the root.
                k = SelectSingleValue(b, d.EndsWith("/") ? d + e : d + "/" + e);
            }
            if (g == null)
            {
                if (!StringUtil2.IsNullOrEmpty(k))
                {
                    return true;
                }
            }
            else
            {
                // Reading the left side may have moved the handle, so it goes back to d before the
                // right side is read; an @attribute or "." on the right depends on that.
                b.SetCurrentBaseUri(d);
                l = null;
                if (g.StartsWith("'") || g.StartsWith("\""))
                {
                    l = StringUtil.Substring(g, 1, g.Length - 1);
                }
                else if (g.StartsWith("@"))
                {
                    l = b.GetAttribute(g.Substring(1));
                }
                else if (g.Equals(".")) 
                {
                    l = b.GetCurrentValue();
                }
                else
                {
                    l = SelectSingleValue(b, d.EndsWith("/") ? d + g : d + "/" + g);
                }
                if (!StringUtil2.IsNullOrEmpty(k) && k.Equals(l))
                {
                    return true;
                }
            }
            return false;
        }

        private static StringList<XPathNode> ParsePath(string b)
        {
            return ParsePath(b, null);
        }

        private static StringList<XPathNode> ParsePath(string b, StringList<XPathNode> d)
        {
            StringList<XPathNode> e;
            StringBuilder g;
            XPathNode k;
            int l;
            char m;
            StringBuilder n;
            bool r;
            char t, v;
            StringList<XPathNode> x;
            if (StringUtil2.IsNullOrEmpty(b))
            {
                x = null;
            }
            else
            {
                e = d == null ? new StringList<XPathNode>() : d;
                g = new StringBuilder();
                k = new XPathNode();
                for (l = 0; l < b.Length; l++)
                {
                    m = b[l];
                    switch (m)
                    {
                        case '/':
                            // A leading '/' or a doubled "//" closes an empty name, which becomes
                            // an empty-named step.
                            k.Name = g.ToString();
                            AppendNode(e, k);
                            k = new XPathNode();
                            g.Remove(0, g.Length);
                            break;
                        case '[':
                            n = new StringBuilder();
                            r = false;
                            t = '"';
                            // Quote characters are copied into the bracket text and their kind
                            // remembered, so a ']' inside 'a]b' does not end the bracket. The
                            // closing ']' is not copied, and l is left on it so the outer loop
                            // continues after it. Without a ']' the rest of the string is taken.
                            for (l++; l < b.Length; l++)
                            {
                                v = b[l];
                                if (r)
                                {
                                    if (v == t)
                                    {
                                        r = false;
                                    }
                                }
                                else
                                {
                                    if (v == ']')
                                    {
                                        break;
                                    }
                                    if (v == '\'' || v == '"')
                                    {
                                        r = true;
                                        t = v;
                                    }
                                }
                                n.Append(v);
                            }
                            // When StringUtil2.IsWholeNumber accepts the text, "[2]" stays in the
                            // name, giving names like "item[2]" that are used directly as
                            // positions.
                            if (StringUtil2.IsWholeNumber(n.ToString()))
                            {
                                g.Append('[').Append(n.ToString()).Append(']');
                            }
                            else
                            {
                                if (k.Predicates == null)
                                {
                                    k.Predicates = new StringList<string>();
                                }
                                k.Predicates.Add(n.ToString());
                            }
                            break;
                        case '@':
                            // The '@' is not kept in the name: "@href" gives an attribute step
                            // named "href".
                            k.Kind = 1;
                            break;
                        default:
                            g.Append(m);
                            break;
                    }
                }
                // Text after the last '/' forms the final step; a path ending in '/' adds no step
                // here.
                if (g.Length > 0)
                {
                    k.Name = g.ToString();
                    AppendNode(e, k);
                }
                x = e;
            }
            return x;
        }

        /// <summary>
        /// Adds one parsed step while applying path rules: nothing may follow an attribute step,
        /// "." adds nothing, and ".." removes the previous step. ".." with no step to remove, or
        /// with only the empty root step left, throws. Example: "/a/b/../c" ends as "", "a", "c".
        /// </summary>
        private static void AppendNode(StringList<XPathNode> b, XPathNode d)
        {
            // e is the previous step, checked first so that no step can follow an attribute.
            XPathNode e = b.Size() > 0 ? b.Get(b.Size() - 1) : null;
            if (e != null && e.Kind == 1)
            {
                throw new CacheException("XPathHelper", "@Attribute should at end of xpath.");
            }
            if (d.Kind == 1)
            {
                b.Add(d);
            }
            else if (".".Equals(d.Name))
            {
                return;
            }
            else if ("..".Equals(d.Name))
            {
                if (b.Size() < 1 || (b.Size() == 1 && e.Kind == 0 && "".Equals(e.Name)))
                {
                    throw new CacheException("XPathHelper", "Invalid XPath.");
                }
                b.RemoveAt(b.Size() - 1);
            }
            else
            {
                b.Add(d);
            }
        }
    }


    /// <summary>
    /// One parsed path step. Kind 0 is an element step and Kind 1 an attribute step, as ParsePath
    /// sets it on '@'. Name is null for the wildcard step and empty for the root step. Predicates
    /// holds, in written order, the bracket texts that are not whole numbers.
    /// </summary>
    internal sealed class XPathNode
    {
        /// <summary>
        /// Two steps are equal when kind, name and predicates (count and each text in order) all
        /// match, with null equal only to null; SelectNodes relies on this to find the shared
        /// prefix of two step lists. Against any other object, an element step is equal when its
        /// non-null Name equals that object, such as the same string.
        /// </summary>
        public override bool Equals(object a)
        {
            XPathNode b;
            int d;
            bool e;
            if (a is XPathNode)
            {
                b = (XPathNode)a;
                if (b.Kind != Kind)
                {
                    e = false;
                }
                else if (!((b.Name == null) == (this.Name == null) && (b.Name == null || b.Name.Equals(this.Name))))
                {
                    e = false;
                }
                else if (!((b.Predicates == null) == (this.Predicates == null) && (b.Predicates == null || b.Predicates.Size() == this.Predicates.Size())))
                {
                    e = false;
                }
                else if (b.Predicates != null && b.Predicates.Size() > 0)
                {
                    for (d = 0; d < b.Predicates.Size(); d++)
                    {
                        if (!b.Predicates.Get(d).Equals(this.Predicates.Get(d)))
                        {
                            return false;
                        }
                    }
                    e = true;
                }
                else
                {
                    e = true;
                }
            }
            else
            {
                e = Kind == 0 && this.Name != null && this.Name.Equals(a);
            }
            return e;
        }

        public int Kind = 0;

        public string Name = null;

        public StringList<string> Predicates = null;
    }

    internal class OAuthSettingsCopier
    {
        /// <summary>
        /// Fills b's OAuth settings from the reader stored under "_connection" in a's
        /// "language.service" object. A value already non-empty in b is kept, and e's value goes
        /// only into an empty one; connectionobject is the exception and is pushed unconditionally.
        /// When no "_connection" reader is found nothing changes.
        /// </summary>
        public static void CopyConnectionOptions(ConfigSource a, ConfigReader b)
        {
            // Both are direct casts, so an object of another type throws rather than being
            // skipped.
            IStringExpander d = (IStringExpander)a.GetObject("language.service");
            ConfigReader e = (ConfigReader)d.Lookup("_connection");
            string[] g;
            int h;
            string i, j, k, l;
            if (e != null)
            {
                b.Push("connectionobject", e.Get("connectionobject"));
                // OAuthVersion falls back to "1.0" when neither b nor e has a value.
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthVersion")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthVersion")))
                {
                    b.Push("OAuthVersion", e.Get("OAuthVersion"));
                }
                else if (StringUtil2.IsNullOrEmpty(b.Get("OAuthVersion")))
                {
                    b.Push("OAuthVersion", "1.0");
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthAccessToken")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthAccessToken")))
                {
                    b.Push("OAuthAccessToken", e.Get("OAuthAccessToken"));
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthRefreshToken")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthRefreshToken")))
                {
                    b.Push("OAuthRefreshToken", e.Get("OAuthRefreshToken"));
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthAccessTokenSecret")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthAccessTokenSecret")))
                {
                    b.Push("OAuthAccessTokenSecret", e.Get("OAuthAccessTokenSecret"));
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthClientId")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthClientId")))
                {
                    b.Push("OAuthClientId", e.Get("OAuthClientId"));
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthClientSecret")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthClientSecret")))
                {
                    b.Push("OAuthClientSecret", e.Get("OAuthClientSecret"));
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("CallbackUrl")) && !StringUtil2.IsNullOrEmpty(e.Get("CallbackUrl")))
                {
                    b.Push("CallbackUrl", e.Get("CallbackUrl"));
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthAuthorizationUrl")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthAuthorizationUrl")))
                {
                    b.Push("OAuthAuthorizationUrl", e.Get("OAuthAuthorizationUrl"));
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthAccessTokenUrl")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthAccessTokenUrl")))
                {
                    b.Push("OAuthAccessTokenUrl", e.Get("OAuthAccessTokenUrl"));
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthRefreshTokenUrl")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthRefreshTokenUrl")))
                {
                    b.Push("OAuthRefreshTokenUrl", e.Get("OAuthRefreshTokenUrl"));
                }
                if (StringUtil2.IsNullOrEmpty(b.Get("OAuthRequestTokenUrl")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthRequestTokenUrl")))
                {
                    b.Push("OAuthRequestTokenUrl", e.Get("OAuthRequestTokenUrl"));
                }
                // OAuthParams is a comma-separated list of name=value pairs, each stored as
                // "OAuthParam:name" unless b already has that key. Each pair needs an '=' that is
                // not its last character, or the copy throws. The split is at the first '=', so
                // "scope=read,extra=a=b" gives OAuthParam:scope "read" and OAuthParam:extra "a=b".
                if (!StringUtil2.IsNullOrEmpty(e.Get("OAuthParams")))
                {
                    g = StringUtil2.Split(e.Get("OAuthParams"), false, ",");
                    for (h = 0; h < g.Length; h++)
                    {
                        if (g[h].IndexOf("=") == -1 || g[h].IndexOf("=") == g[h].Length - 1)
                        {
                            throw new CacheException("OAuthConnection", "Invalid OAuth parameter. Use the syntax paramname=value.");
                        }
                        i = g[h];
                        j = i.Substring(0, g[h].IndexOf("="));
                        k = i.Substring(g[h].IndexOf("=") + 1, g[h].Length - g[h].IndexOf("=") - 1);
                        if (StringUtil2.IsNullOrEmpty(b.Get("OAuthParam:" + j)))
                        {
                            b.Push("OAuthParam:" + j, k);
                        }
                    }
                }
                // GrantType comes from b, or else from e's OAuthGrantType in upper case; the
                // result also decides whether credentials are copied below.
                l = b.Get("GrantType");
                if (StringUtil2.IsNullOrEmpty(l) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthGrantType")))
                {
                    l = e.Get("OAuthGrantType").ToUpper();
                    b.Push("GrantType", l);
                }
                // Only the PASSWORD grant, matched ignoring case, copies e's User and Password,
                // into b's lower-case "user" and "password" keys.
                if (!StringUtil2.IsNullOrEmpty(l) && StringUtil.EqualsIgnoreCase(l, "PASSWORD"))
                {
                    if (StringUtil2.IsNullOrEmpty(b.Get("user")) && !StringUtil2.IsNullOrEmpty(e.Get("User")))
                    {
                        b.Push("user", e.Get("User"));
                    }
                    if (StringUtil2.IsNullOrEmpty(b.Get("password")) && !StringUtil2.IsNullOrEmpty(e.Get("Password")))
                    {
                        b.Push("password", e.Get("Password"));
                    }
                }
                // e's OAuthOptions goes under b's "otheroptions" key.
                if (StringUtil2.IsNullOrEmpty(b.Get("otheroptions")) && !StringUtil2.IsNullOrEmpty(e.Get("OAuthOptions")))
                {
                    b.Push("otheroptions", e.Get("OAuthOptions"));
                }
                StringUtil2.FillMissing(b, e);
            }
        }
    }

    internal class GetAccessTokenOperation : IOperation
    {
        /// <summary>
        /// Returns a fixed descriptor of the operation's inputs, with their defaults and allowed
        /// values, and of its outputs; Execute reads inputs from and writes outputs to its
        /// ConfigSource.
        /// </summary>
        public string GetDescription()
        {
            return "<mirorel:info desc='For OAuth 1.0, exchange a request token for an access token. For OAuth 2.0, get an access token or get a new access token with the refresh token.'><ns name=http://www.opsns.example/ns?OauthOps/v2/><input name='AuthMode'                 desc='The OAuth authentication flow. If you choose the App mode, this operation will launch your browser and prompt you to authenticate with your account credentials. Set this parameter to Web to authenticate a Web app.' def='APP'/><input name='OAuthAccessTokenUrl'      desc='The URL where the request for the access token is made. In OAuth 1.0, the authorized request token is exchanged for the access token.' /><input name='Verifier'                 desc=' The verifier code obtained when the user grants permissions to your app. In the OAuth 2.0 code grant type, the verifier code is located in the code query string parameter of the callback URL. In OAuth 1.0, the verifier is located in the oauth_verifier query string parameter of the callback URL.'/><input name='OAuthVersion'             desc='The OAuth version.'  values='1.0,2.0'/><input name='OAuthClientId'            desc='The client Id obtained when you register an application. Also called a consumer key.'/><input name='OAuthClientSecret'        desc='The client secret obtained when you register an application. Also called a consumer secret.'/><input name='OAuthRefreshToken'        desc='A token that may be used to obtain a new access token.'/><input name='CallbackUrl'              desc='The URL to be used as a trusted redirect URL, where the user will return with the token that verifies that they have granted your app access. This value must match the callback URL you specify when you register an app. Note that your data source may additionally require the port.' /><input name='OtherOptions'             desc='Other options to control the behavior of OAuth.'/><input name='OAuthParam:*'             desc='Other parameters.'/><input name='OAuthAuthorizationUrl'    desc='The URL where the user logs into the service and grants permissions to the application. In OAuth 1.0, if permissions are granted the request token is authorized.'/><input name='OAuthAccessToken'         desc='The request token. OAuth 1.0 only.'/><input name='OAuthAccessTokenSecret'   desc='The request token secret. OAuth 1.0 only.'/><input name='SignMethod'               desc='The signature method used to calculate the signature for OAuth 1.0.' values='HMAC-SHA1,PLAINTEXT' default='HMAC-SHA1' /><input name='OAuthRequestTokenUrl'     desc='The URL where the request for the request token is made. OAuth 1.0 only. Required for OAuth 1.0. '/><input name='Cert'                     desc='Path for the PFX personal certificate file. OAuth 1.0 only.' /><input name='CertPassword'             desc='Personal certificate password. OAuth 1.0 only.' /><input name='GrantType'                desc='Authorization grant type. OAuth 2.0 only.' values='CODE,PASSWORD,CLIENT,REFRESH' /><input name='PostData'                 desc='The HTTP POST data.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name=logfile                   desc='Specifies a file where the request and response XML are logged.'/><output name='OAuthAccessToken'        desc='The access token.'/><output name='OAuthAccessTokenSecret'  desc='The access token secret.'/><output name='OAuthRefreshToken'       desc='A token that may be used to obtain a new access token.'/><output name='ExpiresIn'               desc='The remaining lifetime on the access token.'/><output name='OAuthParam:*'            desc='Other parameters sent from the server.'/></mirorel:info>";
        }

        /// <summary>
        /// Runs one token request. It builds settings d from a, fills OAuth values from the
        /// connection, and requires OAuthAccessTokenUrl. It then configures an OAuthContext and
        /// passes it to OAuthSigner.i. Finally it writes the token, secret and each context
        /// parameter to a and pushes them as one row.
        /// </summary>
        public void Execute(ConfigSource a)
        {
            ConfigReader d = a.CopySettings();
            d.CopyFrom(a.GetSettings());
            OAuthSettingsCopier.CopyConnectionOptions(a, d);
            // A missing grant type defaults to CODE before the context is created from these
            // settings.
            if (StringUtil2.IsNullOrEmpty(d.Get("granttype")))
            {
                d.Push("granttype", "CODE");
            }
            OAuthSigner.a(d);
            // Checked after the connection values are merged, so the URL may come from either the
            // operation's own inputs or the connection.
            if (StringUtil2.IsNullOrEmpty(d.Get("OAuthAccessTokenUrl")))
            {
                throw new CacheException("OAuthOps", "The attribute OAuthAccessTokenUrl is required by GetAccessToken.");
            }
            OAuthContext e;
            ColumnMap g, h;
            DictionaryCursor i;
            object j;
            string k, l;
            DictionaryCursor n;
            string o;
            e = OAuthContext.CreateFromConfig(d);
            e.SetSettingsSource(a);
            // Merges parameters: h starts with the OAuthParam:* values from d, and each parameter
            // the context already holds is added only when h lacks that key, so values already in
            // h win.
            g = e.GetParameters();
            h = StringUtil2.GetPrefixedValues(d, "OAuthParam:*");
            i = g.GetCursor();
            while (i.MoveNext())
            {
                if (h == null)
                {
                    h = new ColumnMap();
                }
                j = i.GetCurrent();
                if (!h.ContainsKey(j))
                {
                    h.Put(j, g.Get(j));
                }
            }
            e.SetParameters(h);
            k = e.GetGrantType();
            // A client grant with neither a user nor other options gets "useBasicAuthToGetToken"
            // as its other options.
            if (StringUtil.EqualsIgnoreCase(k, "client") && StringUtil2.IsNullOrEmpty(e.GetUser()) && StringUtil2.IsNullOrEmpty(e.GetOtherOptions()))
            {
                e.SetOtherOptions("useBasicAuthToGetToken");
            }
            // AuthMode defaults to Web here. APP mode applies only to non-client grants: it throws
            // when an HTTP context is present, and otherwise passes 1 as the last argument. Every
            // other case passes 0.
            l = StringUtil2.IfEmpty(a.Get("AuthMode"), "Web").ToUpper();
            if (l.Equals("APP") && !StringUtil.EqualsIgnoreCase(k, "client"))
            {
                if (IsHttpContextAvailable())
                {
                    throw new CacheException("OAuth", "HTTP context should be null when App mode is set.");
                }
                OAuthSigner.i(e, a, true, 1);
            }
            else
            {
                OAuthSigner.i(e, a, true, 0);
            }
            // Empty token or secret values are not written.
            if (!StringUtil2.IsNullOrEmpty(e.GetToken()))
            {
                a.Add("OAuthAccessToken", e.GetToken());
            }
            if (!StringUtil2.IsNullOrEmpty(e.GetTokenSecret()))
            {
                a.Add("OAuthAccessTokenSecret", e.GetTokenSecret());
            }
            // Maps the context's parameters to outputs. expires_in becomes ExpiresIn and
            // refresh_token becomes OAuthRefreshToken, both matched ignoring case; any other key k
            // becomes OAuthParam:k. For expires_in=3600 and scope=read, the row gets ExpiresIn
            // "3600" and OAuthParam:scope "read".
            n = e.GetParameters().GetCursor();
            while (n.MoveNext())
            {
                o = (string)n.GetCurrent();
                if (StringUtil.EqualsIgnoreCase(o, "expires_in"))
                {
                    a.Add("ExpiresIn", (string)e.GetParameters().Get(o));
                }
                else if (StringUtil.EqualsIgnoreCase(o, "refresh_token"))
                {
                    a.Add("OAuthRefreshToken", (string)e.GetParameters().Get(o));
                }
                else
                {
                    a.Add("OAuthParam:" + o, (string)e.GetParameters().Get(o));
                }
            }
            // Everything added to a above goes out as a single row.
            a.PushRow();
        }

        private bool IsHttpContextAvailable()
        {
            System.Reflection.Assembly a;
            byte[] d;
            StringBuilder e;
            int g;
            string h;
            Type i;
            System.Reflection.PropertyInfo j;
            object k;
            bool l;
            try
            {
                a = System.Reflection.Assembly.LoadWithPartialName("System.Web");
                d = a.GetName().GetPublicKeyToken();
                e = new StringBuilder();
                for (g = 0; g < d.Length; g++)
                {
                    e.Append(d[g].ToString("x2"));
                }
                h = "System.Web.HttpContext, System.Web, Version=" + Environment.Version.Major + "." + Environment.Version.Minor + ".0.0, Culture=neutral, PublicKeyToken=" + e.ToString();
                i = Type.GetType(h);
                j = i.GetProperty("Current");
                k = j.GetValue(null, null);
                if (k == null)
                {
                    l = false;
                }
                else
                {
                    l = true;
                }
            }
            catch (Exception)
            {
                l = false;
            }
            return l;
        }
    }
#pragma warning restore 1591
}
