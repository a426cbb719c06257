' Overlays an owner-drawn native "BUTTON" child window near the bottom-right corner of a given
' window and paints it with bitmaps rendered from a hidden WinForms Button. PaintLookupButton
' creates the native window on first use, placing it according to DPI, the Excel version, the
' theme state and the window width, and installs a mouse hook on the current thread. The hook
' tracks whether the pointer is over the button and repaints it on each change. Four images
' (pushed, disabled, hover and normal) are each rendered once when first needed and then reused.
' Clicked is set by the caller and selects the pushed image. Dispose releases the images, the
' hidden Button, the hook and the native window.
Imports System.Drawing.Imaging
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Friend NotInheritable Class WinAPILookupButton
    Implements System.IDisposable

    ''' <summary>
    ''' Button size is an absolute part plus a part scaled by DPI. At 96 DPI with Excel below
    ''' version 15 this gives 2 + 78 = 80 pixels wide and 1 + 22 = 23 pixels high.
    ''' </summary>
    Private Const absoluteButtonHeight = 1.0
    Private Const absoluteButtonWidth = 2.0
    Private Const scalableButtonWidth = 78.0
    Private Const scalableButtonHeight = 22.0

    ''' <summary>
    ''' The owner-draw style stops the system from painting the button face;
    ''' PaintLookupButtonInternal draws it instead.
    ''' </summary>
    Private Const BS_OWNERDRAW As Integer = &HB

    Private _lookupButton As Button
    Private _lookupButtonHWnd As IntPtr
    ''' <summary>
    ''' Passed to CreateWindowEx as the identifier of the child window.
    ''' </summary>
    Private _lookupButtonId As New IntPtr(&H8801)
    Private _lookupButtonClicked As Boolean
    Private _lookupButtonHasFocus As Boolean
    Private _lookupButtonImage As Image
    Private _disabledLookupButtonImage As Image
    Private _highlightedLookupButtonImage As Image
    Private _pushedButtonImage As Image
    Private _mouseHookHwnd As IntPtr
    ''' <summary>
    ''' Held in a field so the delegate stays reachable for as long as the native hook points at it;
    ''' a delegate created only for the call could be collected while the hook is still installed.
    ''' </summary>
    Private MOUSEPROCHookProcDelegate As New WinAPI.HookProcDelegate(AddressOf MOUSEProc)
    Private _windowHwnd As IntPtr

    Public Sub New(ByVal hwnd As IntPtr)
        _windowHwnd = hwnd
    End Sub

#Region "Events"

    ''' <summary>
    ''' Visible gates only PaintLookupButton; setting it to False does not hide or destroy a window
    ''' that already exists.
    ''' </summary>
    Public Property Visible As Boolean = True

    ''' <summary>
    ''' Forwards to the hidden Button, so the first access creates that Button. A change takes
    ''' effect only at the next paint, and only if an image for the new state gets rendered.
    ''' </summary>
    Public Property Enabled As Boolean
        Get
            Return LookupButton.Enabled
        End Get
        Set(value As Boolean)
            LookupButton.Enabled = value
        End Set
    End Property


    ''' <summary>
    ''' Clicked is read only when painting and when rendering an image; setting it does not trigger
    ''' a repaint by itself.
    ''' </summary>
    Public Property Clicked As Boolean
        Get
            Return _lookupButtonClicked
        End Get
        Set(value As Boolean)
            _lookupButtonClicked = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Zero before the first paint and after DestroyLookupWindow.
    ''' </summary>
    Public ReadOnly Property Hwnd As IntPtr
        Get
            Return _lookupButtonHWnd
        End Get
    End Property

    Public ReadOnly Property WindowHwnd As IntPtr
        Get
            Return _windowHwnd
        End Get
    End Property

    Public ReadOnly Property LookupButtonId As IntPtr
        Get
            Return _lookupButtonId
        End Get
    End Property

    ''' <summary>
    ''' The Button is built lazily and never shown; it serves only as a template that GetButtonImage
    ''' draws into a bitmap.
    ''' </summary>
    Private ReadOnly Property LookupButton As Button
        Get
            If _lookupButton Is Nothing Then

                Dim buttonSize As Size = GetLookupButtonSize()

                ' This is the DPI equivalent of the button height relative to a 23-pixel base. For
                ' example, a height of 38 gives 96 * 38 / 23 ≈ 158.6, which selects the 144 icon.
                Dim scaledWidth As Double = 96 * buttonSize.Height / 23

                _lookupButton = New Button
                _lookupButton.Text = ResourceHelper.GetString("InsightStrings", "Lookup")
                _lookupButton.Height = buttonSize.Height
                _lookupButton.Width = buttonSize.Width

                If scaledWidth >= 96 * 2 Then
                    _lookupButton.Image = My.Resources.lookup_192
                ElseIf scaledWidth >= 96 * 1.5 Then
                    _lookupButton.Image = My.Resources.lookup_144
                ElseIf scaledWidth >= 96 * 1.25 Then
                    _lookupButton.Image = My.Resources.lookup_120
                Else
                    _lookupButton.Image = My.Resources.lookup_96
                End If

                _lookupButton.TextImageRelation = TextImageRelation.ImageBeforeText
                _lookupButton.Padding = New Padding(10, 0, 0, 0)
                ' A white background matters because GetButtonImage copies only non-white pixels,
                ' so this background is left out of the final image.
                _lookupButton.BackColor = System.Drawing.Color.White
            End If

            Return _lookupButton
        End Get
    End Property

    ''' <summary>
    ''' Painting with inLoop False lets any missing image for the current state be rendered first.
    ''' </summary>
    Public Sub PaintLookupButton()

        If Me.Visible Then
            EnsureLookupButton(Me.Enabled)
            PaintLookupButtonInternal(False)
        End If

    End Sub

    Private Sub CreateLookupWindow(ByVal windowPlacement As WinAPI.WINDOWPLACEMENT, ByVal lookupButtonSize As Size, ByVal distanceFromRight As Double, ByVal distanceFromBottom As Double)

        ' The window is a child of _windowHwnd, so coordinates are relative to it: x is the window
        ' width minus the button width minus distanceFromRight, and y is computed the same way
        ' from the height. Both use the restored position from normalPosition.
        _lookupButtonHWnd = WinAPI.CreateWindowEx(0&,
                            "BUTTON",
                            "Lookup Value",
                            WinAPI.WindowStyles.WS_CHILD Or WinAPI.WindowStyles.WS_VISIBLE Or CType(BS_OWNERDRAW, WinAPI.WindowStyles),
                            CInt(windowPlacement.normalPosition.Right - windowPlacement.normalPosition.Left - lookupButtonSize.Width - distanceFromRight),
                            CInt(windowPlacement.normalPosition.Bottom - windowPlacement.normalPosition.Top - lookupButtonSize.Height - distanceFromBottom),
                            lookupButtonSize.Width,
                            lookupButtonSize.Height,
                            _windowHwnd,
                            _lookupButtonId,
                            New IntPtr(WinAPI.GetCurrentThreadId),
                            IntPtr.Zero)

    End Sub

    Public Sub DestroyLookupWindow()
        ' Resetting the handle lets EnsureLookupButton create a new window at the next paint. The
        ' mouse hook is left installed here.
        WinAPI.DestroyWindow(_lookupButtonHWnd)
        _lookupButtonHWnd = IntPtr.Zero
    End Sub

    Private Sub EnsureLookupButton(ByVal enableLookupButton As Boolean)

        If _lookupButtonHWnd = System.IntPtr.Zero Then

            ' These are base metrics at 96 DPI; Excel version 16 and later adds 7 to the height, 3
            ' to the bottom margin and 7 to the width.
            Dim lookupButtonTextWidth = 0

            Dim lookupButtonHeight = 23
            Dim lookupButtonBottomMargin = 13

            Dim lookupButtonWidth = 175

            If ExcelHelpers.GetExcelVersion(ExcelProviders.Application) >= 16 Then
                lookupButtonHeight += 7
                lookupButtonBottomMargin += 3
                lookupButtonWidth += 7
            End If

            Dim g = System.Drawing.Graphics.FromHwnd(_windowHwnd)

            Dim yScale As Double = (g.DpiY / 96.0F)
            ' At 96 DPI with version 16 this is 16 + 30 * 1 = 46 pixels, and distanceFromRight is
            ' 0 + 182 * 1 = 182.
            Dim distanceFromBottom = lookupButtonBottomMargin + lookupButtonHeight * yScale     'distance from the bottom of the worksheet window
            Dim xScale As Double = (g.DpiX / 96.0F)
            Dim distanceFromRight = lookupButtonTextWidth + lookupButtonWidth * xScale       'distance from the right of the worksheet window
            g.Dispose()

            'scale for Segoe UI font
            If xScale > 1 Then
                ' At a scale of 1.125, Min(0.125, 0.1875) adds 0.125 * width. At 1.375 the factor
                ' is 0.375 * 0.125 * 2 ≈ 0.094. From 1.5 upward this adjustment adds nothing.
                If xScale < 1.25 Then   'between 100 and 125%
                    distanceFromRight += lookupButtonWidth * Math.Min(xScale - 1, (1.5 - xScale) / 2)
                ElseIf xScale < 1.5 Then   'between 125% and 150%
                    distanceFromRight += lookupButtonWidth * (xScale - 1) * (1.5 - xScale) * 2
                End If

                ' For example, at a scale of 1.25 this adds 30 / 1.25 = 24 pixels.
                If ExcelHelpers.GetExcelVersion(ExcelProviders.Application) >= 15 Then
                    'fix error in Excel 2013 and above
                    distanceFromRight += 30 / xScale
                End If

            End If

            'scale for button height
            If yScale > 1 Then
                ' At a scale of 1.5 with version 15 or later, this adds 30 * (√1.5 − 1) ≈ 6.7
                ' pixels; older versions add 0.5 * 4 = 2 pixels.
                If ExcelHelpers.GetExcelVersion(ExcelProviders.Application) >= 15 Then
                    ' fine tuning for Excel 2013 and above
                    distanceFromBottom += lookupButtonHeight * (Math.Sqrt(yScale) - 1)
                Else
                    distanceFromBottom += (yScale - 1) * 4
                End If
            End If

            ' Without an active visual style, a smaller distance from the bottom places the button
            ' 4 pixels lower.
            If WinAPI.IsThemeActive = 0 Then
                distanceFromBottom -= 4
            End If

            Dim windowPlacement = New WinAPI.WINDOWPLACEMENT()
            WinAPI.GetWindowPlacement(_windowHwnd, windowPlacement)

            ' This adds 1/75 of the window width; for example, a 1500-pixel-wide window moves the
            ' button 20 pixels further left.
            distanceFromRight += (windowPlacement.normalPosition.Right - windowPlacement.normalPosition.Left) / 75

            ' The enabled state is set before any image is rendered, so the first image matches
            ' that state.
            Me.LookupButton.Enabled = enableLookupButton
            Dim lookupButtonSize = GetLookupButtonSize()

            CreateLookupWindow(windowPlacement, lookupButtonSize, distanceFromRight, distanceFromBottom)
            ' The hook is installed only after the window exists, because it compares handles with
            ' _lookupButtonHWnd; AttachMouseHook itself skips the call if a hook is already set.
            AttachMouseHook()
        End If

    End Sub

    ''' <summary>
    ''' With inLoop True only cached images are drawn, and if none is cached for the state nothing
    ''' is drawn. The order of the states (pushed, disabled, hover, normal) matches GetButtonImage,
    ''' so each cached image was rendered for the state of its slot.
    ''' </summary>
    Private Sub PaintLookupButtonInternal(ByVal inLoop As Boolean)

        If _lookupButtonHWnd <> System.IntPtr.Zero Then

            Using g As Graphics = Graphics.FromHwnd(_lookupButtonHWnd)

                Dim lookupButtonImage As Image

                If _lookupButtonClicked Then
                    If _pushedButtonImage Is Nothing And inLoop = False Then
                        _pushedButtonImage = GetButtonImage()
                    End If
                    lookupButtonImage = _pushedButtonImage
                ElseIf Not Me.LookupButton.Enabled Then
                    If _disabledLookupButtonImage Is Nothing And inLoop = False Then
                        _disabledLookupButtonImage = GetButtonImage()
                    End If
                    lookupButtonImage = _disabledLookupButtonImage
                ElseIf _lookupButtonHasFocus Then
                    If _highlightedLookupButtonImage Is Nothing And inLoop = False Then
                        _highlightedLookupButtonImage = GetButtonImage()
                    End If
                    lookupButtonImage = _highlightedLookupButtonImage
                Else
                    If _lookupButtonImage Is Nothing And inLoop = False Then
                        _lookupButtonImage = GetButtonImage()
                    End If
                    lookupButtonImage = _lookupButtonImage
                End If

                If lookupButtonImage IsNot Nothing Then
                    ' Locking on the image serializes drawing from different callers, and a failed
                    ' DrawImage is only traced, never thrown.
                    SyncLock lookupButtonImage
                        Try
                            g.DrawImage(lookupButtonImage, New Point(0, 0))
                        Catch ex As Exception
                            Trace.WriteLine("DrawImage Failed", "Verbose")
                        End Try
                    End SyncLock
                End If
            End Using

        End If

    End Sub

    Private Sub AttachMouseHook()
        If _mouseHookHwnd = System.IntPtr.Zero Then
            ' This is a WH_MOUSE hook limited to the current thread, so it needs no module handle.
            ' If it fails, a message box is shown and the handle stays zero.
            _mouseHookHwnd = WinAPI.SetWindowsHookEx(WinAPI.HookType.WH_MOUSE, MOUSEPROCHookProcDelegate, IntPtr.Zero, WinAPI.GetCurrentThreadId)
            If _mouseHookHwnd = IntPtr.Zero Then
                MsgBox("MOUSEPROCHook Failed")
            End If
        End If

    End Sub

    Private Sub RemoveMouseHook()

        ' The handle is cleared only if unhooking succeeds.
        If WinAPI.UnhookWindowsHookEx(_mouseHookHwnd) Then
            _mouseHookHwnd = System.IntPtr.Zero
            Trace.WriteLine("Mouse Hook Removed", "Verbose")
        End If

    End Sub

    ''' <summary>
    ''' Negative codes must be passed on without processing. Otherwise the window under the pointer
    ''' is compared with the button, and a repaint happens only when the hover state flips. Every
    ''' path calls CallNextHookEx, so other hooks still see the message.
    ''' </summary>
    Private Function MOUSEProc(ByVal code As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

        Dim mouseEvent = New WinAPI.MouseHookStruct()

        If code < 0 Then
            Return WinAPI.CallNextHookEx(IntPtr.Zero, code, wParam, lParam)
        Else
            mouseEvent = DirectCast(Runtime.InteropServices.Marshal.PtrToStructure(lParam, mouseEvent.GetType), WinAPI.MouseHookStruct)

            If mouseEvent.hwnd = _lookupButtonHWnd.ToInt32 AndAlso _lookupButtonHasFocus = False Then
                _lookupButtonHasFocus = True
                PaintLookupButtonInternal(False)
            ElseIf Not mouseEvent.hwnd = _lookupButtonHWnd.ToInt32 AndAlso _lookupButtonHasFocus = True Then
                _lookupButtonHasFocus = False
                PaintLookupButtonInternal(False)
            End If

            Return WinAPI.CallNextHookEx(IntPtr.Zero, code, wParam, lParam)
        End If

    End Function

    ''' <summary>
    ''' At 96 DPI with version 15 or later, yScale becomes 1 + 0.1 + 0 = 1.1, giving a 25 × 80
    ''' button. At 144 DPI, yScale becomes 1.5 + 0.15 + 0.05 = 1.7, so the height is CInt(38.4) =
    ''' 38; xScale becomes 1.5 + 0.25 / 2 = 1.625, so the width is CInt(128.75) = 129.
    ''' </summary>
    Private Function GetLookupButtonSize() As Size

        Dim g = System.Drawing.Graphics.FromHwnd(_windowHwnd)

        Dim yScale As Double = (g.DpiY / 96.0F)

        Dim excelVersion As Double = ExcelHelpers.GetExcelVersion(ExcelProviders.Application)
        If excelVersion >= 15 Then
            'size the button for line spacing in Excel 2013 and above
            yScale += yScale / 10 + (yScale - 1) / 10
        End If

        Dim xScale As Double = (g.DpiX / 96.0F)
        g.Dispose()

        If xScale > 1 AndAlso excelVersion >= 15 Then
            xScale += Math.Min(xScale - 1, 0.25) / 2
        End If

        Return New Size(CInt(absoluteButtonWidth + scalableButtonWidth * xScale), CInt(absoluteButtonHeight + scalableButtonHeight * yScale))

    End Function

    ''' <summary>
    ''' The method draws a themed button face for the current state, renders the hidden Button's
    ''' text and icon to a bitmap, and copies onto the face only the pixels that are darker than
    ''' white in every channel. The white Button background is thereby dropped. The loops start at
    ''' 1, so the first row and column keep the themed frame.
    ''' </summary>
    Private Function GetButtonImage() As Image

        Dim lookupButtonSize As Size = GetLookupButtonSize()

        Dim buttonCanvas = New Bitmap(lookupButtonSize.Width, lookupButtonSize.Height)
        Dim g = Graphics.FromImage(buttonCanvas)

        Dim state As System.Windows.Forms.VisualStyles.PushButtonState
        If _lookupButtonClicked Then
            state = System.Windows.Forms.VisualStyles.PushButtonState.Pressed
        ElseIf Not Me.LookupButton.Enabled Then
            state = System.Windows.Forms.VisualStyles.PushButtonState.Disabled
        ElseIf _lookupButtonHasFocus Then
            state = System.Windows.Forms.VisualStyles.PushButtonState.Hot
        Else
            state = System.Windows.Forms.VisualStyles.PushButtonState.Normal
        End If

        ButtonRenderer.DrawButton(g, New Rectangle(0, 0, Me.LookupButton.Width, Me.LookupButton.Height), state)
        g.Dispose()

        Dim bmTemp = New Bitmap(Me.LookupButton.Width, Me.LookupButton.Height)
        Me.LookupButton.DrawToBitmap(bmTemp, New Rectangle(0, 0, Me.LookupButton.Width, Me.LookupButton.Height))

        ' Rescaling is needed only when the computed size differs from the hidden Button's size,
        ' for example after the DPI has changed since that Button was created.
        If lookupButtonSize.Width <> Me.LookupButton.Width Or lookupButtonSize.Height <> Me.LookupButton.Height Then
            Dim bmOriginal = bmTemp
            bmTemp = New Bitmap(bmOriginal, lookupButtonSize)
            bmOriginal.Dispose()
        End If

        For x = 1 To lookupButtonSize.Width - 1
            For y = 1 To lookupButtonSize.Height - 1
                Dim pixColor = bmTemp.GetPixel(x, y)
                If pixColor.R < System.Drawing.Color.White.R And pixColor.G < System.Drawing.Color.White.G And pixColor.B < System.Drawing.Color.White.B Then buttonCanvas.SetPixel(x, y, pixColor)
            Next
        Next

        bmTemp.Dispose()
        Return buttonCanvas
    End Function

    Private disposedValue As Boolean
    ''' <summary>
    ''' The images and the hidden Button are released only when disposing is True; the hook and the
    ''' native window are released on every first call.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)

        If Not Me.disposedValue Then
            If disposing Then

                If _lookupButtonImage IsNot Nothing Then
                    _lookupButtonImage.Dispose()
                End If

                If _disabledLookupButtonImage IsNot Nothing Then
                    _disabledLookupButtonImage.Dispose()
                End If

                If _highlightedLookupButtonImage IsNot Nothing Then
                    _highlightedLookupButtonImage.Dispose()
                End If

                If _pushedButtonImage IsNot Nothing Then
                    _pushedButtonImage.Dispose()
                End If

                If _lookupButton IsNot Nothing Then
                    _lookupButton.Dispose()
                End If

            End If

            Me.RemoveMouseHook()
            Me.DestroyLookupWindow()

        End If
        Me.disposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime that finalization is no longer needed for this object.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
End Namespace
