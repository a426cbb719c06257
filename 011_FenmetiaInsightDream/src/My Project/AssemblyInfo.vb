Imports System.Reflection
Imports System.Runtime.CompilerServices

<Assembly: AssemblyTitle("Fenmetia.Insight.Dream")>
<Assembly: AssemblyProduct("Insight")>
<Assembly: AssemblyVersion("4.0.0.0")>
<Assembly: AssemblyFileVersion("4.0.0.0")>
<Assembly: InternalsVisibleTo("FenmetiaInsightDream.Tests")>
