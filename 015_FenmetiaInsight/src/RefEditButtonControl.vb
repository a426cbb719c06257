Imports System.ComponentModel

Namespace Fenmetia.Insight
Public Class RefEditButtonControl
    Inherits Button

    Const DEFAULT_HEIGHT As Integer = 21

    Private _cachedImage As Bitmap
    Private _cachedImageDpi As Integer = -1

    Public Sub New()
        MyBase.New()

        ' This call is required by the component designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    <DefaultValue(False)>
    Public Overrides Property AutoSize As Boolean
        Get
            Return MyBase.AutoSize
        End Get
        Set(value As Boolean)
            MyBase.AutoSize = value
        End Set
    End Property


    ''' <summary>
    ''' Text always reads empty and every assigned value is discarded, so the button shows only its
    ''' image.
    ''' </summary>
    <DefaultValue("")>
    Public Overrides Property Text As String
        Get
            Return ""
        End Get
        Set(value As String)
            MyBase.Text = ""
        End Set
    End Property

    ''' <summary>
    ''' The stored image is never returned; each read picks a bitmap from the current DPI. Values 97
    ''' to 119 match no branch and keep the 100% bitmap.
    ''' </summary>
    Public Overrides Property BackgroundImage As Image
        Get
            ' The image is a square whose physical width is determined by the screen scale of the system
            ' in which the control is painted. DpiX = DpiY, so we only need to test the scale against one of these.
            ' In order to get sharp images, various resolutions are embedded, so choose the bitmap by Dpi.

            Dim imageBitmap As Bitmap = Nothing
            Dim dpiY As Integer

            Using g As Graphics = CreateGraphics()

                dpiY = CInt(Math.Round(g.DpiY))

                If dpiY = _cachedImageDpi AndAlso _cachedImage IsNot Nothing Then
                    Return _cachedImage
                End If

                If dpiY <= 96 Then
                    imageBitmap = My.Resources.refedit_dpi100
                ElseIf dpiY >= 120 AndAlso dpiY <= 143 Then
                    imageBitmap = My.Resources.refedit_dpi125
                ElseIf dpiY >= 144 AndAlso dpiY <= 191 Then
                    imageBitmap = My.Resources.refedit_dpi150
                ElseIf dpiY >= 192 Then
                    imageBitmap = My.Resources.refedit_dpi200
                End If

            End Using

            If imageBitmap Is Nothing Then
                imageBitmap = My.Resources.refedit_dpi100
            End If

            _cachedImage = imageBitmap
            _cachedImageDpi = dpiY

            Return imageBitmap

        End Get
        Set(value As Image)
            MyBase.BackgroundImage = value
        End Set
    End Property

    ''' <summary>
    ''' Always reports Center, whatever was assigned.
    ''' </summary>
    Public Overrides Property BackgroundImageLayout As ImageLayout
        Get
            Return ImageLayout.Center
        End Get
        Set(value As ImageLayout)
            MyBase.BackgroundImageLayout = value
        End Set
    End Property

    Protected Overrides Sub OnCreateControl()

        MyBase.OnCreateControl()

        Dim dx As Integer = DEFAULT_HEIGHT

        Using g As Graphics = CreateGraphics()
            If g.DpiX > 96 Then
                ' Scales the 21-pixel default with integer division, e.g. 144 DPI gives 144 * 21 \
                ' 96 = 31; 192 DPI gives 42, plus 3 = 45.
                dx = CInt(Math.Round(g.DpiX)) * DEFAULT_HEIGHT \ 96
                If g.DpiX >= 192 Then
                    dx += 3 ' for large displays fudge...
                End If
            End If
        End Using

        Size = New Size(dx, dx)

    End Sub

    Protected Overrides Sub OnPaint(pe As PaintEventArgs)

        MyBase.OnPaint(pe)

    End Sub

End Class
End Namespace
