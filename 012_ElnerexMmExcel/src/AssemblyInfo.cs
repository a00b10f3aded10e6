using System.Reflection;
using System.Runtime.CompilerServices;

[assembly: AssemblyTitle("MM Excel CSV impex")]
[assembly: AssemblyCompany("Northwind Software")]
[assembly: AssemblyCopyright("Copyright © Northwind Software 2018-2025")]
[assembly: AssemblyDescription("")]

[assembly: AssemblyVersion("22.2.300.0")]
[assembly: AssemblyFileVersion("22.2.300.0")]
[assembly: AssemblyInformationalVersion("22.2.300.0")]

[assembly: InternalsVisibleTo("ElnerexMmExcel.Tests")]
