' Navigation arguments that carry a node identifier as a Guid.
Namespace Fenmetia.Insight
Public Interface INavigateArgs
    Property NodeId As Guid

End Interface
End Namespace
