using System;

namespace ODataProvider
{
	/// <summary>
	/// The base of the components that carry MIME content (messages, HTTP transfers): the lock of
	/// the running operation, the firewall settings they pass on, and their settings hook.
	/// </summary>
	internal class MimeEntity : MimeContext
	{
		/// <summary>The firewall settings (type, host, port, user, password) passed to the transfers.</summary>
		protected internal object firewall;

		public MimeEntity() { }

		public MimeEntity(object options) : base(options) { }

		public MimeEntity(object owner, object options) : base(owner, options) { }

		/// <summary>The firewall settings.</summary>
		public object m() { return this.firewall; }

		protected internal override string GetOption(IParameterSource setting) { return this.ResolveParameter(setting); }

		/// <summary>Reads or writes a setting by name; the base knows none and answers "".</summary>
		protected internal virtual string ResolveParameter(IParameterSource setting) { return base.GetOption(setting); }
	}
}
