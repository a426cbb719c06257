Imports System.Collections.Generic

''' <summary>
''' Owns its values: disposing the dictionary disposes every child wrapper, then empties it.
''' </summary>
Public Class DisposableDictionary
    Inherits Dictionary(Of String, ExcelObject)
    Implements IDisposable

    ''' <summary>
    ''' Returns the added value so a new child can be stored and used in one expression; a
    ''' duplicate key still throws.
    ''' </summary>
    Public Overloads Function Add(ByVal key As String, ByVal value As ExcelObject) As ExcelObject
        MyBase.Add(key, value)
        Return value
    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                For Each child In Values
                    child.Dispose()
                Next
                Me.Clear()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    Private disposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
