' Module-level shared state: the data engine, a message-box wait handle, and application
' information.
Imports System.Threading

Namespace Fenmetia.Insight
''' <summary>
''' Provides global state information. 
''' </summary>
''' <remarks></remarks>
Public Module Globals
    Private _dataEngine As IDataEngine

    Public Property DataEngine() As IDataEngine
        Get
            ' Created lazily on the first read when none was assigned; assigning Nothing makes the
            ' next read create a fresh LocalDataEngine.
            If _dataEngine Is Nothing Then
                _dataEngine = New LocalDataEngine
            End If
            Return _dataEngine
        End Get
        Set(ByVal value As IDataEngine)
            _dataEngine = value
        End Set
    End Property

    Public Property MsgBoxEventWaitHandle() As New ManualResetEvent(True)
    Public Property ApplicationInformation As ApplicationInfo

End Module
End Namespace
