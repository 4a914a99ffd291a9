/*
 * Records the local time, via DateTime.Now, when each instance is created.
 */
using System;

namespace SshTransport
{
	internal class SessionStamp
	{
		private DateTime createdAt;

		public SessionStamp()
		{
			createdAt = DateTime.Now;
		}
	}
}
