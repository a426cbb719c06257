''' <summary>
''' Declares the interface of a slicer in a workbook.
''' </summary>
Public Interface ISlicer
    Inherits IExcelObject

#Region "Methods"

    ''' <summary>
    ''' Deletes the slicer.
    ''' </summary>
    Sub Delete()

#End Region

End Interface
