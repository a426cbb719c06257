Imports System.Reflection

''' <summary>
''' Lists on a sheet: the values a validation list writes, the columns a list's query is run
''' with, and the strip a grown horizontal list moves.
''' </summary>
<Collection("Insight")>
Public Class DataListTests

    ''' <summary>
    ''' The sheet each test writes on. xUnit builds a new class instance for every fact, so each
    ''' test gets a fresh workbook.
    ''' </summary>
    Private ReadOnly _sheet As IWorksheet

    Public Sub New()
        ' Reading Application creates the Excel provider and sets it on ExcelProviders before the
        ' configuration is loaded.
        Dim unused = TestSetup.Application
        TestSetup.LoadConfiguration()
        _sheet = TestSetup.Application.Workbooks.Add().Worksheets(0)
    End Sub

    ''' <summary>The columns of the customers table, as the select columns dialog gives them.</summary>
    Private Shared Function Values(objectType As XDIFObjectType, showHeaders As Boolean, ParamArray columns() As String) As ArgumentsDialogValues
        ' Each column becomes a SelectItem over a DBColumn, with the column name given for both of
        ' its name arguments.
        Dim items As New SelectItemCollection
        For Each column In columns
            items.Add(New SelectItem(New DBColumn(column, column, Nothing)))
        Next
        ' The values are always for the Customers list. "North" is the value for its one
        ' parameter, Region.
        Dim result As New ArgumentsDialogValues(objectType, List("Customers"))
        result.SetQueryItems(items, Nothing, Nothing)
        result.UserValues = New List(Of String) From {"North"}
        ' When true, a header row of the column names is written above the values, as the first
        ' test expects.
        result.Options.ShowColumnHeaders = showHeaders
        Return result
    End Function

    <Fact>
    Public Sub ValidationAcrossColumns_WithHeaders_WritesEveryValueInTheRowUnderThem()
        Dim validation As New DataValidation(_sheet.Range("B2"), List("Customers"), XDIFObjectType.Validation)
        validation.SetProperties(Values(XDIFObjectType.Validation, True, "name", "balance"))

        ' Two values for two select columns with headers on: the names go across B2:C2 and the
        ' values across B3:C3 below them.
        validation.SetSelectedValues(New Object() {"Alpha Ltd", 1200.5}, _sheet.Range("B2"))

        Assert.Equal(New Object() {"name", "balance"}, {_sheet.Range("B2").Value, _sheet.Range("C2").Value})
        Assert.Equal(New Object() {"Alpha Ltd", 1200.5}, {_sheet.Range("B3").Value, _sheet.Range("C3").Value})
    End Sub

    <Fact>
    Public Sub HorizontalListGrownByARow_MovesOnlyTheRowPastItsStoredRange()
        ' A horizontal list stored as B2:D3 whose region now reaches row 4.
        _sheet.Range("B2:D4").Value = 1
        ' The name stores B2:D3 as the list's destination range, one row short of the filled
        ' region B2:D4.
        _sheet.Names.Add("xdif638000000000000053_DestinationRange", _sheet.Range("B2:D3"))
        Dim moves As New DataListBase.RangeDictionary

        ' GetAdjacentRanges is private and shared, so it is found by reflection using its exact
        ' parameter types. It fills moves with the ranges to shift, keyed by address.
        GetType(DataListBase).GetMethod("GetAdjacentRanges", BindingFlags.NonPublic Or BindingFlags.Static, Nothing,
                                        {GetType(IRange), GetType(xlDirection), GetType(DataListBase.RangeDictionary), GetType(XDIFObjectType)}, Nothing).
            Invoke(Nothing, New Object() {_sheet.Range("B2:D3"), xlDirection.xlDown, moves, XDIFObjectType.xdHorizontal})

        ' Only row 4 across B:D, the strip past the stored range, is a key; the stored B2:D3 is
        ' not.
        Assert.Equal({"$B$4:$D$4"}, moves.Keys)
    End Sub

    <Fact>
    Public Sub ExecuteQuery_RunsWithTheSelectItemsItIsGiven()
        ' This list is inserted with both columns, queried, built and saved. It is then loaded
        ' again by its UniqueId, so saved stands for a list read back from the sheet.
        Dim inserted As New DataList(_sheet.Range("B2"), List("Customers"), XDIFObjectType.HeaderRowList)
        Dim both = Values(XDIFObjectType.HeaderRowList, False, "name", "balance")
        inserted.SetProperties(both)
        inserted.ExecuteQuery(both.SelectItems, Nothing, Nothing, both.Options)
        inserted.BuildAndSave(both.Options)
        Dim saved As New DataList(inserted.UniqueId, TestSetup.Application)
        ' given holds only one column, where the saved list had two.
        Dim given = Values(XDIFObjectType.HeaderRowList, False, "name").SelectItems

        saved.ExecuteQuery(given, Nothing, Nothing)

        ' ExecutedRequest is non-public and declared on DataListBase, so it is read by reflection.
        ' Assert.Same requires the very collection passed in, not the saved columns or a copy of
        ' them.
        Dim executed = CType(GetType(DataListBase).GetProperty("ExecutedRequest", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).GetValue(saved), ExecuteListRequest)
        Assert.Same(given, executed.SelectItems)
    End Sub

End Class
