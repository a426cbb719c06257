' Reads the Dream version number for a connection through MParamNumDataSource.
Imports Fenmetia.Insight.Configuration

Public Class DreamHelper
    Public Shared Function DreamVersion(ByVal connection As Connection) As Integer
        Dim ds As New MParamNumDataSource(connection)
        Return ds.GetDreamVersion
    End Function

End Class
