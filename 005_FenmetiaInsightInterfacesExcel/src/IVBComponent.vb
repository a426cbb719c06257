''' <summary>
''' Declares the VBComponent class which encapsulates the implementation of a visual basic module.
''' </summary>
Public Interface IVBComponent

#Region "Properties"

    ''' <summary>
    ''' Gets a value that represents the CodeModule object that allows editing of code.
    ''' </summary>
    ReadOnly Property CodeModule As ICodeModule

#End Region

End Interface
