' Declares the budget-upload contracts that the view-model interfaces extend. IBudgetUpload
' carries the options for the whole upload and its BudgetUploadSheet list.
' IBudgetUploadSheetSettings holds one sheet's dimension selections as strings, each paired with a
' matching Detail string. IBudgetUploadFieldDefinition gives the Name, Value and Detail of each
' custom segment entry.
#Region " Imports "

Imports System.Collections.Generic
Imports Fenmetia.Insight.NetSuite.WebServices

#End Region
#Region " Interfaces "

Public Interface IBudgetUpload

#Region " Properties "

    Property ExcludeHiddenCells() As Boolean
    Property Sheets() As IEnumerable(Of BudgetUploadSheet)
    Property HideInvalidSheets As Boolean

#End Region

End Interface

Public Interface IBudgetUploadFieldDefinition
#Region " Properties "

    Property Name As String
    Property Value As String
    Property Detail As String

#End Region

End Interface

Public Interface IBudgetUploadSheetSettings
#Region " Properties "

    Property IsAccountCode As Boolean
    Property BudgetCategory As String
    Property Accounts As String
    Property Classes As String
    Property Customers As String
    Property Departments As String
    Property Locations As String
    Property Periods As String
    Property Subsidiaries As String
    Property Jobs As String
    Property Items As String

    Property AccountDetail As String
    Property CategoryDetail As String
    Property ClassDetail As String
    Property CustomerDetail As String
    Property DepartmentDetail As String
    Property LocationDetail As String
    Property PeriodDetail As String
    Property SubsidiaryDetail As String
    Property JobDetail As String
    Property ItemDetail As String
    Property CustomSegments As IEnumerable(Of IBudgetUploadFieldDefinition)

    ''' <summary>
    ''' Both header totals are read-only, so implementers derive them from their own state and
    ''' callers can't assign them.
    ''' </summary>
    ReadOnly Property TotalRowHeaders As Integer
    ReadOnly Property TotalColumnHeaders As Integer

#End Region

End Interface

#End Region
