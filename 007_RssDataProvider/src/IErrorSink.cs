/*
 * Declares Report overloads for an Exception or a string, plus ReportLocation.
 */
using System;

namespace RssDataProvider
{
	internal interface IErrorSink {
		void Report(Exception ex);
		void Report(string message);
		void ReportLocation(string name, string location);
	}
}
