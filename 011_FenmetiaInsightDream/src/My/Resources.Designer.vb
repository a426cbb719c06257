Imports System.IO

' The add-in's resources: the ribbon XML Office asks for through GetCustomUI. It ships embedded
' beside this module (My/Resources/CustomUI.xml).
Namespace My.Resources

    Friend Module Resources

        Private _customUI As String

        ''' <summary>
        ''' The Dream ribbon tab: its three buttons and the callbacks of DreamRibbon they name.
        ''' </summary>
        Friend ReadOnly Property CustomUI As String
            Get
                If _customUI Is Nothing Then
                    Using stream = GetType(Resources).Assembly.GetManifestResourceStream("Fenmetia.Insight.Dream.Resources.CustomUI.xml"),
                          reader As New StreamReader(stream)
                        _customUI = reader.ReadToEnd()
                    End Using
                End If
                Return _customUI
            End Get
        End Property

    End Module

End Namespace
