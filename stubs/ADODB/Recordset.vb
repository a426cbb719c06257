' Stands in for ADODB (Microsoft ActiveX Data Objects): an in-memory recordset over rows of
' fields, with the members the Insight parts call (a fabricated, disconnected recordset that is
' filled row by row and handed to a pivot cache, which reads it from the first row to EOF).

''' <summary>
''' Rows of values over a set of fields. Fields are appended before Open; after Open, AddNew adds
''' a row and makes it current, and the fields read and write the current row.
''' </summary>
Public Class Recordset

    Private ReadOnly _fields As Fields
    Private ReadOnly _rows As New List(Of Object())
    Private _isOpen As Boolean

    Public Sub New()
        _fields = New Fields(Me)
    End Sub

    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Public Property CursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly
    Public Property LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly

    Public ReadOnly Property Fields As Fields
        Get
            Return _fields
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            Return _rows.Count
        End Get
    End Property

    Friend ReadOnly Property IsOpen As Boolean
        Get
            Return _isOpen
        End Get
    End Property

    ''' <summary>Index of the current row, -1 while there is none.</summary>
    Friend Property Position As Integer = -1

    Friend ReadOnly Property Rows As List(Of Object())
        Get
            Return _rows
        End Get
    End Property

    ''' <summary>
    ''' Opens the recordset. Without a source and connection it is a fabricated recordset over the
    ''' appended fields.
    ''' </summary>
    Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing,
                    Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified,
                    Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified,
                    Optional Options As Integer = -1)
        If _isOpen Then Throw New InvalidOperationException("The recordset is already open.")
        If Source IsNot Nothing OrElse ActiveConnection IsNot Nothing Then
            Throw New NotSupportedException("Only fabricated recordsets are supported.")
        End If
        If _fields.Count = 0 Then Throw New InvalidOperationException("A fabricated recordset needs fields.")
        If CursorType <> CursorTypeEnum.adOpenUnspecified Then Me.CursorType = CursorType
        If LockType <> LockTypeEnum.adLockUnspecified Then Me.LockType = LockType
        _isOpen = True
    End Sub

    ''' <summary>
    ''' Adds an empty row at the end and makes it the current row.
    ''' </summary>
    Public Sub AddNew()
        If Not _isOpen Then Throw New InvalidOperationException("The recordset is not open.")
        If LockType = LockTypeEnum.adLockReadOnly Then Throw New InvalidOperationException("The recordset is read-only.")
        Dim row(_fields.Count - 1) As Object
        For i = 0 To row.Length - 1
            row(i) = DBNull.Value
        Next
        _rows.Add(row)
        Position = _rows.Count - 1
    End Sub

    ''' <summary>True when the current position is after the last row (or there are none).</summary>
    Public ReadOnly Property EOF As Boolean
        Get
            Return Position >= _rows.Count OrElse _rows.Count = 0
        End Get
    End Property

    ''' <summary>True when the current position is before the first row (or there are none).</summary>
    Public ReadOnly Property BOF As Boolean
        Get
            Return Position < 0 OrElse _rows.Count = 0
        End Get
    End Property

    Public Sub MoveFirst()
        If Not _isOpen Then Throw New InvalidOperationException("The recordset is not open.")
        Position = 0
    End Sub

    Public Sub MoveNext()
        If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True.")
        Position += 1
    End Sub

End Class

''' <summary>
''' The class ADODB's interop gives for creating a recordset.
''' </summary>
Public Class RecordsetClass
    Inherits Recordset
End Class
