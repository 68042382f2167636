using System.Reflection;

[assembly: AssemblyTitle("UpApp")]
[assembly: AssemblyDescription("")]
[assembly: AssemblyCompany("***Company***")]
[assembly: AssemblyProduct("UpApp")]
[assembly: AssemblyCopyright("Copyright © ***Company*** 2015 - 2024")]
[assembly: AssemblyTrademark("")]
[assembly: AssemblyVersion("1.1.0.0")]
[assembly: AssemblyFileVersion("1.1.0.0")]
