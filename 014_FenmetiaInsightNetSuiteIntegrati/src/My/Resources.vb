Imports System.Drawing
Imports System.IO
Imports System.Resources

' The ribbon's resources: its XML (CustomUI.xml), the images of the journal mapping screen and the
' message texts (Messages.resx), embedded from My/Resources beside this file. The images are plain
' drawn placeholders, as the product's art is not in the repository.
Namespace My.Resources

    ''' <summary>
    ''' Images are loaded once by name and cached, while the ribbon XML is read again on each
    ''' access.
    ''' </summary>
    Friend Module Resources

        ''' <summary>
        ''' Resource names are this prefix plus the file name; for example, Folder_96 is read from
        ''' the resource Prefix &amp; "Folder_96.png".
        ''' </summary>
        Private Const Prefix As String = "Fenmetia.Insight.NetSuite.Integration.Resources."
        ''' <summary>
        ''' Holds each decoded image by name so that later reads return the same Bitmap instead of
        ''' decoding the stream again; the module never removes or disposes them.
        ''' </summary>
        Private ReadOnly _images As New Dictionary(Of String, Bitmap)

        Private Function GetImage(name As String) As Bitmap
            ' The lock makes the lookup and the insert one step, so two threads asking for the
            ' same image cannot both decode it and then both Add it (Dictionary.Add throws on a
            ' duplicate key).
            SyncLock _images
                Dim image As Bitmap = Nothing
                If Not _images.TryGetValue(name, image) Then
                    ' When no resource has this name, the stream is Nothing and building the
                    ' Bitmap fails; nothing is cached then, so the next call tries again.
                    Using stream = GetType(Resources).Assembly.GetManifestResourceStream(Prefix & name & ".png")
                        image = New Bitmap(stream)
                    End Using
                    _images.Add(name, image)
                End If
                ' Callers all get the one shared instance, so a change to it is seen by every
                ' later reader of the same property.
                Return image
            End SyncLock
        End Function

        ''' <summary>The ribbon XML, with {ProductName} still to be resolved.</summary>
        Friend ReadOnly Property CustomUI As String
            Get
                ' Read afresh from the embedded stream on every access; unlike the images, the
                ' text is not cached.
                Using reader As New StreamReader(GetType(Resources).Assembly.GetManifestResourceStream(Prefix & "CustomUI.xml"))
                    Return reader.ReadToEnd()
                End Using
            End Get
        End Property

        ''' <summary>
        ''' Each image property goes through GetImage: the first read loads the .png of the same
        ''' name, and later reads return the cached Bitmap.
        ''' </summary>
        Friend ReadOnly Property Folder_96 As Bitmap
            Get
                Return GetImage("Folder_96")
            End Get
        End Property

        Friend ReadOnly Property Document_96 As Bitmap
            Get
                Return GetImage("Document_96")
            End Get
        End Property

        Friend ReadOnly Property TableWithBorder_96 As Bitmap
            Get
                Return GetImage("TableWithBorder_96")
            End Get
        End Property

        Friend ReadOnly Property Pivot_96 As Bitmap
            Get
                Return GetImage("Pivot_96")
            End Get
        End Property

        Friend ReadOnly Property Error_96 As Bitmap
            Get
                Return GetImage("Error_96")
            End Get
        End Property

        Friend ReadOnly Property DownArrow As Bitmap
            Get
                Return GetImage("DownArrow")
            End Get
        End Property

    End Module

    ''' <summary>The message texts of the ribbon's screens (Messages.resx).</summary>
    Friend Module Messages

        ''' <summary>
        ''' Finds Messages.resx by its base name in this assembly; strings resolve for the current
        ''' UI culture and fall back to the neutral resources.
        ''' </summary>
        Private ReadOnly _resourceManager As New ResourceManager("Fenmetia.Insight.NetSuite.Integration.Messages", GetType(Messages).Assembly)

        Private Function GetString(name As String) As String
            ' ResourceManager returns Nothing for a name with no entry instead of throwing, so a
            ' missing key reaches the caller as Nothing.
            Return _resourceManager.GetString(name)
        End Function

        ''' <summary>
        ''' Each message property reads the text stored under the key that matches its own name.
        ''' </summary>
        Friend ReadOnly Property Budget_Upload As String
            Get
                Return GetString("Budget_Upload")
            End Get
        End Property

        Friend ReadOnly Property Budget_Upload_Failed As String
            Get
                Return GetString("Budget_Upload_Failed")
            End Get
        End Property

        Friend ReadOnly Property Budget_Upload_Ranges As String
            Get
                Return GetString("Budget_Upload_Ranges")
            End Get
        End Property

        Friend ReadOnly Property Budget_Upload_Ranges_MultiSheet As String
            Get
                Return GetString("Budget_Upload_Ranges_MultiSheet")
            End Get
        End Property

        Friend ReadOnly Property Budget_Upload_Settings_Not_Correct As String
            Get
                Return GetString("Budget_Upload_Settings_Not_Correct")
            End Get
        End Property

        Friend ReadOnly Property Cancelling As String
            Get
                Return GetString("Cancelling")
            End Get
        End Property

        Friend ReadOnly Property Connecting_To_Netsuite As String
            Get
                Return GetString("Connecting_To_Netsuite")
            End Get
        End Property

        Friend ReadOnly Property Generating_Summary_Sheet As String
            Get
                Return GetString("Generating_Summary_Sheet")
            End Get
        End Property

        Friend ReadOnly Property Journal_Upload_Confirmation As String
            Get
                Return GetString("Journal_Upload_Confirmation")
            End Get
        End Property

        Friend ReadOnly Property Select_A_Range As String
            Get
                Return GetString("Select_A_Range")
            End Get
        End Property

    End Module

End Namespace
