using System;

namespace ODataProvider
{
	/// <summary>An error of the data connection's own checks; its statics give the message of an error, as the provider's errors and logs quote it.</summary>
	internal class ErrorFormatter : Exception
	{
		public ErrorFormatter(string message) : base(message) { }

		/// <summary>The error's message (that of its cause where it has none).</summary>
		public static string GetMessage(Exception error)
		{
			if (error == null) return "";
			string message = error.Message;
			if (StringHelper.IsNullOrEmpty(message) && error.InnerException != null) return GetMessage(error.InnerException);
			return message;
		}

		/// <summary>The error's message.</summary>
		public static string Describe(Exception error) { return GetMessage(error); }
	}

	/// <summary>The data connection's log and message texts, with their values filled in.</summary>
	internal static class LogMessages
	{
		/// <summary>The format with the values filled in.</summary>
		public static string Format(string format, params object[] values) { return values == null || values.Length == 0 ? format : string.Format(format, values); }
	}

	/// <summary>Array copies and the clock the provider times its calls with.</summary>
	internal static class ArrayHelper
	{
		/// <summary>The time now, in milliseconds.</summary>
		public static long CurrentTimeMillis() { return DateTime.UtcNow.Ticks / TimeSpan.TicksPerMillisecond; }

		/// <summary>Copies length items from one array to another.</summary>
		public static void Copy(Array source, int sourceIndex, Array target, int targetIndex, int length) { Array.Copy(source, sourceIndex, target, targetIndex, length); }
	}
}
