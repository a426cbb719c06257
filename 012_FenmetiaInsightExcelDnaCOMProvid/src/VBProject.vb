''' <summary>
''' Wraps a VBA project so that its component collection can be reached as typed objects.
''' </summary>
Public Class VBProject
    Inherits ExcelObject
    Implements Interfaces.Excel.IVBProject

    Sub New(COMObject)
        MyBase.New(COMObject)
    End Sub

    Sub New(COMObject As Object, parent As ExcelObject)
        MyBase.New(COMObject, parent)
    End Sub

    Public ReadOnly Property VBComponents As Interfaces.Excel.IVBComponents Implements Interfaces.Excel.IVBProject.VBComponents
        Get
            ' Leads to VBComponents, whose indexer shifts a zero-based index to the COM
            ' collection's one-based items.
            Return Me.GetChildObject(Of VBComponents)(COMObject.VBComponents)
        End Get
    End Property

End Class
