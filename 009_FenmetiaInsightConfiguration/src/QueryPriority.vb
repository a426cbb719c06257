Namespace Fenmetia.Insight.Configuration
''' <summary>
''' NotSet is the zero member, so an unset field reads as NotSet.
''' </summary>
Public Enum QueryPriority
    NotSet
    High
    Normal
    Low
    Medium = Normal
End Enum
End Namespace
