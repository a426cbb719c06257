Imports System.Runtime.InteropServices
Imports Fenmetia.Insight.Interfaces.Enumerations

''' <summary>
''' Declares the interface for the <see cref="IWorkbook"/> collection class.
''' </summary>
Public Interface IWorkbooks
    Inherits IExcelObject, IEnumerable(Of IWorkbook)

    ''' <summary>
    ''' Clones this collection.
    ''' </summary>
    Function Clone() As IWorkbooks

#Region "Methods"

    ''' <summary>
    ''' Creates a new workbook. Returns the new Workbook object.
    ''' </summary>
    Function Add() As IWorkbook

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the number of workbooks in the collection.
    ''' </summary>
    ReadOnly Property Count As Integer

    ''' <summary>
    ''' Gets a workbook by its index position. Read only.
    ''' </summary>
    Default ReadOnly Property Item(index As Integer) As IWorkbook

    ''' <summary>
    ''' Gets a workbook by name. Read only.
    ''' </summary>
    Default ReadOnly Property Item(name As String) As IWorkbook

    ''' <summary>
    ''' Returns a Workbook object that represents the workbook being opened. 
    ''' </summary>
    Function Open(ByVal fileName As String,
  Optional ByVal updateLinks As Object = Nothing,
  Optional ByVal [readOnly] As Boolean = False,
  Optional ByVal format As Object = Nothing,
  Optional ByVal password As String = Nothing,
  Optional ByVal writeResPassword As String = Nothing,
  Optional ByVal ignoreReadOnlyRecommened As Boolean = False,
  Optional ByVal origin As Object = Nothing,
  Optional ByVal delimeter As String = Nothing,
  Optional ByVal editable As Boolean = False,
  Optional ByVal notify As Boolean = False,
  Optional ByVal converter As Object = Nothing,
  Optional ByVal addToMru As Boolean = False,
  Optional ByVal local As Boolean = False,
  Optional ByVal corruptLoad As Object = Nothing) As IWorkbook
#End Region

End Interface
