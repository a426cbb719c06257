' Chooses and constructs the DataObject subclass that matches an XDIFObjectType, passing the
' unique id and Excel application straight to its constructor; a type with no mapping raises
' NotSupportedException.
Option Explicit On 
Option Strict On

Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public MustInherit Class DataObjectFactory

    ''' <summary>
    ''' A private constructor leaves the shared GetDataObject as the only way to use the class.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Methods"

    ''' <summary>
    ''' Several types share a class: List, ListEvent and the header row and header column lists
    ''' give DataList, Pivot, FlattenedPivotTable and SpreadProfiler give PivotTable.
    ''' </summary>
    Public Shared Function GetDataObject(ByVal uniqueId As String, ByVal objectType As XDIFObjectType, ByVal application As Interfaces.Excel.IApplication) As DataObject
        Select Case objectType
            Case XDIFObjectType.List, XDIFObjectType.ListEvent, XDIFObjectType.HeaderRowList, XDIFObjectType.HeaderColumnList
                Return New DataList(uniqueId, application)
            Case XDIFObjectType.Validation
                Return New DataValidation(uniqueId, application)
            Case XDIFObjectType.Table
                Return New DataTable(uniqueId, application)
            Case XDIFObjectType.Visualisation
                Return New DataVisualisation(uniqueId, application)
            Case XDIFObjectType.Pivot, XDIFObjectType.FlattenedPivotTable, XDIFObjectType.SpreadProfiler
                Return New PivotTable(uniqueId, application)
            ' Any other value reaches here, including one outside the declared enum members; the
            ' message carries the value's ToString text.
            Case Else
                Throw New NotSupportedException("Object Type not supported: " & objectType.ToString)
        End Select
    End Function

#End Region

End Class
End Namespace
