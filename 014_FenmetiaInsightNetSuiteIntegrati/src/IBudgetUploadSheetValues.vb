Option Explicit On

''' <summary>
''' Values read from one budget sheet. They are grouped per segment, along with the header
''' labels and the row and column index lists.
''' </summary>
Friend Interface IBudgetUploadSheetValues

    Property SheetName As String

    Property Accounts As IEnumerable(Of String)
    Property Categories As IEnumerable(Of String)
    Property Classes As IEnumerable(Of String)
    Property Customers As IEnumerable(Of String)
    Property Departments As IEnumerable(Of String)
    Property Locations As IEnumerable(Of String)
    Property Periods As IEnumerable(Of String)
    Property Subsidiaries As IEnumerable(Of String)
    Property Jobs As IEnumerable(Of String)
    Property Items As IEnumerable(Of String)

    Property RowHeaders As IEnumerable(Of String)
    Property ColumnHeaders As IEnumerable(Of String)
    Property RowHeaderItems As IEnumerable(Of String)
    Property ColumnHeaderItems As IEnumerable(Of String)

    ''' <summary>
    ''' The Defined lists name the rows and columns to use. The Ignore lists name the ones to
    ''' skip.
    ''' </summary>
    Property DefinedColumnIndexes As IEnumerable(Of Integer)
    Property DefinedRowIndexes As IEnumerable(Of Integer)
    Property IgnoreRowIndexes As IEnumerable(Of Integer)
    Property IgnoreColumnIndexes As IEnumerable(Of Integer)

    ''' <summary>
    ''' This is essentially an internal flag that is used to indicate to the
    ''' value manager if we want to insert the account code in the row or account name.
    ''' </summary>
    Property IsAccountCode As Boolean

    Property Values As Object(,)

    ''' <summary>
    ''' One string sequence per custom segment, keyed by a string.
    ''' </summary>
    Property CustomSegments As Dictionary(Of String, IEnumerable(Of String))

End Interface
