' Declares an empty class, visible only within its own assembly.
Namespace Fenmetia.Insight
Friend Class DurationSelector

End Class
End Namespace
