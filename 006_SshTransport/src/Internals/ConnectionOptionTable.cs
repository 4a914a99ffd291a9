namespace SshTransport
{
	/// <summary>The record the option table enumerator stands on: its option name (field 0).</summary>
	internal partial class ConnectionOptionTableEnumerator
	{
		public object Current { get { return values[position]; } }
	}
}
