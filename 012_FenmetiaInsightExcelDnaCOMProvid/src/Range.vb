' Wraps a late-bound COM range object behind the IRange interface, passing nearly every member
' through to the COMObject inherited from ExcelObject. Results that are themselves COM objects,
' such as cells, rows, borders, fonts and the worksheet, are wrapped through GetChildObject so
' callers keep working with interface types. IRange arguments are unwrapped to their NativeObject
' before they go back to COM. A shared, lazily probed flag decides whether the Formula2 family is
' forwarded or falls back to Formula and FormulaLocal. Several getters turn COM failures into
' neutral results: an empty formula on a protected sheet, Nothing for no dependents or no special
' cells, and Integer.MaxValue for one specific count error.
Option Explicit On
Imports System.Runtime.InteropServices
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Range
    Inherits ExcelObject
    Implements IRange

#Region " Implementation "
    ''' <summary>
    ''' Shared across every Range instance in the process. It is Nothing until the first probe and
    ''' then stays fixed, so whichever range is probed first decides the answer for all later
    ''' ranges, and it is never probed again.
    ''' </summary>
    Private Shared _formula2Enabled As Boolean? = Nothing
    ''' <summary>
    ''' Probes Formula2 lazily on first use and caches the outcome in the shared field, so later
    ''' reads cost no extra COM call.
    ''' </summary>
    Private ReadOnly Property IsFormula2Enabled() As Boolean
        Get
            If _formula2Enabled Is Nothing Then
                Try
                    ' Try getting the value of Formula2
                    Dim probe As Object = COMObject.Formula2
                    _formula2Enabled = True
                Catch ex As MissingMemberException
                    _formula2Enabled = False
                Catch ex As COMException When ex.ErrorCode = &H800A03EC
                    _formula2Enabled = False
                End Try
            End If
            ' The flag cannot be Nothing at this point, because every path that does not throw has
            ' assigned it.
            Return _formula2Enabled.Value
        End Get
    End Property
#End Region

#Region " IRange "

    ''' <summary>
    ''' The fallback goes through this class's Formula property rather than COMObject.Formula, so
    ''' its protected-sheet handling also applies on hosts that lack Formula2.
    ''' </summary>
    Public Property Formula2 As Object Implements IRange.Formula2
        Get
            If IsFormula2Enabled Then
                Return COMObject.Formula2
            Else
                Return Formula
            End If
        End Get
        Set(value As Object)
            If IsFormula2Enabled Then
                COMObject.Formula2 = value
            Else
                Formula = value
            End If
        End Set
    End Property

    Public Property FormulaLocal As Object Implements IRange.FormulaLocal
        Get
            ' If the read throws a COMException on a sheet whose contents are protected, the
            ' failure is reported as an empty string. On an unprotected sheet the bare Throw
            ' rethrows the original exception with its stack intact. The setter has no such
            ' handling.
            Try
                Return COMObject.FormulaLocal
            Catch ex As COMException
                ' Worksheet is this class's wrapper property, so this is one more COM call. If
                ' that call throws, its exception replaces the original one.
                If Worksheet.ProtectContents Then
                    Return String.Empty
                Else
                    Throw
                End If
            End Try
        End Get
        Set(value As Object)
            COMObject.FormulaLocal = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same fallback pattern as Formula2, but falls back to FormulaLocal, so protected
    ''' sheets still read as an empty string when Formula2Local is unavailable.
    ''' </summary>
    Public Property Formula2Local As Object Implements IRange.Formula2Local
        Get
            If IsFormula2Enabled Then
                Return COMObject.Formula2Local
            Else
                Return FormulaLocal
            End If
        End Get
        Set(value As Object)
            If IsFormula2Enabled Then
                COMObject.Formula2Local = value
            Else
                FormulaLocal = value
            End If
        End Set
    End Property

    Public Sub Activate() Implements IRange.Activate
        COMObject.Activate()
    End Sub

    Public ReadOnly Property Address(Optional rowAbsolute As Boolean = True, Optional columnAbsolute As Boolean = True, Optional referenceStyle As xlReferenceStyle = xlReferenceStyle.xlA1, Optional external As Boolean = False, Optional relativeTo As IRange = Nothing) As String Implements IRange.Address
        Get
            ' All five arguments are passed by position. With the defaults the result is an
            ' absolute A1 address without the workbook or sheet, e.g. $B$3 for the cell in row 3,
            ' column 2.
            Return COMObject.Address(rowAbsolute, columnAbsolute, referenceStyle, external, MissingHelper.Resolve(relativeTo))
        End Get
    End Property

    Public Overrides ReadOnly Property Application As IApplication Implements IRange.Application
        Get
            Return GetChildObject(Of Application)(COMObject.Application, False)
        End Get
    End Property


    Public ReadOnly Property Areas As IAreas Implements IRange.Areas
        Get
            Return GetChildObject(Of Areas)(COMObject.Areas)
        End Get
    End Property

    Public Sub AutoFill(ByVal destination As IRange, Optional type As xlAutoFillType = xlAutoFillType.xlFillDefault) Implements IRange.AutoFill
        ' The destination is unwrapped to its native range, so a Nothing destination raises
        ' NullReferenceException here instead of reaching COM.
        COMObject.AutoFill(destination.NativeObject, type)
    End Sub

    Public Sub AutoFilter(Optional field As Integer = 0, Optional criteria1 As Object = Nothing, Optional [operator] As XlAutoFilterOperator = XlAutoFilterOperator.NotSet, Optional criteria2 As Object = Nothing, Optional visibleDropDown As Boolean = True) Implements IRange.AutoFilter
        ' Each optional argument goes to MissingHelper.Resolve, and the three value-typed ones are
        ' paired with their own declared defaults (0, NotSet, True).
        COMObject.AutoFilter(MissingHelper.Resolve(field, 0), MissingHelper.Resolve(criteria1), MissingHelper.Resolve([operator], XlAutoFilterOperator.NotSet), MissingHelper.Resolve(criteria2), MissingHelper.Resolve(visibleDropDown, True))
    End Sub

    ''' <summary>
    ''' Writing the source's R1C1 formulas shifts their relative references to each destination
    ''' cell, as a fill does; a one-row or one-column source repeats across the range.
    ''' </summary>
    Public Sub AutoFillFormulas(source As IRange) Implements IRange.AutoFillFormulas
        ' Example: if source A2 holds =A1+1, it reads back as =R[-1]C+1, and writing that to B2:B5
        ' yields =B1+1, =B2+1, =B3+1 and =B4+1.
        COMObject.FormulaR1C1 = source.NativeObject.FormulaR1C1
    End Sub

    Public Sub AutoFit() Implements IRange.AutoFit
        COMObject.AutoFit()
    End Sub

    Public ReadOnly Property Borders(ByVal index As xlBordersIndex) As IBorder Implements IRange.Borders
        Get
            ' Returns one edge or line of the border set, chosen by index.
            Return GetChildObject(Of Border)(COMObject.Borders(index))
        End Get
    End Property

    Public ReadOnly Property Borders() As IBorder Implements IRange.Borders
        Get
            ' The parameterless overload wraps the whole Borders object of the range in the same
            ' Border type.
            Return GetChildObject(Of Border)(COMObject.Borders)
        End Get
    End Property


    Public Sub Calculate() Implements IRange.Calculate
        COMObject.Calculate()
    End Sub

    Public ReadOnly Property Cells() As IRange Implements IRange.Cells
        Get
            Return GetChildObject(Of Range)(COMObject.Cells)
        End Get
    End Property

    Public Sub Clear() Implements IRange.Clear
        COMObject.Clear()
    End Sub

    Public Function ClearContents() As Object Implements IRange.ClearContents
        Return COMObject.ClearContents()
    End Function

    Public Function ClearFormats() As Object Implements IRange.ClearFormats
        Return COMObject.ClearFormats()
    End Function

    Public Sub ClearOutline() Implements IRange.ClearOutline
        COMObject.ClearOutline()
    End Sub

    Public Function Clone() As IRange Implements IRange.Clone
        ' Delegates copying to the base ExcelObject.Clone. The CType throws InvalidCastException
        ' if the base returns anything other than a Range.
        Return CType(MyBase.Clone(), Range)
    End Function

    Public ReadOnly Property Column() As Integer Implements IRange.Column
        Get
            ' This is the 1-based column of the range's first area only; ColumnFirst is the
            ' variant that considers all areas.
            Return COMObject.Column
        End Get
    End Property

    Public ReadOnly Property ColumnCount() As Integer Implements IRange.ColumnCount
        Get
            ' For a multi-area range the native Columns collection covers only the first area,
            ' which is why ColumnFirst and ColumnLast walk Areas instead.
            Return COMObject.Columns.Count
        End Get
    End Property

    Public ReadOnly Property ColumnFirst() As Integer Implements IRange.ColumnFirst
        Get
            ' Seeds the result with the first area's column, then keeps the smallest column over
            ' all areas. Example: for areas C2:D4 and A7:B8 the seed is 3, the second area gives
            ' 1, and the result is 1.
            Dim result As Integer = COMObject.Column
            For Each area As IRange In Areas
                Dim x As Integer = area.Column
                If x < result Then
                    result = x
                End If
            Next
            Return result
        End Get
    End Property

    Public ReadOnly Property ColumnLast() As Integer Implements IRange.ColumnLast
        Get
            ' The last column of an area is its start plus its width minus one. Example: C2:D4
            ' gives 3+2-1=4; adding area F1:G1 gives 6+2-1=7, so the result is 7. The seed repeats
            ' the first area, which does not change the maximum.
            Dim result As Integer = COMObject.Column + COMObject.Columns.Count - 1
            For Each area As IRange In Areas
                Dim x As Integer = area.Column + area.ColumnCount - 1
                If x > result Then
                    result = x
                End If
            Next
            Return result
        End Get
    End Property

    Public ReadOnly Property Columns(Optional ByVal index As Integer = 0) As IRange Implements IRange.Columns
        Get
            ' Index 0, the default, returns the whole Columns collection. Any other value picks
            ' one column, counted from 1 relative to this range.
            If index = 0 Then
                Return GetChildObject(Of Range)(COMObject.Columns)
            Else
                Return GetChildObject(Of Range)(COMObject.Columns(MissingHelper.Resolve(index, 0)))
            End If
        End Get
    End Property

    Public Property ColumnWidth() As Double Implements IRange.ColumnWidth
        Get
            Return COMObject.ColumnWidth
        End Get
        Set(ByVal value As Double)
            COMObject.ColumnWidth = value
        End Set
    End Property

    Public Function Copy(Optional Destination As Object = Nothing) As Object Implements IRange.Copy
        Dim dest As Object
        ' Destination is typed Object, so it may be an IRange wrapper, which is unwrapped to its
        ' native range, or any other value, which is passed through unchanged.
        If (TypeOf Destination Is Fenmetia.Insight.Interfaces.Excel.IRange) Then
            dest = CType(Destination, Fenmetia.Insight.Interfaces.Excel.IRange).NativeObject
        Else
            dest = Destination
        End If
        Return COMObject.Copy(MissingHelper.Resolve(dest))
    End Function

    Public ReadOnly Property CurrentRegion() As IRange Implements IRange.CurrentRegion
        Get
            Return GetChildObject(Of Range)(COMObject.CurrentRegion)
        End Get
    End Property

    Public Function Cut(Optional destination As IRange = Nothing) As Object Implements IRange.Cut
        Dim dest As Object

        ' An omitted destination is sent through MissingHelper.Resolve; a given destination is
        ' unwrapped to its native range before the call.
        If destination Is Nothing Then
            dest = MissingHelper.Resolve(destination)
        Else
            dest = destination.NativeObject
        End If
        Return COMObject.Cut(MissingHelper.Resolve(dest))
    End Function

    Public Function Delete(Optional ByVal shift As xlDeleteShiftDirection = CType(0, xlDeleteShiftDirection)) As Object Implements IRange.Delete
        Return COMObject.Delete(MissingHelper.Resolve(shift))
    End Function

    Public ReadOnly Property Dependents() As IRange Implements IRange.Dependents
        Get
            Dim result As IRange = Nothing
            ' The bare Catch swallows every exception, including the one raised when the range has
            ' no dependents and any failure inside GetChildObject. Callers must therefore test for
            ' Nothing rather than catch.
            Try
                Dim comRange As Object = COMObject.Dependents
                result = GetChildObject(Of Range)(comRange)
            Catch
                result = Nothing
            End Try
            Return result
        End Get
    End Property

    Public Sub Dirty() Implements IRange.Dirty
        COMObject.Dirty()
    End Sub

    Public ReadOnly Property [End](ByVal xlDirection As xlDirection) As IRange Implements IRange.End
        Get
            ' Walks from this range in the given direction to the edge of the data block, the same
            ' way the keyboard's Ctrl+arrow navigation does, and wraps the cell it lands on.
            Return GetChildObject(Of Range)(COMObject.End(xlDirection))
        End Get
    End Property

    Public ReadOnly Property EntireColumn() As IRange Implements IRange.EntireColumn
        Get
            Return GetChildObject(Of Range)(COMObject.EntireColumn)
        End Get
    End Property

    Public ReadOnly Property EntireRow() As IRange Implements IRange.EntireRow
        Get
            Return GetChildObject(Of Range)(COMObject.EntireRow)
        End Get
    End Property

    Public Function Find(What As Object, Optional After As Object = Nothing,
                   Optional LookIn As xlFindLookIn = xlFindLookIn.xlValues,
                   Optional LookAt As xlLookAt = xlLookAt.xlPart,
                   Optional SearchOrder As XlSearchOrder = XlSearchOrder.xlByRows,
                   Optional SearchDirection As XlSearchDirection = XlSearchDirection.xlNext,
                   Optional MatchCase As Boolean = False, Optional MatchByte As Boolean = False,
                   Optional SearchFormat As Object = Nothing) As IRange Implements IRange.Find
        ' The arguments follow the native Find's positional order. The native call returns Nothing
        ' when there is no match.
        Dim comRange As Object = COMObject.Find(
          MissingHelper.Resolve(What), MissingHelper.Resolve(After), MissingHelper.Resolve(LookIn), MissingHelper.Resolve(LookAt), MissingHelper.Resolve(SearchOrder),
          MissingHelper.Resolve(SearchDirection), MissingHelper.Resolve(MatchCase), MissingHelper.Resolve(MatchByte), MissingHelper.Resolve(SearchFormat)
        )
        Dim result As IRange = Nothing
        ' A missing match is returned as Nothing without wrapping, so callers can use an IsNot
        ' Nothing check to stop a search loop.
        If comRange IsNot Nothing Then
            result = GetChildObject(Of Range)(comRange)
        End If
        Return result
    End Function


    Public Function FindNext(Optional After As IRange = Nothing) As IRange Implements IRange.FindNext
        ' Missing.Value is the COM marker for an omitted optional argument. Without an After cell,
        ' the native FindNext continues from its own default position after the previous Find.
        Dim nativeAfter As Object = System.Reflection.Missing.Value
        If After IsNot Nothing Then
            nativeAfter = After.NativeObject
        End If
        Dim comRange As Object = COMObject.FindNext(nativeAfter)
        ' The native call returns Nothing when there is no further match, and this is mapped
        ' straight to Nothing.
        If comRange Is Nothing Then
            Return Nothing
        End If
        Return GetChildObject(Of Range)(comRange)
    End Function

    Public ReadOnly Property Font() As IFont Implements IRange.Font
        Get
            Return GetChildObject(Of Font)(COMObject.Font)
        End Get
    End Property

    Public ReadOnly Property FormatConditions() As IFormatConditions Implements IRange.FormatConditions
        Get
            Return GetChildObject(Of FormatConditions)(COMObject.FormatConditions)
        End Get
    End Property

    Public Property Formula() As Object Implements IRange.Formula
        Get
            ' Uses the same protected-sheet rule as FormulaLocal: a COMException on a protected
            ' sheet reads as an empty string, and on any other sheet it is rethrown.
            Try
                Return COMObject.formula
            Catch ex As COMException
                If Worksheet.ProtectContents Then
                    Return String.Empty
                Else
                    Throw
                End If
            End Try
        End Get
        Set(value As Object)
            COMObject.Formula = value
        End Set
    End Property

    Public Sub Group() Implements IRange.Group
        COMObject.Group()
    End Sub

    Public ReadOnly Property HasFormula() As Boolean? Implements IRange.HasFormula
        Get
            ' The native value is a Boolean when all cells agree and Null when the range mixes
            ' formulas and constants. Any non-Boolean result becomes Nothing, so callers get three
            ' states.
            Dim value As Object = COMObject.HasFormula
            If TypeOf value Is Boolean Then
                Return CBool(value)
            End If
            Return Nothing
        End Get
    End Property

    Public Property Height() As Double Implements IRange.Height
        Get
            Return COMObject.Height
        End Get
        Set(ByVal value As Double)
            COMObject.Height = value
        End Set
    End Property

    Public Property Hidden() As Boolean Implements IRange.Hidden
        Get
            Return COMObject.Hidden
        End Get
        Set(ByVal value As Boolean)
            COMObject.Hidden = value
        End Set
    End Property

    Public Property HorizontalAlignment() As xlHAlign Implements IRange.HorizontalAlignment
        Get
            Return COMObject.HorizontalAlignment
        End Get
        Set(ByVal value As xlHAlign)
            COMObject.HorizontalAlignment = value
        End Set
    End Property

    Public Property IndentLevel() As Integer Implements IRange.IndentLevel
        Get
            Return COMObject.IndentLevel
        End Get
        Set(ByVal value As Integer)
            COMObject.IndentLevel = value
        End Set
    End Property

    Public Function Insert(Optional ByVal shift As xlInsertShiftDirection = CType(0, xlInsertShiftDirection), Optional ByVal copyOrigin As xlInsertFormatOrigin = xlInsertFormatOrigin.xlFormatFromLeftOrAbove) As Object Implements IRange.Insert
        Return COMObject.Insert(MissingHelper.Resolve(shift), MissingHelper.Resolve(copyOrigin))
    End Function

    Public ReadOnly Property Interior() As IInterior Implements IRange.Interior
        Get
            Return GetChildObject(Of Interior)(COMObject.Interior)
        End Get
    End Property

    Public Property Left() As Double Implements IRange.Left
        Get
            Return COMObject.Left
        End Get
        Set(ByVal value As Double)
            COMObject.Left = value
        End Set
    End Property

    Public ReadOnly Property ListObject As IListObject Implements IRange.ListObject
        Get
            ' Reads through NativeObject, which is the same object as COMObject. A range outside
            ' any table yields Nothing, which is returned unwrapped.
            Dim nativeListObject = NativeObject.ListObject
            If nativeListObject Is Nothing Then
                Return Nothing
            End If
            Return GetChildObject(Of ListObject)(nativeListObject)
        End Get
    End Property

    Public Property Locked() As Object Implements IRange.Locked
        Get
            Return COMObject.Locked
        End Get
        Set(value As Object)
            COMObject.Locked = value
        End Set
    End Property

    Public Sub Merge(Optional across As Boolean = False) Implements IRange.Merge
        ' When across is True, the native Merge joins each row of the range separately instead of
        ' making one merged cell.
        COMObject.merge(across)
    End Sub

    Public ReadOnly Property MergeArea() As IRange Implements IRange.MergeArea
        Get
            Return GetChildObject(Of Range)(COMObject.MergeArea)
        End Get
    End Property

    ''' <summary>
    ''' Typed Object because the native result can be True, False or Null when the range is only
    ''' partly merged.
    ''' </summary>
    Public ReadOnly Property MergeCells() As Object Implements IRange.MergeCells
        Get
            Return COMObject.MergeCells
        End Get
    End Property

    ''' <summary>
    ''' Declared Friend yet implementing an interface member, so code outside the assembly reaches
    ''' it only through IRange. Other members such as AutoFill and Copy call it to unwrap IRange
    ''' arguments.
    ''' </summary>
    Friend ReadOnly Property NativeObject() As Object Implements IRange.NativeObject
        Get
            Return COMObject
        End Get
    End Property

    ''' <summary>
    ''' The note (cell comment) of the first cell; an empty text removes it.
    ''' </summary>
    Public Property Note As String Implements IRange.Note
        Get
            ' The native Comment belongs to the top-left cell and is Nothing when there is none,
            ' so an empty string stands for "no note".
            Dim comment As Object = COMObject.Comment
            If comment Is Nothing Then Return String.Empty
            Return CStr(comment.Text())
        End Get
        Set(value As String)
            ' Existing comments are always cleared first, because the native AddComment fails on a
            ' cell that already has one. Setting Nothing or an empty string therefore only removes
            ' the note.
            COMObject.ClearComments()
            If Not String.IsNullOrEmpty(value) Then COMObject.AddComment(value)
        End Set
    End Property

    Public Function NavigateArrow(Optional towardPrecedent As Boolean = False, Optional ArrowNumber As Integer = Nothing, Optional LinkNumber As Integer = Nothing) As IRange Implements IRange.NavigateArrow
        ' ArrowNumber and LinkNumber default to 0 through Integer = Nothing, and each is paired
        ' with 0 in MissingHelper.Resolve.
        Return GetChildObject(Of Range)(COMObject.NavigateArrow(MissingHelper.Resolve(towardPrecedent), MissingHelper.Resolve(ArrowNumber, 0), MissingHelper.Resolve(LinkNumber, 0)))
    End Function

    Public Property NumberFormat() As String Implements IRange.NumberFormat
        Get
            Dim result As Object = COMObject.NumberFormat
            ' The native NumberFormat is Null when the cells have differing formats. It is turned
            ' into Nothing, and CStr(Nothing) stays Nothing, so mixed formats read as Nothing
            ' rather than as a string.
            If TypeOf (result) Is DBNull Then
                result = Nothing
            End If
            Return CStr(result)
        End Get
        Set(value As String)
            COMObject.NumberFormat = value
        End Set
    End Property

    Public Function Offset(Optional rowOffset As Integer = Nothing, Optional columnOffset As Integer = Nothing) As IRange Implements IRange.Offset
        ' Omitted offsets are 0. Example: Offset(1, 2) from B3 gives D4, and Offset(-1, 0) from
        ' row 1 fails in the native call.
        Return GetChildObject(Of Range)(COMObject.Offset(MissingHelper.Resolve(rowOffset, 0), MissingHelper.Resolve(columnOffset, 0)))
    End Function

    Public Property OutlineLevel() As Object Implements IRange.OutlineLevel
        Get
            Return COMObject.OutlineLevel
        End Get
        Set(value As Object)
            COMObject.OutlineLevel = value
        End Set
    End Property

    Public Sub PasteSpecial(Optional paste As xlPasteType = xlPasteType.xlPasteAll, Optional operation As xlPasteSpecialOperation = xlPasteSpecialOperation.xlPasteSpecialOperationNone, Optional Skipblanks As Boolean = False, Optional transpose As Boolean = False) Implements IRange.PasteSpecial
        ' The four arguments go straight to the native call without MissingHelper handling. It
        ' pastes whatever is currently on the clipboard, for example after a Copy with no
        ' destination.
        COMObject.PasteSpecial(paste, operation, Skipblanks, transpose)
    End Sub


    Public Sub RemoveSubtotal() Implements IRange.RemoveSubtotal
        COMObject.RemoveSubtotal()
    End Sub

    Public Function Replace(What As Object, Replacement As Object, Optional LookAt As xlLookAt = xlLookAt.xlPart, Optional SearchOrder As Object = Nothing, Optional MatchCase As Boolean = False, Optional MatchByte As Boolean = False, Optional SearchFormat As Object = Nothing, Optional ReplaceFormat As Object = Nothing) As Boolean Implements IRange.Replace
        ' The arguments follow the native Replace's positional order, and its result is returned
        ' as a Boolean.
        Return COMObject.Replace(
            MissingHelper.Resolve(What), MissingHelper.Resolve(Replacement), MissingHelper.Resolve(LookAt), MissingHelper.Resolve(SearchOrder), MissingHelper.Resolve(MatchCase), MissingHelper.Resolve(MatchByte),
            MissingHelper.Resolve(SearchFormat), MissingHelper.Resolve(ReplaceFormat)
        )
    End Function

    Public ReadOnly Property Resize(rowSize As Integer, columnSize As Integer) As IRange Implements IRange.Resize
        Get
            ' Keeps the top-left cell and changes the size. Example: B3 resized to (2, 3) becomes
            ' B3:D4.
            Return GetChildObject(Of Range)(COMObject.Resize(rowSize, columnSize))
        End Get
    End Property

    Public ReadOnly Property Row() As Integer Implements IRange.Row
        Get
            Return COMObject.Row
        End Get
    End Property

    Public ReadOnly Property RowCount() As Integer Implements IRange.RowCount
        Get
            ' Like ColumnCount, this counts the rows of the first area only.
            Return COMObject.Rows.Count
        End Get
    End Property

    Public ReadOnly Property RowFirst() As Integer Implements IRange.RowFirst
        Get
            ' The mirror of ColumnFirst: it takes the smallest starting row over all areas, so
            ' areas B5:B6 and D2:D3 give 2.
            Dim result As Integer = COMObject.Row
            For Each area As IRange In Areas
                Dim x As Integer = area.Row
                If x < result Then
                    result = x
                End If
            Next
            Return result
        End Get
    End Property

    Public Property RowHeight() As Double Implements IRange.RowHeight
        Get
            Return COMObject.RowHeight
        End Get
        Set(ByVal value As Double)
            COMObject.RowHeight = value
        End Set
    End Property

    Public ReadOnly Property RowLast() As Integer Implements IRange.RowLast
        Get
            ' Example: areas A2:A4 and C10:C12 give a seed of 2+3-1=4, then 10+3-1=12 from the
            ' second area, so the result is 12.
            Dim result As Integer = COMObject.Row + COMObject.Rows.Count - 1
            For Each area As IRange In Areas
                Dim x As Integer = area.Row + area.RowCount - 1
                If x > result Then
                    result = x
                End If
            Next
            Return result
        End Get
    End Property

    Public ReadOnly Property Rows(Optional ByVal index As Integer = 0) As IRange Implements IRange.Rows
        Get
            If index = 0 Then
                Return GetChildObject(Of Range)(COMObject.Rows)
            Else
                ' A nonzero index picks one row, counted from 1 relative to this range; 0 returns
                ' the whole Rows collection.
                Return GetChildObject(Of Range)(COMObject.Rows(MissingHelper.Resolve(index, 0)))
            End If
        End Get
    End Property

    Public Sub [Select]() Implements IRange.Select
        COMObject.Select()
    End Sub

    Public Sub Show() Implements IRange.Show
        COMObject.Show()
    End Sub

    Public Sub ShowDependents(Optional remove As Boolean = False) Implements IRange.ShowDependents
        ' When remove is True, the native call removes one level of dependent arrows instead of
        ' adding one.
        COMObject.ShowDependents(remove)
    End Sub

    Public Property ShowDetail() As Boolean Implements IRange.ShowDetail
        Get
            Return COMObject.ShowDetail
        End Get
        Set(value As Boolean)
            COMObject.ShowDetail = value
        End Set
    End Property


    Public Sub ShowPrecedents(Optional remove As Boolean = False) Implements IRange.ShowPrecedents
        COMObject.ShowPrecedents(remove)
    End Sub

    Public Sub Sort(Optional key1 As Object = Nothing, Optional order1 As xlSortOrder = xlSortOrder.NotSet, Optional key2 As Object = Nothing, Optional type As Object = Nothing, Optional order2 As xlSortOrder = xlSortOrder.NotSet, Optional key3 As Object = Nothing, Optional order3 As xlSortOrder = xlSortOrder.NotSet, Optional header As xlYesNoGuess = xlYesNoGuess.xlNo, Optional orderCustom As Integer = Nothing, Optional matchCase As Boolean? = Nothing, Optional orientation As xlSortOrientation = xlSortOrientation.NotSet, Optional sortMethod As Object = Nothing, Optional dataOption1 As XlSortDataOption = XlSortDataOption.xlSortNormal, Optional dataOption2 As XlSortDataOption = XlSortDataOption.xlSortNormal, Optional dataOption3 As XlSortDataOption = XlSortDataOption.xlSortNormal) Implements IRange.Sort
        ' The positional order matches the native Sort parameter list. Keys, type and sortMethod
        ' go through ParameterHelper.Resolve; the orders, orderCustom and orientation go through
        ' MissingHelper.Resolve with their NotSet or 0 defaults. header, the data options and the
        ' nullable matchCase are passed unchanged.
        COMObject.sort(ParameterHelper.Resolve(key1), MissingHelper.Resolve(order1, xlSortOrder.NotSet), ParameterHelper.Resolve(key2), ParameterHelper.Resolve(type), MissingHelper.Resolve(order2, xlSortOrder.NotSet), ParameterHelper.Resolve(key3), MissingHelper.Resolve(order3, xlSortOrder.NotSet), header, MissingHelper.Resolve(orderCustom, 0), matchCase, MissingHelper.Resolve(orientation, xlSortOrientation.NotSet), ParameterHelper.Resolve(sortMethod), dataOption1, dataOption2, dataOption3)
    End Sub

    ''' <summary>
    ''' The default value combines all four value kinds, so constants or formula cells of every
    ''' result type are included.
    ''' </summary>
    Public Function SpecialCells(type As xlCellType, Optional value As xlSpecialCellsValue = xlSpecialCellsValue.xlErrors Or xlSpecialCellsValue.xlLogical Or xlSpecialCellsValue.xlNumbers Or xlSpecialCellsValue.xlTextValues) As IRange Implements IRange.SpecialCells
        Try
            ' The native call raises a COMException when no cell matches. Every COMException,
            ' whatever its cause, is returned as Nothing.
            Dim comRange As Object = COMObject.SpecialCells(type, value)
            Return GetChildObject(Of Range)(comRange)
        Catch ex As COMException
            'cell not found
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property Text() As String Implements IRange.Text
        Get
            ' This is the formatted text as displayed, which can differ from Value, for example a
            ' rounded number or ####.
            Return COMObject.Text
        End Get
    End Property

    Public Property Top() As Double Implements IRange.Top
        Get
            Return COMObject.Top
        End Get
        Set(ByVal value As Double)
            COMObject.Top = value
        End Set
    End Property

    Public Sub Ungroup() Implements IRange.Ungroup
        COMObject.Ungroup()
    End Sub

    Public ReadOnly Property Validation() As IValidation Implements IRange.Validation
        Get
            Return GetChildObject(Of Validation)(COMObject.Validation)
        End Get
    End Property

    Public Property Value(Optional RangeValueDataType As XlRangeValueDataType = XlRangeValueDataType.xlRangeValueDefault) As Object Implements IRange.Value
        Get
            ' The default data type uses the parameterless native Value; any other type is passed
            ' as the index argument. The setter follows the same split.
            If RangeValueDataType = XlRangeValueDataType.xlRangeValueDefault Then Return COMObject.Value
            Return COMObject.Value(RangeValueDataType)
        End Get
        Set(value As Object)
            If RangeValueDataType = XlRangeValueDataType.xlRangeValueDefault Then
                COMObject.Value = value
            Else
                COMObject.Value(RangeValueDataType) = value
            End If
        End Set
    End Property

    Public Property Value2 As Object Implements IRange.Value2
        Get
            ' Value2 returns raw values without Currency or Date conversion, so dates come back as
            ' serial numbers.
            Return COMObject.Value2
        End Get
        Set(value As Object)
            COMObject.Value2 = value
        End Set
    End Property

    Public Property VerticalAlignment() As xlVAlign Implements IRange.VerticalAlignment
        Get
            Return COMObject.VerticalAlignment
        End Get
        Set(ByVal value As xlVAlign)
            COMObject.VerticalAlignment = value
        End Set
    End Property

    Public Property Width() As Double Implements IRange.Width
        Get
            Return COMObject.Width
        End Get
        Set(ByVal value As Double)
            COMObject.Width = value
        End Set
    End Property

    Public ReadOnly Property Worksheet() As IWorksheet Implements IRange.Worksheet
        Get
            Dim comWorksheet As Object = COMObject.Worksheet
            Return GetChildObject(Of Worksheet)(comWorksheet)
        End Get
    End Property

    Public Sub New(ByVal COMRange As MarshalByRefObject)
        ' Creates the wrapper with no parent object.
        Me.New(COMRange, Nothing)
    End Sub

    Public Sub New(ByVal COMRange As MarshalByRefObject, ByVal parent As ExcelObject)
        MyBase.New(COMRange, parent)
    End Sub

    Public Overrides Function ToString() As String
        ' external:=True gives a workbook- and sheet-qualified absolute address, such as
        ' [Book.xlsx]Sheet1!$A$1.
        Return COMObject.Address(external:=True)
    End Function


#End Region

#Region " IEnumerable(Of IRange) "

    Public ReadOnly Property Count As Integer Implements IRange.Count
        Get
            ' A COMException with this specific code is reported as Integer.MaxValue instead of an
            ' error, so that value means "too many to report", not a real count. Every other COM
            ' error is rethrown.
            Try
                Return COMObject.Count
            Catch ex As COMException
                If ex.ErrorCode = &H8002000A Then
                    Return Integer.MaxValue
                End If
                Throw
            End Try
        End Get
    End Property

    Public Default Overloads ReadOnly Property Item(rowIndex As Integer, Optional columnIndex As Integer = -1) As IRange Implements IRange.Item
        Get
            Dim c As Object
            ' The -1 sentinel selects one-argument indexing, which counts across a row and then
            ' down. Example: in B2:C3, Item(3) is B3, while Item(2, 1) is also B3. Indexes may
            ' reach past the range.
            If columnIndex = -1 Then
                c = COMObject(rowIndex)
            Else
                c = COMObject(rowIndex, columnIndex)
            End If
            Return GetChildObject(Of Range)(c)
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        ' The non-generic enumerator simply delegates to the generic one.
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IRange) Implements IEnumerable(Of IRange).GetEnumerator
        ' Each call creates a new RangeEnumerator, so separate For Each loops over the same range
        ' do not share a position.
        Return New RangeEnumerator(Me, 1)
    End Function

#End Region

End Class
