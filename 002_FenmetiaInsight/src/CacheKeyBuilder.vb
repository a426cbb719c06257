' Serializes a sequence of values into an in-memory binary stream and reduces it to a SHA-1 digest
' that serves as a compact cache key. Callers append values in order, either typed or as objects.
' Objects are dispatched by runtime type and flattened if enumerable. The caller then reads
' ToByteArray or its Base64 ToString form. The same values in the same order give the same digest,
' and a different order gives a different one.
Option Strict On

Imports System.IO
Imports System.Security.Cryptography

Public Class CacheKeyBuilder
    Implements IDisposable

    Private _caseInsensitive As Boolean
    Private _outputStream As MemoryStream
    Private _outputWriter As BinaryWriter

    Public Sub New(caseInsensitive As Boolean)
        _caseInsensitive = caseInsensitive
    End Sub

    Public Sub New(caseInsensitive As Boolean, values As IEnumerable(Of Object))
        Me.New(caseInsensitive)
        ' Passing the collection as Object sends it through the runtime-type dispatch, which
        ' appends each item in turn.
        Me.Append(CObj(values))
    End Sub

    ''' <summary>
    ''' Creates the stream and writer on first use. ToByteArray and ToString test the stream field
    ''' to tell whether anything was ever written, and return an empty array or empty string if not.
    ''' </summary>
    Protected ReadOnly Property OutputWriter() As BinaryWriter
        Get
            If _outputWriter Is Nothing Then
                _outputStream = New MemoryStream(20)
                _outputWriter = New BinaryWriter(_outputStream)
            End If
            Return _outputWriter
        End Get
    End Property

    Public Sub Append(value As Object)
        If value Is Nothing Then
            Return
        End If

        ' Dispatch is on the exact runtime type, so a derived type or an enum matches no branch
        ' and falls through to the enumerable or hash-code case.
        Dim valueType = value.GetType()
        If valueType = GetType(Boolean) Then
            Me.Append(CBool(value))
        ElseIf valueType = GetType(Byte) Then
            Me.Append(CByte(value))
        ElseIf valueType = GetType(Byte()) Then
            Me.Append(CType(value, Byte()))
        ElseIf valueType = GetType(Char) Then
            Me.Append(CChar(value))
        ElseIf valueType = GetType(DateTime) Then
            Me.Append(CDate(value))
        ElseIf valueType = GetType(Decimal) Then
            Me.Append(CDec(value))
        ElseIf valueType = GetType(Double) Then
            Me.Append(CDbl(value))
        ElseIf valueType = GetType(Integer) Then
            Me.Append(CInt(value))
        ElseIf valueType = GetType(Long) Then
            Me.Append(CLng(value))
        ElseIf valueType = GetType(Short) Then
            Me.Append(CShort(value))
        ElseIf valueType = GetType(Single) Then
            Me.Append(CSng(value))
        ElseIf valueType = GetType(String) Then
            Me.Append(CStr(value))
        ElseIf valueType = GetType(UInteger) Then
            Me.Append(CUInt(value))
        ElseIf valueType = GetType(ULong) Then
            Me.Append(CULng(value))
        ElseIf valueType = GetType(UShort) Then
            Me.Append(CUShort(value))
        ElseIf valueType = GetType(DBNull) OrElse valueType = GetType(System.Reflection.Missing) Then
            Me.Append(value.GetType().FullName)
        Else
            ' Nested enumerables are flattened recursively. String is matched above, so it is not
            ' split into characters.
            Dim enumerable = TryCast(value, System.Collections.IEnumerable)
            If enumerable IsNot Nothing Then
                For Each item As Object In enumerable
                    Me.Append(item)
                Next
            Else
                ' Other objects contribute only their hash code, so two instances with equal hash
                ' codes produce the same bytes.
                Me.Append(value.GetHashCode())
            End If
        End If
    End Sub

    Public Sub Append(value As Boolean)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As Byte)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As Byte())
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As Char)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As DateTime)
        ' Only Ticks are written, so two DateTimes that differ only in Kind give the same key.
        OutputWriter.Write(value.Ticks)
    End Sub

    Public Sub Append(value As Decimal)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As Double)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As Integer)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As Long)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As Short)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As Single)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As String)
        If value Is Nothing Then Exit Sub

        ' BinaryWriter length-prefixes strings, so "ab" then "c" gives different bytes from "a"
        ' then "bc". Case-insensitive mode upper-cases with the current culture before writing.
        If _caseInsensitive Then
            OutputWriter.Write(value.ToUpper())
        Else
            OutputWriter.Write(value)
        End If
    End Sub

    Public Sub Append(value As UInteger)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As ULong)
        OutputWriter.Write(value)
    End Sub

    Public Sub Append(value As UShort)
        OutputWriter.Write(value)
    End Sub

    Public Function ToByteArray() As Byte()
        If _outputStream IsNot Nothing Then
            Using hash = SHA1.Create()
                _outputStream.Flush()
                ' Writing leaves the position at the end, and ComputeHash reads from the current
                ' position, so the stream must be rewound. Hashing reads to the end again, so
                ' later Appends still land after the existing data.
                _outputStream.Position = 0
                Return hash.ComputeHash(_outputStream)
            End Using
        Else
            Return New Byte() {}
        End If
    End Function

    Public Overrides Function ToString() As String
        If _outputStream IsNot Nothing Then
            ' The SHA-1 digest is 20 bytes, which gives a 28-character Base64 string.
            Return Convert.ToBase64String(ToByteArray())
        Else
            Return String.Empty
        End If
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the writer is released and cleared, and repeated calls are ignored once
        ' disposedValue is set.
        If Not Me.disposedValue Then
            If disposing Then
                If _outputWriter IsNot Nothing Then
                    _outputWriter.Dispose()
                    _outputWriter = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
