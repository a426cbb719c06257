' Declares a pivot cache and its collection. A cache can build a pivot table at a destination and
' can be refreshed. Its data is supplied through an ADODB Recordset or a connection string, and
' its workbook connection can be read. The collection makes caches with Add or Create, both keyed
' by a source type with optional source data, and Create also takes a version.
Imports ADODB
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IPivotCache
    Inherits IExcelObject

    Overloads Function Clone() As IPivotCache

    Function CreatePivotTable(ByVal TableDestination As Object, Optional ByVal TableName As String = Nothing, Optional ByVal ReadData As Boolean = False, Optional ByVal DefaultVersion As Object = Nothing) As IPivotTable

    Property RecordSet() As Recordset

    Sub Refresh()

    Property Connection() As String

    ReadOnly Property WorkbookConnection() As IWorkbookConnection

    ReadOnly Property Index() As Integer


End Interface


Public Interface IPivotCaches
    Inherits IExcelObject, IEnumerable(Of IPivotCache)

    Function Add(ByVal sourceType As XlPivotTableSourceType, Optional ByVal SourceData As Object = Nothing) As IPivotCache

    Function Create(ByVal sourceType As XlPivotTableSourceType, Optional ByVal SourceData As Object = Nothing, Optional ByVal Version As Object = Nothing) As IPivotCache

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IPivotCache


End Interface
