' Declares a table on a sheet and the sheet's collection of tables. A table exposes its whole
' range, its data body range, its columns and rows, and an optional query table. It also has
' switches for headers, totals and the AutoFilter, and Unlist turns it back into a plain range.
' The collection is counted and indexed by number or by name.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IListObject
    Inherits IExcelObject

    Property DisplayName() As String

    Property Name() As String

    Property QueryTable() As IQueryTable

    Property ShowAutoFilter() As Boolean

    Property ShowHeaders() As Boolean

    Property ShowTotals() As Boolean

    ReadOnly Property Range() As IRange

    ''' <summary>
    ''' Gets the columns of the table.
    ''' </summary>
    ReadOnly Property ListColumns() As IListColumns

    ''' <summary>
    ''' Gets the data rows of the table.
    ''' </summary>
    ReadOnly Property ListRows() As IListRows
    ReadOnly Property DataBodyRange() As IRange
    Sub Unlist()

End Interface


Public Interface IListObjects
    Inherits IExcelObject, IEnumerable(Of IListObject)

    ''' <summary>
    ''' Every argument of Add is optional; the defaults give a range source with LinkSource False
    ''' and no destination range.
    ''' </summary>
    Function Add(Optional ByVal SourceType As xlListObjectSourceType = xlListObjectSourceType.xlSrcRange, Optional ByVal Source As Object = Nothing, Optional ByVal LinkSource As Boolean = False, Optional ByVal TableStyleName As xlYesNoGuess = xlYesNoGuess.xlGuess, Optional ByVal Destination As IRange = Nothing) As IListObject

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IListObject
    Default ReadOnly Property Item(ByVal name As String) As IListObject


End Interface
