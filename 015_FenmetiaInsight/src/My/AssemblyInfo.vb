' The add-in's version: Excel runs it with no managed entry assembly, so My.Application.Info (the
' version of the messages and of the licence check) names this assembly.
<Assembly: Reflection.AssemblyVersion("4.0.0.0")>
