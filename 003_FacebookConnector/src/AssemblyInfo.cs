using System.Reflection;
using System.Resources;

[assembly: AssemblyTitle("ADO.NET Provider for Facebook")]
[assembly: AssemblyVersion("15.0.0.0")]
[assembly: AssemblyProduct("ADO.NET Provider for Facebook")]
[assembly: AssemblyCulture("")]
