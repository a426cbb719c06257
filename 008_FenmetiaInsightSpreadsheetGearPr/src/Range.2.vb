Imports Fenmetia.Insight.Interfaces.Excel
Imports sp = SpreadsheetGear

''' <summary>
''' Wraps one engine range behind IRange. Only members that forward to the engine range work;
''' every other member throws NotImplementedException. Code written against IRange must keep to
''' the working subset while this provider is in use, whatever the region headings say.
''' </summary>
Public Class Range
    Inherits ExcelObject
    Implements IRange

    ''' <summary>
    ''' Set once by the constructor and never reassigned, so every working member reads the same
    ''' engine range for the life of this wrapper.
    ''' </summary>
    Private _range As sp.IRange
    ''' <summary>
    ''' Built once together with the range, so Font returns the same object on every call for as
    ''' long as this wrapper lives.
    ''' </summary>
    Private _font As Font

#Region " Methods "

#Region " Not Implemented "
    Public Sub Activate() Implements IRange.Activate
        ' Forwards unchanged to the engine. Whatever the engine does with selection and the
        ' active cell applies here too.
        _range.Activate()
    End Sub
    Public Sub AutoFill(destination As IRange, Optional type As xlAutoFillType = xlAutoFillType.xlFillDefault) Implements IRange.AutoFill
        Throw New NotImplementedException()
    End Sub

    Public Sub AutoFilter(Optional field As Integer = 0, Optional criteria1 As Object = Nothing, Optional [operator] As XlAutoFilterOperator = XlAutoFilterOperator.xlAnd, Optional criteria2 As Object = Nothing, Optional visibleDropDown As Boolean = True) Implements IRange.AutoFilter
        Throw New NotImplementedException()
    End Sub

    Public Sub AutoFit() Implements IRange.AutoFit
        _range.AutoFit()
    End Sub

    ''' <summary>
    ''' The indexed overload of Borders is private so the parameterless Borders below can be the
    ''' public one. Both throw.
    ''' </summary>
    Private ReadOnly Property IRange_Borders(index As xlBordersIndex) As IBorder Implements IRange.Borders
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property Borders As IBorder Implements IRange.Borders
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Sub Calculate() Implements IRange.Calculate
        Throw New NotImplementedException()
    End Sub

    Public Sub Clear() Implements IRange.Clear
        _range.Clear()
    End Sub

    ''' <summary>
    ''' The interface expects a return value. This always returns Nothing once the engine has
    ''' cleared the contents.
    ''' </summary>
    Public Function ClearContents() As Object Implements IRange.ClearContents
        _range.ClearContents()
        Return Nothing
    End Function

    ''' <summary>
    ''' As with ClearContents, the result is always Nothing after the engine call.
    ''' </summary>
    Public Function ClearFormats() As Object Implements IRange.ClearFormats
        _range.ClearFormats()
        Return Nothing
    End Function

    Public Sub ClearOutline() Implements IRange.ClearOutline
        _range.ClearOutline()
    End Sub

    ''' <summary>
    ''' DirectCast needs the base Clone to hand back a Range. Any other type throws
    ''' InvalidCastException rather than yielding Nothing.
    ''' </summary>
    Public Function Clone() As IRange Implements IRange.Clone
        Return DirectCast(MyBase.Clone(), Range)
    End Function

    Public Function Copy(Optional Destination As Object = Nothing) As Object Implements IRange.Copy
        Throw New NotImplementedException()
    End Function

    Public Function Cut(Optional destination As IRange = Nothing) As Object Implements IRange.Cut
        Throw New NotImplementedException()
    End Function

    Public Function [Delete](Optional shift As xlDeleteShiftDirection = xlDeleteShiftDirection.xlShiftUp) As Object Implements IRange.Delete
        Throw New NotImplementedException()
    End Function

    Public Sub Dirty() Implements IRange.Dirty
        Throw New NotImplementedException()
    End Sub


    Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As xlFindLookIn = xlFindLookIn.xlValues, _
      Optional LookAt As xlLookAt = xlLookAt.xlPart, Optional SearchOrder As XlSearchOrder = XlSearchOrder.xlByRows, _
      Optional SearchDirection As XlSearchDirection = XlSearchDirection.xlNext, Optional MatchCase As Boolean = False, _
      Optional MatchByte As Boolean = False, Optional SearchFormat As Object = Nothing) As IRange Implements IRange.Find
        Throw New NotImplementedException()
    End Function


    Public Function FindNext(Optional After As IRange = Nothing) As IRange Implements IRange.FindNext
        Throw New NotImplementedException()
    End Function

    Public Sub Group() Implements IRange.Group
        Throw New NotImplementedException()
    End Sub

    Public Function Insert(Optional shift As xlInsertShiftDirection = xlInsertShiftDirection.xlShiftToRight, Optional copyOrigin As xlInsertFormatOrigin = xlInsertFormatOrigin.xlFormatFromLeftOrAbove) As Object Implements IRange.Insert
        Throw New NotImplementedException()
    End Function

    Public Sub Merge(Optional across As Boolean = False) Implements IRange.Merge
        Throw New NotImplementedException()
    End Sub

    Public Function NavigateArrow(Optional towardPrecedent As Boolean = False, Optional ArrowNumber As Integer = 0, Optional LinkNumber As Integer = 0) As IRange Implements IRange.NavigateArrow
        Throw New NotImplementedException()
    End Function

    Public Sub PasteSpecial(Optional paste As xlPasteType = xlPasteType.xlPasteAll, Optional operation As xlPasteSpecialOperation = xlPasteSpecialOperation.xlPasteSpecialOperationNone, Optional Skipblanks As Boolean = False, Optional transpose As Boolean = False) Implements IRange.PasteSpecial
        Throw New NotImplementedException()
    End Sub

    Public Sub RemoveSubtotal() Implements IRange.RemoveSubtotal
        Throw New NotImplementedException()
    End Sub

    Public Function Replace(What As Object, Replacement As Object, Optional LookAt As xlLookAt = xlLookAt.xlPart, Optional SearchOrder As Object = Nothing, Optional MatchCase As Boolean = False, Optional MatchByte As Boolean = False, Optional SearchFormat As Object = Nothing, Optional ReplaceFormat As Object = Nothing) As Boolean Implements IRange.Replace
        Throw New NotImplementedException()
    End Function

    Public Sub [Select]() Implements IRange.Select
        _range.Select()
    End Sub

    Public Sub Show() Implements IRange.Show
        Throw New NotImplementedException()
    End Sub

    Public Sub ShowDependents(Optional remove As Boolean = False) Implements IRange.ShowDependents
        Throw New NotImplementedException()
    End Sub

    Public Sub ShowPrecedents(Optional remove As Boolean = False) Implements IRange.ShowPrecedents
        Throw New NotImplementedException()
    End Sub

    Public Sub Sort(Optional key1 As Object = Nothing, Optional order1 As xlSortOrder = xlSortOrder.xlAscending, Optional key2 As Object = Nothing, _
      Optional type As Object = Nothing, Optional order2 As xlSortOrder = xlSortOrder.xlAscending, Optional key3 As Object = Nothing, _
      Optional order3 As xlSortOrder = xlSortOrder.xlAscending, Optional header As xlYesNoGuess = xlYesNoGuess.xlNo, _
      Optional orderCustom As Integer = 0, Optional matchCase As Boolean? = Nothing, Optional orientation As xlSortOrientation = xlSortOrientation.xlSortColumns, _
      Optional sortMethod As Object = Nothing, Optional dataOption1 As XlSortDataOption = XlSortDataOption.xlSortNormal, Optional dataOption2 As XlSortDataOption = XlSortDataOption.xlSortNormal, _
      Optional dataOption3 As XlSortDataOption = XlSortDataOption.xlSortNormal) Implements IRange.Sort
        Throw New NotImplementedException()
    End Sub

    Public Function SpecialCells(type As xlCellType, Optional value As xlSpecialCellsValue = xlSpecialCellsValue.xlTextValues Or xlSpecialCellsValue.xlNumbers Or xlSpecialCellsValue.xlLogical Or xlSpecialCellsValue.xlErrors) As IRange Implements IRange.SpecialCells
        Throw New NotImplementedException()
    End Function

    Public Sub Ungroup() Implements IRange.Ungroup
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Both enumerators throw, so a For Each over a Range fails on its first step.
    ''' </summary>
    Public Function [GetEnumerator]() As IEnumerator Implements IEnumerable.GetEnumerator
        Throw New NotImplementedException()
    End Function

    Private Function IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of IRange) Implements IEnumerable(Of IRange).GetEnumerator
        Throw New NotImplementedException()
    End Function
#End Region

#End Region

#Region " Properties "

#Region " Not Implemented "

    ''' <summary>
    ''' None of the optional arguments reach the engine. The result is the engine's Address for
    ''' the range whatever is passed, so other reference styles and external forms cannot be
    ''' requested here.
    ''' </summary>
    Public ReadOnly Property Address(Optional rowAbsolute As Boolean = True, Optional columnAbsolute As Boolean = True, Optional referenceStyle As xlReferenceStyle = xlReferenceStyle.xlA1, Optional external As Boolean = False, Optional relativeTo As IRange = Nothing) As String Implements IRange.Address
        Get
            Return _range.Address
        End Get
    End Property

    Public ReadOnly Property Areas As IAreas Implements IRange.Areas
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property Cells As IRange Implements IRange.Cells
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property Column As Integer Implements IRange.Column
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property ColumnCount As Integer Implements IRange.ColumnCount
        Get
            Return _range.ColumnCount
        End Get
    End Property
    ''' <summary>
    ''' Passes the engine's starting column straight through, with no change of base.
    ''' </summary>
    Public ReadOnly Property ColumnFirst As Integer Implements IRange.ColumnFirst
        Get
            Return _range.Column
        End Get
    End Property
    ''' <summary>
    ''' Sum of the starting column and the column count. For example, a start of 2 with 3
    ''' columns gives 5.
    ''' </summary>
    Public ReadOnly Property ColumnLast As Integer Implements IRange.ColumnLast
        Get
            Return _range.Column + _range.ColumnCount
        End Get
    End Property

    Public ReadOnly Property Columns(Optional index As Integer = 0) As IRange Implements IRange.Columns
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Forwards both ways with no checks, so accepted widths are whatever the engine allows.
    ''' </summary>
    Public Property ColumnWidth As Double Implements IRange.ColumnWidth
        Get
            Return _range.ColumnWidth
        End Get
        Set(value As Double)
            _range.ColumnWidth = value
        End Set
    End Property
    Public ReadOnly Property Count As Integer Implements IRange.Count
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property CurrentRegion As IRange Implements IRange.CurrentRegion
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property Dependents As IRange Implements IRange.Dependents
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property [End](xlDirection As xlDirection) As IRange Implements IRange.End
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property EntireColumn As IRange Implements IRange.EntireColumn
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property EntireRow As IRange Implements IRange.EntireRow
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Returns the instance built in the constructor, never a new one.
    ''' </summary>
    Public ReadOnly Property Font As IFont Implements IRange.Font
        Get
            Return _font
        End Get
    End Property

    Public ReadOnly Property FormatConditions As IFormatConditions Implements IRange.FormatConditions
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The getter hands back the engine's formula text as Object.
    ''' </summary>
    Public Property Formula As Object Implements IRange.Formula
        Get
            Return _range.Formula
        End Get
        Set(value As Object)
            ' CStr converts the value before it reaches the engine. An object with no
            ' conversion to String throws InvalidCastException.
            _range.Formula = CStr(value)
        End Set
    End Property

    Public ReadOnly Property HasFormula As Boolean? Implements IRange.HasFormula
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Only the getter works; setting Height throws.
    ''' </summary>
    Public Property Height As Double Implements IRange.Height
        Get
            Return _range.Height
        End Get
        Set(value As Double)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Hidden As Boolean Implements IRange.Hidden
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property HorizontalAlignment As xlHAlign Implements IRange.HorizontalAlignment
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As xlHAlign)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property IndentLevel As Integer Implements IRange.IndentLevel
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Interior As IInterior Implements IRange.Interior
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Left As Double Implements IRange.Left
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Double)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property ListObject As IListObject Implements IRange.ListObject
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Locked As Object Implements IRange.Locked
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property MergeArea As IRange Implements IRange.MergeArea
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property MergeCells As Object Implements IRange.MergeCells
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property NumberFormat As String Implements IRange.NumberFormat
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Each call builds a new wrapper, with its own Font, around the engine's offset range. Two
    ''' calls with the same offsets return different objects. Offsets of zero give a wrapper
    ''' over the same cells, and offsets past the sheet edge are left to the engine.
    ''' </summary>
    Public Function Offset(Optional rowOffset As Integer = 0, Optional columnOffset As Integer = 0) As IRange Implements IRange.Offset
        Return New Range(_range.Offset(rowOffset, columnOffset))
    End Function

    Public Property OutlineLevel As Object Implements IRange.OutlineLevel
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Resize(rowSize As Integer, columnSize As Integer) As IRange Implements IRange.Resize
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property Row As Integer Implements IRange.Row
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property RowCount As Integer Implements IRange.RowCount
        Get
            ' Forwarded straight from the engine range.
            Return _range.RowCount
        End Get
    End Property
    Public ReadOnly Property RowFirst As Integer Implements IRange.RowFirst
        Get
            ' Passes the engine's starting row straight through, with no change of base.
            Return _range.Row
        End Get
    End Property
    Public Property RowHeight As Double Implements IRange.RowHeight
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Double)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property RowLast As Integer Implements IRange.RowLast
        Get
            ' Sum of the starting row and the row count. For example, a start of 4 with 2 rows
            ' gives 6.
            Return _range.Row + _range.RowCount
        End Get
    End Property

    Public ReadOnly Property Rows(Optional index As Integer = 0) As IRange Implements IRange.Rows
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property ShowDetail As Boolean Implements IRange.ShowDetail
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property
    Public ReadOnly Property Text As String Implements IRange.Text
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Top As Double Implements IRange.Top
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Double)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Validation As IValidation Implements IRange.Validation
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Value(Optional RangeValueDataType As XlRangeValueDataType = XlRangeValueDataType.xlRangeValueDefault) As Object Implements IRange.Value
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Value2 As Object Implements IRange.Value2
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property VerticalAlignment As xlVAlign Implements IRange.VerticalAlignment
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As xlVAlign)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Only the getter works; setting Width throws.
    ''' </summary>
    Public Property Width As Double Implements IRange.Width
        Get
            Return _range.Width
        End Get
        Set(value As Double)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Worksheet As IWorksheet Implements IRange.Worksheet
        Get
            Throw New NotImplementedException()
        End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Friend, so only this assembly creates Range wrappers. _range has to be assigned before
    ''' the Font is built, because the Font is constructed from it.
    ''' </summary>
    Friend Sub New(range As sp.IRange)
        _range = range
        _font = New Font(_range)
    End Sub

    ''' <summary>
    ''' Marked Obsolete, so callers get a compiler warning. Code using this value works with
    ''' SpreadsheetGear types directly, bypassing the wrapper.
    ''' </summary>
    <Obsolete()>
    Public ReadOnly Property NativeObject As Object Implements IRange.NativeObject
        Get
            Return _range
        End Get
    End Property

    Public ReadOnly Property Item(rowIndex As Integer, Optional columnIndex As Integer = -1) As IRange Implements IRange.Item
        Get
            Throw New NotImplementedException()
        End Get
    End Property

End Class
