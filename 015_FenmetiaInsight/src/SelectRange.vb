' Declares an empty class SelectRange, visible only within its own assembly.
Namespace Fenmetia.Insight
Friend Class SelectRange

End Class
End Namespace
