' Encryption choices for stored values; None is zero, the default.
Namespace Fenmetia.Insight.Configuration
Public Enum EncryptionAlgorithm
    None
    TripleDES
    Rijndael
End Enum
End Namespace
