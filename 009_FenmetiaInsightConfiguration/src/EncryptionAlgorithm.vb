Namespace Fenmetia.Insight.Configuration
''' <summary>
''' None is the zero member, so an unset field reads as None.
''' </summary>
Public Enum EncryptionAlgorithm
    None
    TripleDES
End Enum
End Namespace
