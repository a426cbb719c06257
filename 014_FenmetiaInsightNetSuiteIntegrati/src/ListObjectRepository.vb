' Exposes the list objects of the single worksheet given at construction.
Imports System.Collections.Generic
Imports Fenmetia.Insight.Interfaces.Excel

Public Class ListObjectRepository

    Private ReadOnly Sheet As IWorksheet

    Public Sub New(sheet As IWorksheet)
        Me.Sheet = sheet
    End Sub

    Public Function GetAll() As IEnumerable(Of IListObject)
        Return Sheet.ListObjects
    End Function

End Class
