''' <summary>
''' Declares the Visual Basic project of a workbook.
''' </summary>
Public Interface IVBProject

#Region "Properties"

    ''' <summary>
    ''' Gets the components contained in the project.
    ''' </summary>
    ReadOnly Property VBComponents As IVBComponents

#End Region

End Interface
