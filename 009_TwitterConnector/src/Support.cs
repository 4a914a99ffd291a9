using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace Twitter.Connector
{
    /// <summary>
    /// Reads single values out of a JSON response by path ("/json/resources/[1]/[2]/remaining";
    /// [n] is the n-th member or element, 1-based). SetXPath moves to a node; Size counts its
    /// members, GetElementName names it; HasPath says whether a path exists; GetJson gives the
    /// current node's JSON text.
    /// </summary>
    internal class JsonExtractor : IDisposable
    {
        private object root;
        private object current;
        private string currentName = "";

        /// <summary>Settings of the form "Name=Value"; none changes how values are read here.</summary>
        public void setSetting(string setting) { }

        /// <summary>Whether the response is kept (it always is).</summary>
        public void GetResponse(bool keep) { }

        public void SetContent(string text)
        {
            root = JsonReader.Parse(text);
            current = root;
            currentName = "json";
        }

        public void SetXPath(string path)
        {
            string name;
            object node = Navigate(path, out name);
            if (node == null)
                throw new ConnectorException("", "The path " + path + " was not found.");
            current = node;
            currentName = name;
        }

        public bool HasPath(string path)
        {
            string name;
            return root != null && Navigate(path, out name) != null;
        }

        public int Size()
        {
            if (current is List<object>)
                return ((List<object>)current).Count;
            if (current is List<KeyValuePair<string, object>>)
                return ((List<KeyValuePair<string, object>>)current).Count;
            return 0;
        }

        public string GetElementName()
        {
            return currentName;
        }

        public string GetJson()
        {
            return JsonReader.ToJson(current);
        }

        public void Dispose()
        {
            root = null;
            current = null;
        }

        private object Navigate(string path, out string name)
        {
            name = "json";
            string[] segments = (path ?? "").Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            if (segments.Length == 0 || segments[0] != "json")
                return null;
            object node = root;
            for (int i = 1; i < segments.Length && node != null; i++)
            {
                string s = segments[i];
                List<KeyValuePair<string, object>> obj = node as List<KeyValuePair<string, object>>;
                List<object> list = node as List<object>;
                int n;
                if (s.StartsWith("[") && s.EndsWith("]") && int.TryParse(s.Substring(1, s.Length - 2), out n))
                {
                    if (obj != null && n >= 1 && n <= obj.Count) { name = obj[n - 1].Key; node = obj[n - 1].Value; }
                    else if (list != null && n >= 1 && n <= list.Count) { node = list[n - 1]; }
                    else node = null;
                    continue;
                }
                node = null;
                if (obj != null)
                    foreach (KeyValuePair<string, object> p in obj)
                        if (p.Key == s) { node = p.Value; name = s; break; }
            }
            return node;
        }
    }

    /// <summary>
    /// Builds a JSON document from path/value pairs ("/json/event/type", "\"message_create\"");
    /// the value is JSON text as given, and the paths' objects are created as needed.
    /// </summary>
    internal class JsonBuilder
    {
        private readonly List<KeyValuePair<string, object>> root = new List<KeyValuePair<string, object>>();

        public void Add(string path, string jsonValue)
        {
            string[] segments = path.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            List<KeyValuePair<string, object>> node = root;
            for (int i = 1; i < segments.Length - 1; i++)
            {
                List<KeyValuePair<string, object>> child = null;
                foreach (KeyValuePair<string, object> p in node)
                    if (p.Key == segments[i]) child = p.Value as List<KeyValuePair<string, object>>;
                if (child == null)
                {
                    child = new List<KeyValuePair<string, object>>();
                    node.Add(new KeyValuePair<string, object>(segments[i], child));
                }
                node = child;
            }
            node.Add(new KeyValuePair<string, object>(segments[segments.Length - 1], JsonReader.Parse(jsonValue)));
        }

        public override string ToString()
        {
            return JsonReader.ToJson(root);
        }
    }

    /// <summary>
    /// Builds a ConnectorException with a formatted message.
    /// </summary>
    internal static class ExceptionFactory2
    {
        public static ConnectorException Create(string code, string format, object[] args)
        {
            return new ConnectorException(code, string.Format(CultureInfo.InvariantCulture, format, args));
        }
    }

    /// <summary>
    /// A point in time with the date arithmetic the ads statistics use: Now, Parse, FromUnixSeconds;
    /// AddDays, AddHours; DaysSince is the difference in days, CompareTo compares; ToTimeZone moves
    /// it into a time zone, StartOfDay gives the start of its day there; ToUnixMilliseconds, Format.
    /// </summary>
    internal class DateTimeValue
    {
        private DateTimeOffset value;

        public DateTimeValue() : this(DateTimeOffset.UtcNow)
        {
        }

        private DateTimeValue(DateTimeOffset value)
        {
            this.value = value;
        }

        public static DateTimeValue Now()
        {
            return new DateTimeValue(DateTimeOffset.UtcNow);
        }

        public static DateTimeValue Parse(string text, bool local, bool lenient)
        {
            return new DateTimeValue(DateTimeOffset.Parse(text, CultureInfo.InvariantCulture,
                local ? DateTimeStyles.AssumeLocal : DateTimeStyles.AssumeUniversal));
        }

        public static DateTimeValue Parse(string text)
        {
            return Parse(text, false, true);
        }

        public static DateTimeValue FromUnixSeconds(long unixSeconds, bool local)
        {
            DateTimeOffset t = new DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero).AddSeconds(unixSeconds);
            return new DateTimeValue(local ? t.ToLocalTime() : t);
        }

        public void AddDays(int days) { value = value.AddDays(days); }
        public void AddHours(int hours) { value = value.AddHours(hours); }

        /// <summary>Whole days from other to this.</summary>
        public int DaysSince(DateTimeValue other, int unused)
        {
            return (int)(value - other.value).TotalDays;
        }

        public int CompareTo(DateTimeValue other)
        {
            return value.CompareTo(other.value);
        }

        public static DateTimeValue ToTimeZone(DateTimeValue time, string timeZone)
        {
            TimeZoneInfo zone = TimeZoneInfo.FindSystemTimeZoneById(timeZone);
            return new DateTimeValue(TimeZoneInfo.ConvertTime(time.value, zone));
        }

        public long ToUnixMilliseconds()
        {
            return (long)(value - new DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero)).TotalMilliseconds;
        }

        public static DateTimeValue StartOfDay(long unixMillis, string timeZone)
        {
            TimeZoneInfo zone = TimeZoneInfo.FindSystemTimeZoneById(timeZone);
            DateTimeOffset t = TimeZoneInfo.ConvertTime(new DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero).AddMilliseconds(unixMillis), zone);
            return new DateTimeValue(new DateTimeOffset(t.Year, t.Month, t.Day, 0, 0, 0, t.Offset));
        }

        public string Format(string format)
        {
            return value.ToString(format, CultureInfo.InvariantCulture);
        }

        public override string ToString()
        {
            return value.ToString("yyyy-MM-dd'T'HH:mm:sszzz", CultureInfo.InvariantCulture);
        }
    }

    /// <summary>
    /// The connection as the operations see it: its properties (names without regard to case)
    /// and the store of values kept between its queries.
    /// </summary>
    internal partial class ConnectionInfo
    {
        private readonly Dictionary<string, string> properties = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly StateStore store = new StateStore();

        public string GetConnectionProperty(string name)
        {
            string value;
            return properties.TryGetValue(name, out value) ? value : "";
        }

        public void SetConnectionProperty(string name, string value)
        {
            properties[name] = value;
        }

        internal IEnumerable<string> PropertyNames()
        {
            return properties.Keys;
        }

        /// <summary>A property as a boolean, def when it is empty.</summary>
        public bool GetBooleanProperty(string name, bool def)
        {
            return StringHelper.ParseBoolean(GetConnectionProperty(name), def);
        }

        public IStateStore GetStateStore()
        {
            return store;
        }


        private sealed class StateStore : IStateStore
        {
            private readonly Dictionary<string, IValueHolder> values = new Dictionary<string, IValueHolder>(StringComparer.OrdinalIgnoreCase);

            public IValueHolder Get(string name)
            {
                IValueHolder value;
                return values.TryGetValue(name, out value) ? value : null;
            }

            public void Set(string name, IValueHolder value)
            {
                values[name] = value;
            }
        }
    }
}
