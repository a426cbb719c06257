Imports System.Runtime.InteropServices
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Name
    Inherits ExcelObject
    Implements IName

    ''' <summary>
    ''' Returns the Index number of the name an Excel.Sheets or Excel.Names collection.
    ''' </summary>
    Public ReadOnly Property Index As Integer Implements IName.Index
        Get
            ' The late-bound result is converted to Integer, so a non-numeric value throws.
            Return CInt(COMObject.Index)
        End Get
    End Property

    ''' <summary>
    ''' Creates a duplicate of the specified name.
    ''' </summary>
    Public Function Clone() As IName Implements IName.Clone
        ' If the base clone is not a Name, the cast throws an InvalidCastException instead of
        ' returning Nothing.
        Return CType(MyBase.Clone(), Name)
    End Function

    ''' <summary>
    ''' Deletes the object.
    ''' </summary>
    Public Sub Delete() Implements IName.Delete
        COMObject.Delete()
    End Sub

    ''' <summary>
    ''' Returns the name of the object.
    ''' </summary>
    Public ReadOnly Property Name As String Implements IName.Name
        Get
            Return COMObject.Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the object's parent.
    ''' </summary>
    Public ReadOnly Property Parent As Object Implements IName.Parent
        Get
            Dim WorksheetOrWorkbook As Object = COMObject.Parent
            ' The parent is a worksheet for a sheet-level name and a workbook for a
            ' workbook-level name. Any other parent type yields Nothing rather than an
            ' exception.
            If TypeName(WorksheetOrWorkbook) = "Worksheet" Then
                Return GetChildObject(Of Worksheet)(WorksheetOrWorkbook)
            ElseIf TypeName(WorksheetOrWorkbook) = "Workbook" Then
                Return GetChildObject(Of Workbook)(WorksheetOrWorkbook)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Finds out what a name refers to.
    ''' </summary>
    Public Property RefersTo As String Implements IName.RefersTo
        Get
            ' This uses the A1 form in English. RefersToLocal below uses the user's language.
            Return COMObject.RefersTo
        End Get
        Set(value As String)
            COMObject.RefersTo = value
        End Set
    End Property

    ''' <summary>
    ''' Finds out what a local name refers to.
    ''' </summary>
    Public Property RefersToLocal As String Implements IName.RefersToLocal
        Get
            Return COMObject.RefersToLocal
        End Get
        Set(value As String)
            COMObject.RefersToLocal = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the collection of cells specified by the name.
    ''' </summary>
    Public ReadOnly Property RefersToRange As Interfaces.Excel.IRange Implements IName.RefersToRange
        Get
            Try
                ' Reading RefersToRange throws a COMException when the name does not refer to
                ' cells, such as a constant or a formula. Only that exception becomes Nothing;
                ' any other error still propagates.
                Dim name = COMObject.RefersToRange
                Return GetChildObject(Of Range)(name)
            Catch ex As COMException
                ' Returns an error if the RefersToR1C1 string is not valid
                Return Nothing
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns or sets a variant value that represents this name.
    ''' </summary>
    Public Property Value As String Implements IName.Value
        Get
            ' The late-bound value is converted to String on the way out, so a value that
            ' cannot be converted throws.
            Return COMObject.Value
        End Get
        Set(value As String)
            COMObject.Value = value
        End Set
    End Property

    ''' <summary>
    ''' The value True if the object is visible, False if the object is not visible. The default value is True.
    ''' </summary>
    Public ReadOnly Property Visible As Boolean Implements IName.Visible
        Get
            ' Late-bound member lookup ignores case, so this lowercase spelling still reaches
            ' Visible.
            Return COMObject.visible
        End Get
    End Property

    ''' <summary>
    ''' Creates a new Name and attaches it to a COM object
    ''' </summary>
    Public Sub New(COMName As Object)
        MyBase.New(COMName)

    End Sub

    ''' <summary>
    ''' Creates a new Name and attaches it to a COM object
    ''' </summary>
    Public Sub New(COMName As Object, parent As ExcelObject)
        MyBase.New(COMName, parent)
    End Sub

    ''' <summary>
    ''' Returns the value of the Name property.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Each call reads the name from the COM object again.
        Return Name
    End Function
End Class
