' Keeps sheet mappings in one list shared by every instance of this in-memory repository, so an
' insert through one instance shows up in all the others. The base class writes a names collection
' onto the application's active sheet.
Imports System.ComponentModel.DataAnnotations
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Fake_ExcelSheetMappingRespository
    Implements IRepository(Of SheetMapping)

    Private ReadOnly _application As IApplication
    Private ReadOnly Sheet As IWorksheet

    'just to hold Fake (Test) collection
    Private Shared _sheetMappings As New List(Of SheetMapping)

    Public Sub New(application As IApplication)
        _application = application
        Sheet = _application.ActiveSheet
    End Sub

    Public Function GetAll() As IEnumerable(Of SheetMapping) Implements IRepository(Of SheetMapping).GetAll
        ' Returns a copy, so callers can't change the shared list by editing the result.
        Return _sheetMappings.ToList
    End Function

    Public Sub Insert([sheetMapping] As SheetMapping) Implements IRepository(Of SheetMapping).Insert
        _sheetMappings.Add([sheetMapping])
    End Sub

    Public Sub Delete(id As Guid) Implements IRepository(Of SheetMapping).Delete
        ' If no mapping has this id, Find returns Nothing and Remove leaves the list unchanged.
        Dim mapping As SheetMapping = _sheetMappings.Find(Function(sm) sm.Id = id)
        _sheetMappings.Remove(mapping)
    End Sub

    Public Sub Update([sheetMapping] As SheetMapping) Implements IRepository(Of SheetMapping).Update
        ' FindIndex returns -1 for an unknown id, so the assignment below throws
        ' ArgumentOutOfRangeException.
        Dim index As Integer = _sheetMappings.FindIndex(Function(sm) sm.Id = [sheetMapping].Id)
        _sheetMappings(index) = [sheetMapping]
    End Sub
End Class

Public Class ExcelRepositoryBase

    Private ReadOnly _application As IApplication

    Public Sub New(application As IApplication)
        _application = application
    End Sub

    Protected Overridable Sub Save(names As INames)
        For Each name As IName In names
            ' Reads the active sheet when Save runs, not when the repository was built. True is
            ' passed as the third argument and Nothing for every later one.
            _application.ActiveSheet.Names.Add(name.Name, name.RefersTo, True, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next
    End Sub

End Class
