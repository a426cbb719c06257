' The part's tests reach its Friend classes (name manager, sheet values, factory, summary sheet).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Fenmetia.Insight.NetSuite.Integration.Tests")>
