' Exposes the border of drop lines by wrapping the host's Border object as a Border child of this
' wrapper.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class DropLines
    Inherits ExcelObject
    Implements IDropLines

    Public Sub New(COMDropLines As Object, parent As ExcelObject)
        MyBase.New(COMDropLines, parent)
    End Sub

    Public ReadOnly Property Border As IBorder Implements IDropLines.Border
        Get
            Return GetChildObject(Of Border)(COMObject.Border)
        End Get
    End Property

End Class
