using System.Reflection; 

[assembly: AssemblyTitle("EvdeFen.Exchange")]
[assembly: AssemblyDescription("ADO.NET Namespace providing exchange classes for EvdeFen ADO.NET SSIS Source")]
[assembly: AssemblyConfiguration("")]
[assembly: AssemblyCompany("EvdeFen Software, Inc.")]
[assembly: AssemblyProduct("EvdeFen.Exchange")]
[assembly: AssemblyTrademark("EvdeFen Software, Inc.")]
[assembly: AssemblyCulture("")]
[assembly: AssemblyInformationalVersion("19.0.8109.0")]
[assembly: AssemblyFileVersion("19.0.8109.0")]
[assembly: AssemblyVersion("19.0.0.0")]
