using System.Reflection;
using System.Runtime.CompilerServices;

[assembly: AssemblyTrademark("CData ADO.NET Provider for Google Sheets 2019 - www.cdata.com")]
[assembly: AssemblyProduct("CData ADO.NET Provider for Google Sheets 2019 - www.cdata.com")]
[assembly: AssemblyCompany("CData Software, Inc")]

[assembly: AssemblyVersion("19.0.0.0")]
[assembly: AssemblyFileVersion("19.0.0.0")]
[assembly: AssemblyDescription("CData ADO.NET Provider for Google Sheets 2019 - www.cdata.com")]
