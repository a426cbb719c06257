Option Strict On
Option Explicit On

''' <summary>
''' Constants here are Friend, visible only inside this assembly.
''' </summary>
Module Globals

    ''' <summary>
    ''' Max depth of nest
    ''' </summary>
    Friend Const MaxNestDepth As Integer = 1000

End Module
