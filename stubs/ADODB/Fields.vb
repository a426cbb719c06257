' Stands in for ADODB (Microsoft ActiveX Data Objects): the fields of a recordset and their
' values on the current row.

''' <summary>
''' The fields of a recordset, by position (from 0) or name.
''' </summary>
Public Class Fields
    Implements IEnumerable

    Private ReadOnly _recordset As Recordset
    Private ReadOnly _items As New List(Of Field)

    Friend Sub New(recordset As Recordset)
        _recordset = recordset
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Object) As Field
        Get
            If TypeOf index Is String Then
                Dim found = _items.Find(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                ' An unknown name throws ArgumentException in this stub, where ADO raises its
                ' item-not-found error.
                If found Is Nothing Then Throw New ArgumentException("No field named " & CStr(index) & ".")
                Return found
            End If
            Return _items(CInt(index))
        End Get
    End Property

    ''' <summary>
    ''' Adds a field; only before the recordset is opened.
    ''' </summary>
    Public Sub Append(Name As String, Type As DataTypeEnum, Optional DefinedSize As Integer = 0,
                      Optional Attrib As FieldAttributeEnum = FieldAttributeEnum.adFldUnspecified,
                      Optional FieldValue As Object = Nothing)
        If _recordset.IsOpen Then Throw New InvalidOperationException("Fields cannot be appended to an open recordset.")
        _items.Add(New Field(_recordset, _items.Count, Name, Type, DefinedSize, Attrib))
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _items.GetEnumerator()
    End Function

End Class

''' <summary>
''' One field; its Value is the value on the recordset's current row.
''' </summary>
Public Class Field

    Private ReadOnly _recordset As Recordset
    Private ReadOnly _ordinal As Integer

    Friend Sub New(recordset As Recordset, ordinal As Integer, name As String, type As DataTypeEnum, definedSize As Integer, attributes As FieldAttributeEnum)
        _recordset = recordset
        _ordinal = ordinal
        Me.Name = name
        Me.Type = type
        Me.DefinedSize = definedSize
        Me.Attributes = attributes
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Type As DataTypeEnum
    Public ReadOnly Property DefinedSize As Integer
    Public ReadOnly Property Attributes As FieldAttributeEnum

    Public Property Value As Object
        Get
            Return CurrentRow()(_ordinal)
        End Get
        Set(value As Object)
            If value Is Nothing OrElse value Is DBNull.Value Then
                If (Attributes And FieldAttributeEnum.adFldIsNullable) = 0 Then
                    Throw New InvalidOperationException("Field " & Name & " does not take null values.")
                End If
                value = DBNull.Value
            End If
            ' This stub stores the value as given, with no conversion to Type and no DefinedSize
            ' check, which ADO makes.
            CurrentRow()(_ordinal) = value
        End Set
    End Property

    Private Function CurrentRow() As Object()
        ' With no current record this stub throws InvalidOperationException, where ADO raises its
        ' BOF or EOF error.
        If _recordset.Position < 0 OrElse _recordset.Position >= _recordset.Rows.Count Then
            Throw New InvalidOperationException("There is no current record.")
        End If
        Return _recordset.Rows(_recordset.Position)
    End Function

End Class
