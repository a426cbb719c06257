using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

// General Information about an assembly is controlled through the following 
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.
[assembly: AssemblyTitle("Insight.Configuration")]
[assembly: AssemblyDescription("")]
[assembly: AssemblyCompany("Fenmetias")]
[assembly: AssemblyProduct("Insight.Configuration")]
[assembly: AssemblyCopyright("Copyright ©  Sample Author 2017")]
[assembly: AssemblyTrademark("")]
[assembly: ComVisible(false)]
[assembly: Guid("4ebd205c-6f2a-4d51-a0e8-f648a88b8273")]
[assembly: AssemblyVersion("4.0.0.0")]
[assembly: AssemblyFileVersion("4.0.0.0")]
