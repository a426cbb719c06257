Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Represents a collection of ListRow objects in a list (a ListObject object).
''' </summary>
Public Class ListRows
    Inherits ExcelObject
    Implements IListRows


    ''' <summary>
    ''' A parent is required, because this class has no single-argument constructor, unlike
    ''' Name.
    ''' </summary>
    Public Sub New(COMListRows As Object, parent As ExcelObject)
        MyBase.New(COMListRows, parent)
    End Sub

    ''' <summary>
    ''' Returns the number of objects in the specified collection.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IListRows.Count
        Get
            ' The count is read live from COM on every call.
            Return COMObject.Count
        End Get
    End Property
End Class
