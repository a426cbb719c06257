Imports System.Drawing

' The images of 010's message boxes. They ship as PNG files embedded beside this module (a plain
' drawn placeholder for each, as the product's art is not in the repository).
Namespace Fenmetia.Insight.My.Resources

    Friend Module Resources

        Private ReadOnly _images As New Dictionary(Of String, Bitmap)

        Private Function GetImage(name As String) As Bitmap
            SyncLock _images
                Dim image As Bitmap = Nothing
                If Not _images.TryGetValue(name, image) Then
                    Using stream = GetType(Resources).Assembly.GetManifestResourceStream("Fenmetia.Insight.Resources." & name & ".png")
                        image = New Bitmap(stream)
                    End Using
                    _images.Add(name, image)
                End If
                Return image
            End SyncLock
        End Function

        Friend ReadOnly Property ErrorImage As Bitmap
            Get
                Return GetImage("ErrorImage")
            End Get
        End Property

        Friend ReadOnly Property WarningImage As Bitmap
            Get
                Return GetImage("WarningImage")
            End Get
        End Property

        Friend ReadOnly Property DownArrow As Bitmap
            Get
                Return GetImage("DownArrow")
            End Get
        End Property

        Friend ReadOnly Property UpArrow As Bitmap
            Get
                Return GetImage("UpArrow")
            End Get
        End Property

    End Module

End Namespace
