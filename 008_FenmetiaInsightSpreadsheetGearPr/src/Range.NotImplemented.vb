Imports Fenmetia.Insight.Interfaces.Excel
Imports sp = SpreadsheetGear

''' <summary>
''' Wraps one engine range behind IRange. Only members that forward to the engine range work;
''' every other member throws NotImplementedException. Code written against IRange must keep to
''' the working subset while this provider is in use, whatever the region headings say.
''' </summary>
Partial Public Class Range
    Inherits ExcelObject
    Implements IRange


#Region " Methods "

#Region " Not Implemented "
    Public Sub AutoFill(destination As IRange, Optional type As xlAutoFillType = xlAutoFillType.xlFillDefault) Implements IRange.AutoFill
        ' The exception comes before either argument is looked at. A Nothing destination therefore
        ' gives NotImplementedException, not an argument error.
        Throw New NotImplementedException()
    End Sub

    Public Sub AutoFilter(Optional field As Integer = 0, Optional criteria1 As Object = Nothing, Optional [operator] As XlAutoFilterOperator = XlAutoFilterOperator.NotSet, Optional criteria2 As Object = Nothing, Optional visibleDropDown As Boolean = True) Implements IRange.AutoFilter
        ' Throws even when called with no arguments, so support cannot be tested by calling with
        ' the defaults.
        Throw New NotImplementedException()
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
            ' Any chained call that goes through Borders fails here, before a border object
            ' exists.
            Throw New NotImplementedException()
        End Get
    End Property

    Public Sub Calculate() Implements IRange.Calculate
        ' A caller that changes inputs and then asks for recalculation gets an exception here, not
        ' a result.
        Throw New NotImplementedException()
    End Sub






    Public Function Copy(Optional Destination As Object = Nothing) As Object Implements IRange.Copy
        ' Throws whether Destination is Nothing or a range. Cut below behaves the same way.
        Throw New NotImplementedException()
    End Function

    Public Function Cut(Optional destination As IRange = Nothing) As Object Implements IRange.Cut
        Throw New NotImplementedException()
    End Function

    Public Function [Delete](Optional shift As xlDeleteShiftDirection = CType(0, xlDeleteShiftDirection)) As Object Implements IRange.Delete
        ' The throw comes first, so no cells move and the sheet is left as it was.
        Throw New NotImplementedException()
    End Function

    Public Sub AutoFillFormulas(source As IRange) Implements IRange.AutoFillFormulas
        ' Throws whatever source range is passed.
        Throw New NotImplementedException()
    End Sub

    Public Sub Dirty() Implements IRange.Dirty
        ' Throws on every call, so there is no way to mark the range for recalculation through
        ' this wrapper.
        Throw New NotImplementedException()
    End Sub


    Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As xlFindLookIn = xlFindLookIn.xlValues, _
      Optional LookAt As xlLookAt = xlLookAt.xlPart, Optional SearchOrder As XlSearchOrder = XlSearchOrder.xlByRows, _
      Optional SearchDirection As XlSearchDirection = XlSearchDirection.xlNext, Optional MatchCase As Boolean = False, _
      Optional MatchByte As Boolean = False, Optional SearchFormat As Object = Nothing) As IRange Implements IRange.Find
        ' None of the search options is read. Together with FindNext, no search state is ever kept
        ' between calls.
        Throw New NotImplementedException()
    End Function


    Public Function FindNext(Optional After As IRange = Nothing) As IRange Implements IRange.FindNext
        ' Throws with or without After, because no Find has ever succeeded to continue from.
        Throw New NotImplementedException()
    End Function

    Public Sub Group() Implements IRange.Group
        ' Group and Ungroup both throw. OutlineLevel and ShowDetail below also throw, so outlines
        ' can be neither built nor read through this wrapper.
        Throw New NotImplementedException()
    End Sub

    Public Function Insert(Optional shift As xlInsertShiftDirection = CType(0, xlInsertShiftDirection), Optional copyOrigin As xlInsertFormatOrigin = xlInsertFormatOrigin.xlFormatFromLeftOrAbove) As Object Implements IRange.Insert
        ' Throws for every shift direction and format origin, so no cells are inserted.
        Throw New NotImplementedException()
    End Function

    Public Sub Merge(Optional across As Boolean = False) Implements IRange.Merge
        ' MergeArea and MergeCells also throw, so merged state can be neither set nor read here.
        Throw New NotImplementedException()
    End Sub

    Public Function NavigateArrow(Optional towardPrecedent As Boolean = False, Optional ArrowNumber As Integer = 0, Optional LinkNumber As Integer = 0) As IRange Implements IRange.NavigateArrow
        ' Throws for every arrow and link number. The tracing members ShowDependents,
        ' ShowPrecedents and Dependents throw as well.
        Throw New NotImplementedException()
    End Function

    Public Sub PasteSpecial(Optional paste As xlPasteType = xlPasteType.xlPasteAll, Optional operation As xlPasteSpecialOperation = xlPasteSpecialOperation.xlPasteSpecialOperationNone, Optional Skipblanks As Boolean = False, Optional transpose As Boolean = False) Implements IRange.PasteSpecial
        ' Throws for every paste type and operation, including the defaults.
        Throw New NotImplementedException()
    End Sub

    Public Sub RemoveSubtotal() Implements IRange.RemoveSubtotal
        Throw New NotImplementedException()
    End Sub

    Public Function Replace(What As Object, Replacement As Object, Optional LookAt As xlLookAt = xlLookAt.xlPart, Optional SearchOrder As Object = Nothing, Optional MatchCase As Boolean = False, Optional MatchByte As Boolean = False, Optional SearchFormat As Object = Nothing, Optional ReplaceFormat As Object = Nothing) As Boolean Implements IRange.Replace
        ' Throws instead of returning False, so a caller that tests the Boolean result never gets
        ' to the test.
        Throw New NotImplementedException()
    End Function


    Public Sub Show() Implements IRange.Show
        Throw New NotImplementedException()
    End Sub

    Public Sub ShowDependents(Optional remove As Boolean = False) Implements IRange.ShowDependents
        Throw New NotImplementedException()
    End Sub

    Public Sub ShowPrecedents(Optional remove As Boolean = False) Implements IRange.ShowPrecedents
        Throw New NotImplementedException()
    End Sub

    Public Sub Sort(Optional key1 As Object = Nothing, Optional order1 As xlSortOrder = xlSortOrder.NotSet, Optional key2 As Object = Nothing, _
      Optional type As Object = Nothing, Optional order2 As xlSortOrder = xlSortOrder.NotSet, Optional key3 As Object = Nothing, _
      Optional order3 As xlSortOrder = xlSortOrder.NotSet, Optional header As xlYesNoGuess = xlYesNoGuess.xlNo, _
      Optional orderCustom As Integer = 0, Optional matchCase As Boolean? = Nothing, Optional orientation As xlSortOrientation = xlSortOrientation.NotSet, _
      Optional sortMethod As Object = Nothing, Optional dataOption1 As XlSortDataOption = XlSortDataOption.xlSortNormal, Optional dataOption2 As XlSortDataOption = XlSortDataOption.xlSortNormal, _
      Optional dataOption3 As XlSortDataOption = XlSortDataOption.xlSortNormal) Implements IRange.Sort
        ' None of the keys, orders or options is read before the throw. A range of any size and a
        ' call with only defaults fail in the same way.
        Throw New NotImplementedException()
    End Sub


    Public Sub Ungroup() Implements IRange.Ungroup
        Throw New NotImplementedException()
    End Sub


#End Region

#End Region

#Region " Properties "

#Region " Not Implemented "








    ''' <summary>
    ''' CurrentRegion, End and Resize all throw, so no other range can be derived from this one
    ''' through them.
    ''' </summary>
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




    Public ReadOnly Property FormatConditions As IFormatConditions Implements IRange.FormatConditions
        Get
            ' Throws on read, so conditional formats can be neither listed nor added.
            Throw New NotImplementedException()
        End Get
    End Property



    ''' <summary>
    ''' Only the getter works; setting Height throws.
    ''' </summary>
    Public Property Height As Double Implements IRange.Height
        Get
            ' Read from the wrapped engine range on each access; the value is not cached.
            Return _range.Height
        End Get
        Set(value As Double)
            ' Setting Height throws, and RowHeight below throws too, so row heights cannot be
            ' changed through this wrapper.
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' The engine has no dynamic arrays and keeps formulas in one language, so these are the
    ''' Formula.
    ''' </summary>
    Public Property Formula2 As Object Implements IRange.Formula2
        Get
            ' Formula2, FormulaLocal and Formula2Local all read and write this class's Formula. A
            ' value set through any of the four reads back as whatever Formula then returns.
            Return Formula
        End Get
        Set(value As Object)
            Formula = value
        End Set
    End Property

    Public Property FormulaLocal As Object Implements IRange.FormulaLocal
        Get
            ' No separator conversion happens here. A formula in the user's culture, such as
            ' "=SUM(A1;A2)", reaches Formula unchanged. ExcelFormulaStringConverter is the class
            ' that swaps the separators.
            Return Formula
        End Get
        Set(value As Object)
            Formula = value
        End Set
    End Property

    Public Property Formula2Local As Object Implements IRange.Formula2Local
        Get
            Return Formula
        End Get
        Set(value As Object)
            Formula = value
        End Set
    End Property

    Public Property Note As String Implements IRange.Note
        Get
            ' Throws on both read and write, so cell notes are out of reach here.
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Hidden As Boolean Implements IRange.Hidden
        Get
            ' Throws on both read and write.
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property HorizontalAlignment As xlHAlign Implements IRange.HorizontalAlignment
        Get
            ' HorizontalAlignment, VerticalAlignment and IndentLevel all throw, so alignment can
            ' be neither read nor set.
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
            ' Any chained call through Interior, such as reading a fill, fails here.
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Left As Double Implements IRange.Left
        Get
            ' Left and Top throw, while the Width and Height getters work. Size can be read, but
            ' position cannot.
            Throw New NotImplementedException()
        End Get
        Set(value As Double)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property ListObject As IListObject Implements IRange.ListObject
        Get
            ' Throws even for ranges that lie outside any table.
            Throw New NotImplementedException()
        End Get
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
            ' NumberFormat throws on both read and write. Text below throws too, so the formatted
            ' display of a cell cannot be had here.
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property


    Public Property OutlineLevel As Object Implements IRange.OutlineLevel
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            ' Throws on both read and write.
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Resize(rowSize As Integer, columnSize As Integer) As IRange Implements IRange.Resize
        Get
            Throw New NotImplementedException()
        End Get
    End Property


    Public Property RowHeight As Double Implements IRange.RowHeight
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Double)
            ' Throws on both read and write, like the Height setter above.
            Throw New NotImplementedException()
        End Set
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
            ' Throws on every read.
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
            ' Throws on read, so validation rules can be neither inspected nor added.
            Throw New NotImplementedException()
        End Get
    End Property


    Public Property Value2 As Object Implements IRange.Value2
        Get
            ' Value2 throws on both read and write.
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
            ' This works the same as Height. The getter forwards to the engine range on each call,
            ' and the setter throws.
            Return _range.Width
        End Get
        Set(value As Double)
            Throw New NotImplementedException()
        End Set
    End Property


#End Region

#End Region




End Class
