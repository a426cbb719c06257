Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Base of the wrappers of this provider. Each reaches the application over its engine's workbook
''' set; a clone is a second wrapper over the same engine object.
''' </summary>
Public MustInherit Class ExcelObject
    Implements IExcelObject

    ''' <summary>
    ''' Set once Dispose has run. The wrappers own no engine object, so nothing else is released.
    ''' </summary>
    Protected disposedValue As Boolean

    Public MustOverride ReadOnly Property Application As IApplication Implements IExcelObject.Application

    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
