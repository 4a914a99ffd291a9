/*
 * Turns a document held in a FeedCacheSettings cache into path lists, records and single values,
 * reading it through a cursor that SetCurrentPath moves and every accessor reads. ExpandPath and
 * ExpandStep turn a slash path into concrete indexed paths such as /rss/item[1]. SelectPaths lists
 * the indexed children of those paths, and ReadRecords, CollectChildValues and CollectAttribute
 * fill ObjectMap records from them. ResolveValue and GetValueFromResponse pick single values, or
 * write them to the request context as outputs. Almost every method moves the shared cursor, so
 * set it again after calling one. ResolveValue and GetValueFromResponse also replace
 * attributePaths, which changes what later ReadRecords calls collect and, once it is non-empty,
 * keeps IsDefaultOutputActive false.
 */
using System;
namespace GoogleSheets
{
internal class RssDataQuery
{
    /// <summary>
    /// Request context that supplies the attr#, rawxml#, attrname and map:* inputs read below and
    /// receives the outputs written by GetValueFromResponse. When it is null, these inputs are
    /// skipped and MapAttributeName returns names unchanged.
    /// </summary>
    protected internal IRequestContext Source;
    /// <summary>
    /// Held as Object but cast to FeedCacheSettings by every accessor at the end of the class, so
    /// anything that is not a FeedCacheSettings makes those casts throw InvalidCastException.
    /// </summary>
    protected internal Object Cache;
    public static String RootSeparator = "/";
    /// <summary>
    /// Attribute expressions collected into every record. The constructor fills it from the attr#
    /// inputs, and ResolveValue and GetValueFromResponse replace it. While it is null or empty,
    /// ReadRecords walks child elements instead and default output can apply.
    /// </summary>
    private String[] attributePaths = null;
    /// <summary>
    /// Set only by ApplySetting for the defaultoutputall key, and it takes effect only through
    /// IsDefaultOutputActive.
    /// </summary>
    private bool outputAll = false;
    /// <summary>
    /// Joined to a child's namespace URI to build the CustomNamespace setting that ExpandStep and
    /// SelectPaths apply. ExpandStep later treats a prefix equal to this base plus the URI as that
    /// registered one.
    /// </summary>
    private String namespaceBase = "http://www.w3.org/XML/melmetro/namespace/";
    /// <summary>
    /// Leaves Source and Cache null, so calls that reach the cache throw NullReferenceException
    /// unless a subclass overrides the accessors. Only GetValueFromResponse checks Cache first.
    /// </summary>
    protected internal RssDataQuery()
    {
    }
    /// <summary>
    /// Configures the cache and hands it content before anything else, since every later step reads
    /// it. It then points the cursor at '//' and, given a context, loads attribute expressions from
    /// inputs named like attr#. The 'CacheContent=true' string goes to the same ow member that
    /// ApplySetting forwards other settings to.
    /// </summary>
    public RssDataQuery(IRequestContext context, String content)
    {
        Source = context;
        Cache = new FeedCacheSettings();
        ((FeedCacheSettings)Cache).oc(true);
        ((FeedCacheSettings)Cache).ow("CacheContent=true");
        ((FeedCacheSettings)Cache).oT(content);
        SetCurrentPath("//");
        if (Source != null)
        {
            attributePaths = Source.GetInputItem().GetNamesLike("attr#");
        }
    }
    /// <summary>
    /// Returns the text after the first colon, or the whole name when there is no colon: for
    /// 'ns:item' the colon is at 2, and 'item' is returned. Later colons stay, so 'a:b:c' gives
    /// 'b:c'.
    /// </summary>
    public String StripPrefix(String name)
    {
        int colon = name.IndexOf(':');
        String result;
        if (colon > -1)
        {
            result = StringHelper.SubstringFrom(name, colon + 1);
        }
        else
        {
            result = name;
        }
        return result;
    }
    /// <summary>
    /// Extends each path in paths by one step and returns the new list, which is empty when no
    /// child matches. An empty step returns paths itself unchanged, so empty steps pass through
    /// without effect.
    /// </summary>
    private ObjectList ExpandStep(ObjectList paths, String step)
    {
        if (step.Equals(""))
        {
            return paths;
        }
        // stepFound records whether any child of any input path has a local name exactly equal to
        // step. The second pass uses it to decide whether prefixed local names are stripped before
        // comparing.
        bool stepFound = false;
        int count, index, childCount, child;
        String nodeUri, nodePrefix, localName;
        for (index = 0, count = paths.R() ; index < count; index++)
        {
            String path = (String)paths.I(index);
            SetCurrentPath(path);
            for (childCount = GetChildCount(), child = 0 ; child < childCount; child++)
            {
                nodeUri = GetNodeUri(child);
                nodePrefix = GetNodePrefix(child);
                localName = GetNodeLocalName(child);
                // Registers a CustomNamespace setting for this child's URI through ApplySetting,
                // which forwards it to the cache rather than to this instance's fields.
                if (!ErrorContext.fY(nodeUri) && ErrorContext.fY(nodePrefix))
                {
                    ApplySetting("CustomNamespace=" + nodeUri + ":" + namespaceBase + nodeUri);
                }
                if (localName.Equals(step))
                {
                    stepFound = true;
                }
            }
        }
        ObjectList result = new ObjectList();
        // An explicit index such as item[2] is appended to every path as given, without checking
        // that the node exists. A '/' is inserted only when the path lacks a trailing one.
        if (IsIndexedPath(step))
        {
            for (index = 0, count = paths.R() ; index < count; index++)
            {
                String path = (String)paths.I(index);
                result.Add(path + (path.EndsWith("/") ? "" : "/") + step);
            }
        }
        else
        {
            for (index = 0, count = paths.R() ; index < count; index++)
            {
                String path = (String)paths.I(index);
                // From the root, the step becomes '/step/' without consulting the document and is
                // returned at once, ending the loop. In ExpandPath the root only ever appears as
                // the lone starting path.
                if (path.Equals("/"))
                {
                    path = path + step + "/";
                    result.Add(path);
                    return result;
                }
                else
                {
                    SetCurrentPath(path);
                    // position counts only children whose local name equals step. Under a parent
                    // with children item, title, item, the results are parent/item[1] and
                    // parent/item[2], and title takes no number.
                    int position = 0;
                    for (childCount = GetChildCount(), child = 0 ; child < childCount; child++)
                    {
                        localName = GetNodeLocalName(child);
                        nodeUri = GetNodeUri(child);
                        nodePrefix = GetNodePrefix(child);
                        // When no child matched the step exactly and this child's prefix is
                        // namespaceBase plus its URI, the local name up to and including its first
                        // colon is dropped, so a prefixed child can still match a plain step. With
                        // no colon, the name is kept whole.
                        if (!stepFound && !ErrorContext.fY(nodeUri) && nodePrefix.Equals(namespaceBase + nodeUri))
                        {
                            localName = StringHelper.SubstringFrom(localName, localName.IndexOf(':') + 1);
                        }
                        if (localName.Equals(step))
                        {
                            position++;
                            String indexedPath = path + (path.EndsWith("/") ? "" : "/") + step + "[" + position + "]";
                            result.Add(indexedPath);
                        }
                    }
                }
            }
        }
        return result;
    }
    /// <summary>
    /// Starts from the single root path '/' and applies ExpandStep once per piece that
    /// StringHelper.Substring returns for '/'. A first step rss turns '/' into '/rss/', and a
    /// following step channel turns that into '/rss/channel[1]', '/rss/channel[2]' and so on, one
    /// per matching child.
    /// </summary>
    private ObjectList ExpandPath(String path)
    {
        String[] steps = StringHelper.Substring(path, "/");
        ObjectList paths = new ObjectList();
        paths.Add("/");
        for (int step = 0 ; step < steps.Length; step++)
        {
            paths = ExpandStep(paths, steps[step]);
        }
        return paths;
    }
    /// <summary>
    /// Lists the indexed children, filtered by name, of every path that ExpandPath yields for path.
    /// The root '/' short-circuits to the cursor's own path, as the cache reports it after being
    /// set there. A null path is treated as an empty string.
    /// </summary>
    public ObjectList SelectPaths(String path, String name)
    {
        ObjectMap counters = new ObjectMap();
        ObjectList result = new ObjectList();
        String current = path;
        int position;
        if (path.Equals("/"))
        {
            SetCurrentPath(path);
            result.Add(this.GetCurrentPath());
            return result;
        }
        if (current == null)
        {
            current = "";
        }
        ObjectList paths = ExpandPath(current);
        for (int index = 0 ; index < paths.R(); index++)
        {
            // Counters restart for each parent, so indexes are 1-based among siblings with the
            // same local name: children a, b, a under /x/ give /x/a[1], /x/b[1] and /x/a[2].
            // Counts are stored as strings and parsed back.
            counters.Clear();
            current = (String)paths.I(index);
            SetCurrentPath(current);
            // An explicitly indexed name is appended to each parent without looking at its
            // children.
            if (IsIndexedPath(name))
            {
                result.Add(current + "/" + name);
                continue;
            }
            bool endsWithSeparator = current.EndsWith("/");
            for (int childCount = GetChildCount(), child = 0 ; child < childCount; child++)
            {
                String nodeUri = GetNodeUri(child);
                String nodePrefix = GetNodePrefix(child);
                if (!ErrorContext.fY(nodeUri) && ErrorContext.fY(nodePrefix))
                {
                    ApplySetting("CustomNamespace=" + nodeUri + ":" + namespaceBase + nodeUri);
                }
                String localName = GetNodeLocalName(child);
                // When ErrorContext.fY(name) is false, children whose local name differs from
                // name, ignoring case, are skipped. The emitted path keeps the child's own
                // spelling.
                if (!ErrorContext.fY(name) && !StringHelper.EqualsIgnoreCase(name, localName))
                {
                    continue;
                }
                if (!counters.ContainsKey(localName))
                {
                    counters.p(localName, 1 + "");
                }
                else
                {
                    position = Int32.Parse((String)counters.O(localName));
                    ++position;
                    counters.p(localName, position + "");
                }
                position = Int32.Parse((String)counters.O(localName));
                String parentPath = current;
                // Adds the separator only when the parent lacks one, which avoids '//' in the
                // result.
                if (!endsWithSeparator)
                {
                    parentPath += "/";
                }
                result.Add(parentPath + localName + "[" + position + "]");
            }
        }
        return result;
    }
    /// <summary>
    /// True when the last step ends in a bracketed integer. For '/a/b[3]' the last step is 'b[3]'
    /// with its bracket at 1, and the text between the brackets, '3', parses. 'b[x]' raises
    /// FormatException and gives false, while a value too large for Int32 raises OverflowException,
    /// which is not caught here. A path not starting with '/' is tested as a whole.
    /// </summary>
    public bool IsIndexedPath(String path)
    {
        bool indexed = false;
        String lastStep = path;
        if (path.StartsWith("/") && path.Length > 1)
        {
            lastStep = StringHelper.SubstringFrom(path, path.LastIndexOf('/') + 1);
        }
        int bracket = lastStep.IndexOf('[');
        if (bracket > -1 && lastStep.EndsWith("]") && lastStep.Length > 2)
        {
            String number = StringHelper.Substring(lastStep, bracket + 1, lastStep.Length - 1);
            bool isNumber = true;
            try
            {
                Int32.Parse(number);
            }
            catch (System.FormatException)
            {
                isNumber = false;
            }
            if (isNumber)
            {
                indexed = true;
            }
        }
        return indexed;
    }
    /// <summary>
    /// Builds one ObjectMap for each path that ExpandPath yields and returns those that got at
    /// least one entry. Any exception stops the walk and returns the records finished so far,
    /// without the one in progress.
    /// </summary>
    public ObjectList ReadRecords(String path)
    {
        ObjectList records = new ObjectList();
        try
        {
            ObjectList paths = ExpandPath(path);
            for (int index = 0 ; index < paths.R(); index++)
            {
                String current = (String)paths.I(index);
                ObjectMap record = new ObjectMap();
                if (attributePaths != null)
                {
                    // Each attribute expression is collected with its index as position, so the
                    // attrname input at that index can rename its key.
                    for (int attribute = 0 ; attribute < attributePaths.Length; attribute++)
                    {
                        SetCurrentPath(current);
                        CollectAttribute(current, attributePaths[attribute], false, attribute, record);
                    }
                }
                // In default-output mode, every attribute of the node is collected, keyed by its
                // own name.
                if (IsDefaultOutputActive())
                {
                    SetCurrentPath((String)paths.I(index));
                    CollectAttribute(current, "@", false, 0, record);
                }
                // Inputs named like rawxml# supply expressions collected in raw form: keys pass
                // through ErrorContext.fl, and attribute values become name="value" text. Their
                // positions count from 0, independently of the attribute expressions.
                String[] rawNames = Source != null ? Source.GetInputItem().GetNamesLike("rawxml#") : new String[0];
                for (int raw = 0 ; raw < rawNames.Length; raw++)
                {
                    CollectAttribute((String)paths.I(index), Source.GetInput(rawNames[raw]), true, raw, record);
                }
                // Without explicit attribute expressions, the node's children are read instead. A
                // child with children of its own is flattened by CollectChildValues with its name
                // as prefix, and a leaf contributes its text under its mapped name.
                if (attributePaths == null || attributePaths.Length == 0)
                {
                    SetCurrentPath((String)paths.I(index));
                    ObjectList children = SelectPaths((String)paths.I(index), "");
                    if (children.R() > 0)
                    {
                        for (int child = 0 ; child < children.R(); child++)
                        {
                            SetCurrentPath((String)children.I(child));
                            if (GetChildCount() > 0)
                            {
                                CollectChildValues(SelectPaths((String)children.I(child), ""), GetCurrentContent(), attributePaths, record);
                            }
                            else
                            {
                                if (IsDefaultOutputActive())
                                {
                                    CollectAttribute((String)children.I(child), "@" + GetCurrentContent() + "_", false, 0, record);
                                }
                                String key = MapAttributeName(Source, GetCurrentContent());
                                String text = GetCurrentText();
                                if (text != null)
                                {
                                    // A repeated key turns into a list. The first text is stored
                                    // as a String, a second replaces it with an ObjectList holding
                                    // both, and later ones are appended. An existing value of any
                                    // other type leaves the new text unrecorded.
                                    if (record.O(key) != null)
                                    {
                                        if (record.O(key) is String)
                                        {
                                            ObjectList values = new ObjectList();
                                            values.Add(record.O(key));
                                            values.Add(text);
                                            record.p(key, values);
                                        }
                                        else
                                        {
                                            if (record.O(key) is ObjectList)
                                            {
                                                ((ObjectList)record.O(key)).Add(text);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        record.p(key, text);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // A node without children stores its own text, keyed by
                        // GetCurrentContent(), when ErrorContext.fY is false for that text.
                        if (!ErrorContext.fY(GetCurrentText()))
                        {
                            record.p(GetCurrentContent(), GetCurrentText());
                        }
                    }
                }
                // rss:title holds the record's source path, which GetValueFromResponse uses to
                // move the cursor back. Empty records are dropped, so the result can hold fewer
                // records than there are paths.
                if (record.A() > 0)
                {
                    record.p("rss:title", (String)paths.I(index));
                    records.Add(record);
                }
            }
        }
        catch (System.Exception)
        {
        }
        return records;
    }
    /// <summary>
    /// Maps the name of each node that GetNodeCount counts at path to that node's content, and
    /// leaves the cursor at path.
    /// </summary>
    public ObjectMap ReadAttributes(String path)
    {
        ObjectMap attributes = new ObjectMap();
        SetCurrentPath(path);
        int count = this.GetNodeCount();
        for (int index = 0 ; index < count; index++)
        {
            attributes.p(GetNodeName(index), GetNodeContent(index));
        }
        return attributes;
    }
    /// <summary>
    /// Flattens a subtree into record by recursion, joining names with '_'. Under parentName
    /// 'image', a child 'thumb' whose leaf is 'url' yields the key 'image_thumb_url' before
    /// MapAttributeName runs. Repeated keys grow into an ObjectList, as in ReadRecords.
    /// </summary>
    private void CollectChildValues(ObjectList paths, String parentName, String[] attributes, ObjectMap record)
    {
        String prefix = "";
        if (!ErrorContext.fY(parentName))
        {
            prefix = parentName + "_";
        }
        for (int index = 0 ; index < paths.R(); index++)
        {
            SetCurrentPath((String)paths.I(index));
            // In default-output mode, the node's attributes are also gathered, with the prefixed
            // node name and '_' placed before each attribute name as described in
            // CollectAttribute.
            if (IsDefaultOutputActive())
            {
                CollectAttribute((String)paths.I(index), "@" + prefix + GetCurrentContent() + "_", false, 0, record);
            }
            if (GetChildCount() > 0)
            {
                CollectChildValues(SelectPaths((String)paths.I(index), ""), prefix + GetCurrentContent(), attributes, record);
            }
            else
            {
                String key = MapAttributeName(Source, prefix + GetCurrentContent());
                String text = GetCurrentText();
                if (text != null)
                {
                    if (record.ContainsKey(key))
                    {
                        if (record.O(key) is String)
                        {
                            ObjectList values = new ObjectList();
                            values.Add(record.O(key));
                            values.Add(text);
                            record.p(key, values);
                        }
                        else
                        {
                            ObjectList values = (ObjectList)record.O(key);
                            values.Add(text);
                        }
                    }
                    else
                    {
                        record.p(key, text);
                    }
                }
            }
        }
    }
    private bool CollectAttribute(String path, String expression, bool raw, int position, ObjectMap record)
    {
        ObjectList matches = null;
        String relativePath = expression;
        String value = null;
        bool found = false;
        String namespacePrefix = "";
        String attributeName = "";
        // An expression without '@' names an element, so it gets a leading '/' and therefore
        // always takes the path branch below. relativePath keeps the form before this prefix was
        // added.
        if (expression.IndexOf('@') == -1)
        {
            expression = (expression.StartsWith("/") ? "" : "/") + expression;
        }
        SetCurrentPath(path);
        if (expression.IndexOf('/') == -1)
        {
            int at = expression.IndexOf('@');
            expression = StringHelper.SubstringFrom(expression, at + 1);
            String[] parts = ErrorContext.KK(expression, ':');
            if (parts.Length > 1)
            {
                namespacePrefix = parts[0];
                attributeName = parts[1];
            }
            else
            {
                namespacePrefix = "";
                attributeName = parts[0];
            }
            // In default-output mode, the parsed name becomes a key prefix and the match test
            // below passes for every node, so all attributes are collected and the loop does not
            // break.
            if (IsDefaultOutputActive())
            {
                namespacePrefix = attributeName;
            }
            for (int node = 0 ; node < this.GetNodeCount(); node++)
            {
                String nodeName = GetNodeName(node);
                if (((this.GetNodeKey(node).Equals(namespacePrefix) && GetNodeName(node).Equals(attributeName))) || IsDefaultOutputActive())
                {
                    value = GetNodeContent(node);
                    attributeName = nodeName;
                    found = true;
                    // Renaming happens in order: MapAttributeName first, then the attrname input
                    // at this position wins when ErrorContext.fY is false for it. Raw collection
                    // skips both.
                    if (!raw && Source != null)
                    {
                        attributeName = MapAttributeName(Source, attributeName);
                        if (!ErrorContext.fY(Source.GetInput("attrname", position)))
                        {
                            attributeName = Source.GetInput("attrname", position);
                        }
                    }
                    if (IsDefaultOutputActive())
                    {
                        attributeName = namespacePrefix + attributeName;
                    }
                    if (raw)
                    {
                        attributeName = ErrorContext.fl(attributeName);
                        value = attributeName + "=\"" + value + "\"";
                    }
                    // Repeated keys grow into an ObjectList, as in ReadRecords.
                    if (record.O(attributeName) != null)
                    {
                        if (record.O(attributeName) is String)
                        {
                            ObjectList values = new ObjectList();
                            values.Add(record.O(attributeName));
                            values.Add(value);
                            record.p(attributeName, values);
                        }
                        else
                        {
                            if (record.O(attributeName) is ObjectList)
                            {
                                ((ObjectList)record.O(attributeName)).Add(value);
                            }
                        }
                    }
                    else
                    {
                        record.p(attributeName, value);
                    }
                    if (!IsDefaultOutputActive())
                    {
                        break;
                    }
                }
            }
        }
        else
        {
            // In the path branch, a final step containing '@' names an attribute of the elements
            // reached by the rest of the expression; otherwise the elements themselves supply
            // text. For path '/rss/channel[1]/' and expression 'item/@href', the trailing slash is
            // dropped, relativePath becomes 'item', and every '/rss/channel[1]/item[n]' is
            // searched for href.
            String lastStep = StringHelper.SubstringFrom(expression, expression.LastIndexOf('/') + 1);
            bool isAttribute = true;
            int at = lastStep.IndexOf('@');
            if (at > -1)
            {
                attributeName = StringHelper.SubstringFrom(lastStep, at + 1);
                relativePath = StringHelper.Substring(relativePath, 0, relativePath.LastIndexOf('/'));
                String[] parts = ErrorContext.KK(attributeName, ':');
                if (parts.Length > 1)
                {
                    namespacePrefix = parts[0];
                    attributeName = parts[1];
                }
                else
                {
                    namespacePrefix = "";
                    attributeName = parts[0];
                }
            }
            else
            {
                isAttribute = false;
            }
            if (path.EndsWith("/"))
            {
                // Removes the trailing separator when the path ends in one.
                path = StringHelper.Substring(path, 0, path.Length - 1);
            }
            if (relativePath.StartsWith("/"))
            {
                relativePath = StringHelper.SubstringFrom(relativePath, 1);
            }
            String fullPath = path + "/" + relativePath;
            matches = ExpandPath(fullPath);
            bool renamed = false;
            String mappedName = "";
            // A rename applies to every match. MapAttributeName is used when it changes the name,
            // and the attrname input at position overrides it.
            if (!raw && Source != null)
            {
                String mapped = MapAttributeName(Source, attributeName);
                if (!mapped.Equals(attributeName))
                {
                    mappedName = mapped;
                    renamed = true;
                }
                String configuredName = Source.GetInput("attrname", position);
                if (!ErrorContext.fY(configuredName))
                {
                    mappedName = configuredName;
                    renamed = true;
                }
            }
            for (int match = 0 ; match < matches.R(); match++)
            {
                String key;
                value = null;
                SetCurrentPath((String)matches.I(match));
                if (isAttribute)
                {
                    for (int node = 0 ; node < this.GetNodeCount(); node++)
                    {
                        if (((this.GetNodeKey(node).Equals(namespacePrefix) && GetNodeName(node).Equals(attributeName))))
                        {
                            value = GetNodeContent(node);
                            found = true;
                            if (raw)
                            {
                                attributeName = ErrorContext.fl(attributeName);
                                value = attributeName + "=\"" + value + "\"";
                            }
                            break;
                        }
                    }
                    // A match that lacks the attribute adds nothing to record.
                    if (value == null)
                    {
                        continue;
                    }
                }
                else
                {
                    // For an element, its text is taken, or in raw form GetCurrentValue instead.
                    value = GetCurrentText();
                    if (raw)
                    {
                        value = this.GetCurrentValue();
                    }
                }
                // Without a rename, the key comes from the whole expression minus one leading '@'
                // or '/', passed through ErrorContext.fl. Values from all matches therefore land
                // under one key and grow into an ObjectList.
                key = ErrorContext.fl(TrimLeadingMarker(expression));
                if (renamed)
                {
                    key = mappedName;
                }
                if (record.O(key) != null)
                {
                    if (record.O(key) is String)
                    {
                        ObjectList values = new ObjectList();
                        values.Add(record.O(key));
                        values.Add(value);
                        record.p(key, values);
                    }
                    else
                    {
                        if (record.O(key) is ObjectList)
                        {
                            ((ObjectList)record.O(key)).Add(value);
                        }
                    }
                }
                else
                {
                    record.p(key, value);
                }
            }
        }
        return found;
    }
    /// <summary>
    /// Gives the number of concrete paths ExpandPath produces, and moves the cursor as ExpandPath
    /// does.
    /// </summary>
    public int CountPaths(String path)
    {
        int count = ExpandPath(path).R();
        return count;
    }
    /// <summary>
    /// Handles the defaultoutputall key, matched ignoring case, locally, and forwards every other
    /// setting to the cache's ow member. It throws ArgumentException unless ErrorContext.KK yields
    /// exactly two pieces for '='. A value that BoolParser.IsTrue rejects with ApiException turns
    /// default output off.
    /// </summary>
    public void ApplySetting(String setting)
    {
        String[] pair = ErrorContext.KK(setting, '=');
        if (pair.Length != 2)
        {
            throw new System.ArgumentException("The config must be a key-value pair.");
        }
        if (pair[0].ToLower().Equals("defaultoutputall"))
        {
            try
            {
                this.outputAll = BoolParser.IsTrue(pair[1]);
            }
            catch (ApiException)
            {
                this.outputAll = false;
            }
        }
        else
        {
            ((FeedCacheSettings)Cache).ow(setting);
        }
    }
    /// <summary>
    /// Default output applies only when outputAll is set and there are no explicit attribute
    /// expressions. No shown code clears attributePaths again, so once ResolveValue or
    /// GetValueFromResponse fills it, this stays false for the instance.
    /// </summary>
    public bool IsDefaultOutputActive()
    {
        bool active = this.outputAll && (attributePaths == null || attributePaths.Length == 0);
        return active;
    }
    /// <summary>
    /// Calls ResolveValue with an empty default, and shares its effect on attributePaths.
    /// </summary>
    public String GetValue(String path, String attribute)
    {
        String value = ResolveValue(path, attribute, "");
        return value;
    }
    public String ResolveValue(String path, String attribute, String defaultValue)
    {
        String value = "";
        if (attribute != null)
        {
            attributePaths = new String[1];
            if (!attribute.StartsWith("@"))
            {
                attribute = "@" + attribute;
            }
            attributePaths[0] = attribute;
        }
        String namespacePrefix = null;
        String name = null;
        ObjectList matches = new ObjectList();
        // For "/rss/channel/item[@id='7']", basePath is '/rss/channel/item'. The remainder
        // "id='7']" has '=' at 2 and ']' at 6, so expected is the text from 4 up to 5, which is
        // '7', and name is 'id'. The quotes are skipped by position, not checked.
        if (path.IndexOf("[@") > -1)
        {
            String basePath = StringHelper.Substring(path, 0, path.IndexOf("[@"));
            name = StringHelper.SubstringFrom(path, path.IndexOf("[@") + 2);
            String expected = StringHelper.Substring(name, name.IndexOf('=') + 2, name.IndexOf(']') - 1);
            name = StringHelper.Substring(name, 0, name.IndexOf('='));
            // '@name' goes first in attributePaths, so ReadRecords collects the filter attribute
            // into every record next to the requested one.
            String[] previous = attributePaths;
            attributePaths = new String[previous.Length + 1];
            attributePaths[0] = "@" + name;
            for (int index = 1 ; index < attributePaths.Length; index++)
            {
                attributePaths[index] = previous[index - 1];
            }
            ObjectList records = ReadRecords(basePath);
            for (int index = 0 ; index < records.R(); index++)
            {
                ObjectMap record = (ObjectMap)records.s(index);
                if (record.ContainsKey(name) && record.O(name).Equals((Object)expected))
                {
                    matches.Add(record);
                }
            }
        }
        else
        {
            // The attribute is split into a prefix and a name, and a leading '@' is removed from
            // the prefix. When there is no second piece, name is parts[0] and may still begin with
            // '@', so the match below also compares TrimLeadingMarker(name).
            if (!ErrorContext.fY(attribute))
            {
                String[] parts = ErrorContext.KK(attribute, ':');
                if (parts.Length > 1)
                {
                    namespacePrefix = parts[0];
                    if (namespacePrefix.StartsWith("@"))
                    {
                        namespacePrefix = StringHelper.SubstringFrom(namespacePrefix, 1);
                    }
                    name = parts[1];
                }
                else
                {
                    namespacePrefix = "";
                    name = parts[0];
                }
            }
            // Returns an empty string at once when HasXPath reports false for path.
            if (!HasXPath(path))
            {
                return value;
            }
            SetCurrentPath(path);
            if (ErrorContext.fY(attribute))
            {
                value = GetCurrentText();
            }
            else
            {
                // The first node whose key equals namespacePrefix and whose name matches is
                // returned immediately.
                for (int count = this.GetNodeCount(), index = 0 ; index < count; index++)
                {
                    if (((this.GetNodeKey(index).Equals(namespacePrefix) && (GetNodeName(index).Equals(name) || GetNodeName(index).Equals(TrimLeadingMarker(name))))))
                    {
                        value = GetNodeContent(index);
                        return value;
                    }
                }
            }
        }
        // matches holds records only in the filter form. The inner break stops at the first
        // matching key of a record, but the outer loop goes on, so the last matching record
        // supplies the value.
        for (int count = matches.R(), index = 0 ; index < count; index++)
        {
            ObjectMap record = (ObjectMap)matches.s(index);
            KeyEnumerator keys = record.F();
            while (keys.HasMoreElements())
            {
                String key = (String)keys.NextElement();
                if (!ErrorContext.fY(attribute))
                {
                    if (key.Equals(attribute) || key.Equals(TrimLeadingMarker(attribute)))
                    {
                        value = (String)record.O(key);
                        break;
                    }
                }
            }
        }
        // A null value is returned as an empty string.
        return value ?? "";
    }
    private String TrimLeadingMarker(String name)
    {
        String result = name.StartsWith("@") || name.StartsWith("/") ? StringHelper.SubstringFrom(name, 1) : name;
        return result;
    }
    /// <summary>
    /// With no Source, the name is returned as is. Otherwise each piece that ErrorContext.KK gives
    /// for '_' contributes the last piece KK gives for ':', and the results are rejoined with '_'.
    /// A map: input whose key, after the four characters of 'map:', equals the original name
    /// ignoring case then replaces the whole result. The context parameter is used only to load
    /// those inputs.
    /// </summary>
    public String MapAttributeName(IRequestContext context, String name)
    {
        if (Source == null)
        {
            return name;
        }
        String mapped = "";
        String[] segments = ErrorContext.KK(name, '_');
        for (int segment = 0; segment < segments.Length; segment++)
        {
            String[] parts = ErrorContext.KK(segments[segment], ':');
            if (segment > 0)
            {
                mapped += "_";
            }
            mapped += parts[parts.Length - 1];
        }
        String[] patterns = new String[1];
        patterns[0] = "map:*";
        ObjectMap mappings = LoadNamespaceValues(context, patterns);
        KeyEnumerator keys = mappings.F();
        while (keys.HasMoreElements())
        {
            String key = (String)keys.NextElement();
            // An input 'map:Title' with value 'Headline' turns the name 'title' into 'Headline'.
            // The first matching key in enumeration order wins.
            if (name != null && key != null && name.ToLower().Equals(StringHelper.SubstringFrom(key, 4).ToLower()))
            {
                mapped = (String)mappings.O(key);
                break;
            }
        }
        string result = mapped;
        return result;
    }
    /// <summary>
    /// For each pattern, collects every input name that GetNamesLike returns, with that input's
    /// value, into one ObjectMap keyed by the full input name, so map: keys keep their prefix.
    /// </summary>
    public static ObjectMap LoadNamespaceValues(IRequestContext context, String[] patterns)
    {
        ObjectMap values = new ObjectMap();
        for (int pattern = 0 ; pattern < patterns.Length; pattern++)
        {
            String[] names = context.GetInputItem().GetNamesLike(patterns[pattern]);
            for (int index = 0 ; index < names.Length; index++)
            {
                String name = names[index];
                String value = context.GetInput(name);
                values.p(name, value);
            }
        }
        return values;
    }
    public void GetValueFromResponse(String name, String path, String attribute)
    {
        if (Cache == null)
        {
            throw new ParameterMissingException("Internal error. xmlDoc must be initialized before calling GetValueFromResponse.");
        }
        if (Source != null && Source.GetOutputItem().GetEntry("attrName") != null)
        {
            return;
        }
        if (!ErrorContext.fY(attribute))
        {
            attributePaths = new String[1];
            if (!attribute.StartsWith("@"))
            {
                attribute = "@" + attribute;
            }
            attributePaths[0] = attribute;
        }
        // The filter form parses the path as ResolveValue does. Here a repeated filter entry
        // stored as an ObjectList is compared by its first element. Any exception ends this form
        // silently and keeps outputs already written.
        if (path.IndexOf("[@") > -1)
        {
            try
            {
                String basePath = StringHelper.Substring(path, 0, path.IndexOf("[@"));
                String filterName = StringHelper.SubstringFrom(path, path.IndexOf("[@") + 2);
                String expected = StringHelper.Substring(filterName, filterName.IndexOf('=') + 2, filterName.IndexOf(']') - 1);
                filterName = StringHelper.Substring(filterName, 0, filterName.IndexOf('='));
                String[] previous = attributePaths;
                attributePaths = new String[previous.Length + 1];
                attributePaths[0] = "@" + filterName;
                for (int index = 1 ; index < attributePaths.Length; index++)
                {
                    attributePaths[index] = previous[index - 1];
                }
                ObjectList records = ReadRecords(basePath);
                for (int index = 0 ; index < records.R(); index++)
                {
                    ObjectMap record = (ObjectMap)records.s(index);
                    if (record.ContainsKey(filterName))
                    {
                        bool matched = false;
                        if (record.O(filterName) is String)
                        {
                            matched = record.O(filterName).Equals(expected);
                        }
                        else
                        {
                            if (record.O(filterName) is ObjectList)
                            {
                                matched = ((ObjectList)record.O(filterName)).s(0).Equals(expected);
                            }
                        }
                        if (matched)
                        {
                            // With no attribute, the text of the record's node is output.
                            // Otherwise the record entry under the attribute, minus its leading
                            // marker, is output when present.
                            if (ErrorContext.fY(attribute))
                            {
                                // The record's source path, stored under "rss:title", locates its
                                // node.
                                SetCurrentPath((String)record.O("rss:title"));
                                Source.AddOutput(name + "#", GetCurrentText());
                            }
                            else
                            {
                                if (record.ContainsKey(TrimLeadingMarker(attribute)))
                                {
                                    String value = (String)record.O(TrimLeadingMarker(attribute));
                                    Source.AddOutput(name + "#", value);
                                }
                            }
                        }
                    }
                }
            }
            catch (System.Exception)
            {
            }
        }
        else
        {
            try
            {
                // Splits at the last '/': '/rss/channel/item' gives parent '/rss/channel' and step
                // 'item'. SelectPaths then returns each item child, matched ignoring case, with
                // its index.
                int separator = path.LastIndexOf('/');
                String parentPath = StringHelper.Substring(path, 0, separator);
                String lastStep = StringHelper.SubstringFrom(path, separator + 1);
                SetCurrentPath(parentPath);
                ObjectList matches = SelectPaths(parentPath, lastStep);
                for (int index = 0 ; index < matches.R(); index++)
                {
                    SetCurrentPath((String)matches.I(index));
                    if (ErrorContext.fY(attribute))
                    {
                        Source.AddOutput(name + "#", GetCurrentText());
                    }
                    else
                    {
                        // Every node whose name equals the attribute, with or without its leading
                        // '@', is output, not only the first, so one element can add several
                        // outputs.
                        for (int count = this.GetNodeCount(), node = 0 ; node < count; node++)
                        {
                            if (((this.GetNodeName(node).Equals(attribute) || this.GetNodeName(node).Equals(TrimLeadingMarker(attribute)))))
                            {
                                Source.AddOutput(name + "#", GetNodeContent(node));
                            }
                        }
                    }
                }
            }
            catch (System.Exception)
            {
            }
        }
    }
    /// <summary>
    /// Each accessor from here on casts Cache to FeedCacheSettings and returns what one of its
    /// members gives. Being virtual, they can be overridden by a subclass to supply node data
    /// another way.
    /// </summary>
    public virtual int GetNodeCount()
    {
        int count = ((FeedCacheSettings)Cache).C();
        return count;
    }
    public virtual String GetNodeName(int index)
    {
        String result = ((FeedCacheSettings)Cache).of(index);
        return result;
    }
    public virtual String GetNodeAlias(int index)
    {
        String result = ((FeedCacheSettings)Cache).oa(index);
        return result;
    }
    public virtual String GetNodeKey(int index)
    {
        String result = ((FeedCacheSettings)Cache).oY(index);
        return result;
    }
    public virtual String GetNodeContent(int index)
    {
        String result = ((FeedCacheSettings)Cache).oV(index);
        return result;
    }
    public virtual int GetChildCount()
    {
        int count = ((FeedCacheSettings)Cache).E();
        return count;
    }
    public virtual String GetNodeLocalName(int index)
    {
        String result = ((FeedCacheSettings)Cache).oi(index);
        return result;
    }
    public virtual String GetNodePrefix(int index)
    {
        String result = ((FeedCacheSettings)Cache).oN(index);
        return result;
    }
    public virtual String GetNodeUri(int index)
    {
        String result = ((FeedCacheSettings)Cache).ol(index);
        return result;
    }
    public virtual String GetNodeType(int index)
    {
        String result = ((FeedCacheSettings)Cache).oH(index);
        return result;
    }
    public virtual String GetCurrentContent()
    {
        String result = ((FeedCacheSettings)Cache).v();
        return result;
    }
    public virtual String GetCurrentKey()
    {
        String result = ((FeedCacheSettings)Cache).n();
        return result;
    }
    public virtual String GetCurrentAlias()
    {
        String result = ((FeedCacheSettings)Cache).s();
        return result;
    }
    public virtual String GetCurrentPath()
    {
        String result = ((FeedCacheSettings)Cache).L();
        return result;
    }
    /// <summary>
    /// Moves the shared cursor that the other accessors read from, so the methods above call it
    /// before each read.
    /// </summary>
    public virtual void SetCurrentPath(String path)
    {
        ((FeedCacheSettings)Cache).ob(path);
    }
    /// <summary>
    /// Sends 'HasXPath=' plus the path through the same ow member used for settings, and converts
    /// the reply with ErrorContext.ToBool, passing false as its second argument.
    /// </summary>
    public virtual bool HasXPath(String path)
    {
        bool result = ErrorContext.ToBool(((FeedCacheSettings)Cache).ow("HasXPath=" + path), false);
        return result;
    }
    public virtual String GetCurrentName()
    {
        String result = ((FeedCacheSettings)Cache).F();
        return result;
    }
    public virtual String GetCurrentValue()
    {
        String result = ((FeedCacheSettings)Cache).m();
        return result;
    }
    public virtual String GetCurrentText()
    {
        String result = ((FeedCacheSettings)Cache).j();
        return result;
    }
    public virtual String GetNodeSerial(int index)
    {
        String result = ((FeedCacheSettings)Cache).oU(index);
        return result;
    }
    public virtual int GetRecordCount()
    {
        int count = ((FeedCacheSettings)Cache).q();
        return count;
    }
    public virtual String GetNodeOption(int index)
    {
        String result = ((FeedCacheSettings)Cache).ox(index);
        return result;
    }
}
}
