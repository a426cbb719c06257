Namespace Fenmetia.Insight
<System.ObsoleteAttribute()> _
Friend Class ExcelLateBoundInstances
    Implements IDisposable

    Private Shared _excelApplication As Microsoft.Office.Interop.Excel.Application


    Friend Shared ReadOnly Property ExcelApplication() As Microsoft.Office.Interop.Excel.Application
        Get
            If _excelApplication Is Nothing Then
                ' Created lazily on first access. The field is Shared, so every instance of this
                ' class uses the same Application object.
                _excelApplication = New Microsoft.Office.Interop.Excel.Application
            End If

            Return _excelApplication
        End Get
    End Property


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Dispose quits Excel, releases the COM object and clears the Shared reference. That clears
        ' it for all instances, and the next ExcelApplication access creates a new one.
        If Not Me.disposedValue Then
            If disposing Then
                If Not _excelApplication Is Nothing Then
                    _excelApplication.Quit()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(_excelApplication)
                    _excelApplication = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
