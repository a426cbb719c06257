Imports System.Reflection
Imports System.Runtime.CompilerServices

' The major version is saved with every chart (CreateChart) and ChartManager lists only charts
' whose saved version is above zero.
<Assembly: AssemblyTitle("Fenmetia.Insight.Charts")>
<Assembly: AssemblyProduct("Insight")>
<Assembly: AssemblyVersion("4.0.0.0")>
<Assembly: AssemblyFileVersion("4.0.0.0")>
<Assembly: InternalsVisibleTo("FenmetiaInsightCharts.Tests")>
