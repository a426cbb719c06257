Namespace Fenmetia.Insight
    ''' <summary>
    ''' What LockFormulasDialog acts on: the selected range, the selected sheets or the workbook.
    ''' </summary>
    Friend Enum SelectionType
        Range
        MultipleSheets
        Workbook
    End Enum
End Namespace
