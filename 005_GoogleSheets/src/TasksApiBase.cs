/*
 * Base for the Google Tasks operations. It holds the service id, base URL and JSON media type they
 * use, turns on shared auth in its constructor, and keeps one JsonReader field that subclasses
 * replace on each call. ThrowApiError never returns normally: it flattens a JSON error body found
 * in an exception message into an 'error: name:value' text when it can, and otherwise wraps the
 * exception. SerializeJson writes an ObjectMap as JSON text for request bodies, and ReadString
 * reads one path from the current reader.
 */
using System;
using GoogleSheets;

namespace GoogleSheets
{
	internal class TasksApiBase : GoogleServiceBase
	{
		public static string ServiceId = "cl";
		public static string TasksBaseUrl = "https://www.googleapis.com/tasks/v1/";
		public static string JsonMediaType = "application/json";

		/// <summary>
		/// Shared by ThrowApiError, ReadString and the subclasses' Execute methods, and null until
		/// one of them creates a reader.
		/// </summary>
		protected internal JsonReader JsonReader = null;
		
		public TasksApiBase()
            : base()
        {
			// Shared auth is switched on at construction, before any Execute call on a Tasks
			// operation.
			SetUseSharedAuth(true);
		}
		
		/// <summary>
		/// Any exception, including one raised because no reader has been created yet, is
		/// swallowed, and the method returns ''.
		/// </summary>
		protected internal string ReadString(string path)
        {
			try
			{
                this.JsonReader.J(path);
                return this.JsonReader.E();
			}
			catch (System.Exception) {}
			
			return "";
		}
		
		protected internal void ThrowApiError(System.Exception exception)
        {
            string message;
            TextBuilder details;
            int index;
            string name;
            string value;

            message = exception.Message.Trim();

            // Only a trimmed message that starts with '{' and ends with '}' is parsed. Each entry
            // under /json/error for which fY returns false on its value adds ' name:value', so
            // entries code=404 and message=Not Found give 'error:  code:404 message:Not Found'.
            if (message.StartsWith("{") && message.EndsWith("}")) {
              try {
                this.JsonReader = new JsonReader();
                this.JsonReader.m(true);
                this.JsonReader.F("CacheContent=true");
                this.JsonReader.m(message);
                this.JsonReader.J("/json/error");
                details = new TextBuilder();
                for (index = 0; index < this.JsonReader.k(); index++) {
                  name = this.JsonReader.g(index);
                  value = this.JsonReader.h(index);
                  if (!ErrorContext.fY(value))
                  {
                    details.Append(" ").Append(name).Append(":").Append(value);
                  }
                }

                // This throw sits inside the try, whose catch handles only JsonException. A JSON
                // parse failure therefore falls through to the generic throw below.
                throw new ParameterMissingException("error: " + details.ToString());
              }
              catch (JsonException) {}
            }

			// Reached for messages that are not wrapped in braces and when parsing raised
			// JsonException. The original exception is wrapped in ParameterMissingException.
			throw new ParameterMissingException(exception);
		}
		
		/// <summary>
		/// Each value is written according to its type. Strings go through ErrorContext.fk; bool,
		/// int and double go straight to Append; an ObjectMap recurses; an ObjectList becomes a
		/// bracketed list. Any other type writes nothing after its key and colon. A null map, or
		/// one whose A() is not above zero, gives '{}'.
		/// </summary>
		protected internal string SerializeJson(ObjectMap map)
        {
            TextBuilder builder;
            KeyEnumerator keys;
            string key;
            object item;
            string text;
            ObjectMap childMap;
            ObjectList list;
            int index;
            object element;
            string result;

            builder = new TextBuilder();
            builder.Append("{");
            if (map != null && map.A() > 0) {
              keys = map.F();
              while (keys.HasMoreElements()) {
                key = (string) keys.NextElement();
                builder.Append(ErrorContext.fk(key)).Append(":");
                item = map.O(key);
                if (item is string) {
                  text = (string) item;
                  builder.Append(ErrorContext.fk(text));
                }
                else if (item is bool || item is int || item is double) {
                  builder.Append(item);
                }
                else if (item is ObjectMap) {
                  childMap = (ObjectMap) item;
                  builder.Append(SerializeJson(childMap));
                }
                else if (item is ObjectList) {
                  list = (ObjectList) item;
                  builder.Append("[");
                  for (index = 0; index < list.R(); index ++) {
                    element = list.s(index);
                    if (element is string) {
                      builder.Append(ErrorContext.fk((string) element));
                    }
                    else if (element is bool || element is int || element is double) {
                      builder.Append(element);
                    }
                    else if (element is ObjectMap) {
                      builder.Append(SerializeJson((ObjectMap) element));
                    }
                    // Commas are placed by index, so a list of three strings gives '[a,b,c]' with
                    // each item passed through fk, and no comma follows the last item.
                    if (index != list.R() - 1) {
                      builder.Append(",");
                    }
                  }
                  builder.Append("]");
                }
                // A comma follows a pair only while the enumerator has more keys, so the last pair
                // is never followed by one.
                if (keys.HasMoreElements())
                {
                  builder.Append(",");
                }
              }
            }
            builder.Append("}");
            result = builder.ToString();
            return result;
		}

	}
}
