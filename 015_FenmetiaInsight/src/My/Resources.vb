Imports System.Drawing
Imports System.IO

' The add-in's resources: the ribbon XML (CustomUI.xml) and its images, embedded from My/Resources
' beside this file (a plain drawn placeholder for each image, as the product's art is not in the
' repository). The module sits in Fenmetia.Insight.My, where the add-in's files (all in Namespace
' Fenmetia.Insight) find My.Resources: the referenced parts 002 and 010 declare Fenmetia.Insight.My
' too, which hides the project's global My namespace from these files.
Namespace Fenmetia.Insight.My.Resources

    Friend Module Resources

        ''' <summary>
        ''' Manifest resource names are this prefix, the file name and its extension, so the image
        ''' "shield" is read from "FenmetiaInsight.Resources.shield.png"; the lookup is
        ''' case-sensitive.
        ''' </summary>
        Private Const Prefix As String = "FenmetiaInsight.Resources."
        ''' <summary>
        ''' Holds each image after its first load, keyed by the name passed to GetImage. Every later
        ''' call returns the same Bitmap instance, so a caller that disposes it breaks every other
        ''' user of that image.
        ''' </summary>
        Private ReadOnly _images As New Dictionary(Of String, Bitmap)

        ''' <summary>
        ''' Loads an image once and then serves it from the cache. The lock lets calls from
        ''' different threads share the dictionary, and it also keeps two threads from loading the
        ''' same image twice.
        ''' </summary>
        Private Function GetImage(name As String) As Bitmap
            SyncLock _images
                Dim image As Bitmap = Nothing
                If Not _images.TryGetValue(name, image) Then
                    ' If no resource has this name, GetManifestResourceStream returns Nothing and
                    ' the Bitmap constructor throws. Add is never reached, so nothing is cached
                    ' and the next call tries again.
                    Using stream = GetType(Resources).Assembly.GetManifestResourceStream(Prefix & name & ".png")
                        image = New Bitmap(stream)
                    End Using
                    _images.Add(name, image)
                End If
                Return image
            End SyncLock
        End Function

        ''' <summary>The ribbon XML, with {ProductName} still to be resolved.</summary>
        Friend ReadOnly Property CustomUI As String
            Get
                ' Unlike the images, the XML is not cached: each call opens a new stream and reads
                ' it to the end. The Using block disposes the reader and its stream even though
                ' Return sits inside it.
                Using reader As New StreamReader(GetType(Resources).Assembly.GetManifestResourceStream(Prefix & "CustomUI.xml"))
                    Return reader.ReadToEnd()
                End Using
            End Get
        End Property

        ''' <summary>
        ''' Comes from the configuration rather than from an embedded resource, so the title follows
        ''' whatever ProductName returns at the time of the call.
        ''' </summary>
        Friend ReadOnly Property Excel_Task_Pane_Title As String
            Get
                Return Configuration.AppSettingshelpers.ProductName
            End Get
        End Property

        ''' <summary>
        ''' Each image property passes its own name unchanged to GetImage. Renaming a property
        ''' without renaming the embedded file, or the reverse, makes the getter throw.
        ''' </summary>
        Friend ReadOnly Property CircularGauge As Bitmap
            Get
                Return GetImage("CircularGauge")
            End Get
        End Property

        Friend ReadOnly Property DeleteDrillDown As Bitmap
            Get
                Return GetImage("DeleteDrillDown")
            End Get
        End Property

        Friend ReadOnly Property DownArrow As Bitmap
            Get
                Return GetImage("DownArrow")
            End Get
        End Property

        Friend ReadOnly Property Folder_96 As Bitmap
            Get
                Return GetImage("Folder_96")
            End Get
        End Property

        Friend ReadOnly Property FunctionWizard_96 As Bitmap
            Get
                Return GetImage("FunctionWizard_96")
            End Get
        End Property

        Friend ReadOnly Property Reserved_96 As Bitmap
            Get
                Return GetImage("Reserved_96")
            End Get
        End Property

        Friend ReadOnly Property Splash As Bitmap
            Get
                Return GetImage("Splash")
            End Get
        End Property

        Friend ReadOnly Property TableRow_96 As Bitmap
            Get
                Return GetImage("TableRow_96")
            End Get
        End Property

        Friend ReadOnly Property Table_96 As Bitmap
            Get
                Return GetImage("Table_96")
            End Get
        End Property

        Friend ReadOnly Property arrowDOWN As Bitmap
            Get
                Return GetImage("arrowDOWN")
            End Get
        End Property

        Friend ReadOnly Property help As Bitmap
            Get
                Return GetImage("help")
            End Get
        End Property

        Friend ReadOnly Property info_small As Bitmap
            Get
                Return GetImage("info_small")
            End Get
        End Property

        ''' <summary>
        ''' The lookup images at 96, 120, 144 and 192 are separate resources, each loaded and cached
        ''' on its own; none is scaled from another.
        ''' </summary>
        Friend ReadOnly Property lookup_120 As Bitmap
            Get
                Return GetImage("lookup_120")
            End Get
        End Property

        Friend ReadOnly Property lookup_144 As Bitmap
            Get
                Return GetImage("lookup_144")
            End Get
        End Property

        Friend ReadOnly Property lookup_192 As Bitmap
            Get
                Return GetImage("lookup_192")
            End Get
        End Property

        Friend ReadOnly Property lookup_96 As Bitmap
            Get
                Return GetImage("lookup_96")
            End Get
        End Property

        ''' <summary>
        ''' The four refedit images are separate files in the same way, one per suffix; the code
        ''' picks none of them by itself.
        ''' </summary>
        Friend ReadOnly Property refedit_dpi100 As Bitmap
            Get
                Return GetImage("refedit_dpi100")
            End Get
        End Property

        Friend ReadOnly Property refedit_dpi125 As Bitmap
            Get
                Return GetImage("refedit_dpi125")
            End Get
        End Property

        Friend ReadOnly Property refedit_dpi150 As Bitmap
            Get
                Return GetImage("refedit_dpi150")
            End Get
        End Property

        Friend ReadOnly Property refedit_dpi200 As Bitmap
            Get
                Return GetImage("refedit_dpi200")
            End Get
        End Property

        ''' <summary>
        ''' This property is loaded lazily like the others, so a missing "shield.png" surfaces only
        ''' when this getter is first read.
        ''' </summary>
        Friend ReadOnly Property shield As Bitmap
            Get
                Return GetImage("shield")
            End Get
        End Property

    End Module

End Namespace
