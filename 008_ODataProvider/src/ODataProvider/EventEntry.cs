/*
 * Holds one queued event: its name, source, three optional property bags and options passed to the
 * host when it runs. EventName starts empty, and the five-argument constructor leaves Options
 * null.
 */
namespace ODataProvider {
	sealed class EventEntry {
		public PropertyBag Data;

		public PropertyBag Params;

		public PropertyBag Metadata;

		public ScriptSource Source;
		public string EventName = "";
		public EventOptions Options = null;
		public EventEntry(string eventName, PropertyBag data, ScriptSource source, PropertyBag parameters, PropertyBag metadata) {
			Data = data;
			EventName = eventName;
			Source = source;
			Params = parameters;
			this.Metadata = metadata;
		}

		public EventEntry(string eventName, PropertyBag data, ScriptSource source, PropertyBag parameters, PropertyBag metadata, EventOptions options) {
			Data = data;
			EventName = eventName;
			Source = source;
			Params = parameters;
			this.Metadata = metadata;
			Options = options;
		}
	}
}
