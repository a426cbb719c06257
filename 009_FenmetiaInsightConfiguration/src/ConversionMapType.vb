' Kinds of conversion map; List is value zero, the default.
Namespace Fenmetia.Insight.Configuration
Public Enum ConversionMapType
    List
    QueryPath
    QueryColumn
    TypeToName
End Enum
End Namespace
