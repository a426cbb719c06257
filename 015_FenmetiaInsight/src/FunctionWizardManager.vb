' Recognises Excel's Function Arguments dialog by window handle and reads its state through UI
' Automation. Shared checks on title, modal state, window class and child-control layout decide
' whether a handle is that dialog. An instance then reads the function name, parameter labels and
' textbox texts and maps them onto the configured Function. Textbox values are stored in a sorted
' dictionary keyed by parameter index, shifted by FocusedIndex, which UpdateFocusedIndex derives
' from the focused pane handle. IsValid stores the dialog's title in a shared field, and from then
' on IsValidWindowTitle accepts only that title. Lookups are cached lazily; RefreshFunction and
' ClearVisibleElements force some of them to reload.
Imports System.Runtime.InteropServices
Imports System.Windows.Automation
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Windows

Namespace Fenmetia.Insight
Friend Class FunctionWizardManager
    ''' <summary>
    ''' HandleRef keeps this instance reachable while the raw handle is used.
    ''' </summary>
    Private _funWizIntHandle As HandleRef
    Private _functionName As String
    Private _textElementNames As IList(Of String)
    ''' <summary>
    ''' An empty list means "not loaded yet", so PaneElementHandles queries again while the count is
    ''' 0.
    ''' </summary>
    Private _paneElementHandles As List(Of Integer) = New List(Of Integer)
    Private _visibleElements As AutomationElementCollection

    Public Delegate Function EnumWindowProcess(handle As IntPtr, parameter As IntPtr) As Boolean

    ''' <summary>
    ''' This field is shared by all instances and is written only by IsValid. While it is empty, the
    ''' title check accepts any title.
    ''' </summary>
    Private Shared _ValidWindowTitle As String
    Public Shared ReadOnly Property ValidWindowTitle As String
        Get
            Return _ValidWindowTitle
        End Get
    End Property

    ''' <summary>
    ''' The first failing check returns False. Child windows are only enumerated once the title,
    ''' modal-window and class checks have passed.
    ''' </summary>
    Public Shared Function IsFunctionArgumentsBasic(hwnd As IntPtr) As Boolean

        If Not IsValidWindowTitle(hwnd) Then
            Return False
        ElseIf WindowsHelpers.IsModalWindowOpen Then
            Return False
        ElseIf Not IsValidClass(hwnd) Then
            Return False
        ElseIf Not HasCorrectControls(hwnd) Then
            Return False
        Else
            Return True
        End If


    End Function

    Private Shared Function IsValidWindowTitle(ByVal hwnd As IntPtr) As Boolean

        Dim windowTitle As String = WindowsHelpers.GetWindowTitleFromHWnd(hwnd)

        If String.IsNullOrWhiteSpace(windowTitle) Then
            Return False
        ElseIf Not String.IsNullOrWhiteSpace(ValidWindowTitle) AndAlso Not String.Equals(ValidWindowTitle, windowTitle, StringComparison.OrdinalIgnoreCase) Then
            Return False
        ElseIf String.Equals("MSO Generic Control Container", windowTitle) Then
            Return False
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(windowTitle, "\bExcel\b") Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Shared Function IsValidSize(ByVal hwnd As IntPtr) As Boolean

        Dim r As Rectangle = GetWindowSize(hwnd)
        Trace.WriteLine("Height: " & CStr(r.Height) & " Width: " & CStr(r.Width), "Verbose")
        ' Heights up to and including 350 pass.
        If r.Height > 350 Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Shared Function GetWindowSize(hwnd As IntPtr) As Rectangle
        Dim r As New Rectangle

        Dim rct As New WinAPI.RECT

        ' If GetWindowRect fails, the empty Rectangle is returned unchanged.
        If WinAPI.GetWindowRect(hwnd, rct) Then
            r.X = rct.Left
            r.Y = rct.Top
            ' The +1 counts both edges. For example, Left 10 and Right 109 give a width of 100.
            r.Width = rct.Right - rct.Left + 1
            r.Height = rct.Bottom - rct.Top + 1
        End If

        Return r

    End Function

    Private Shared Function IsValidClass(ByVal hwnd As IntPtr) As Boolean

        Dim className As String = GetClassName(hwnd)
        ' The window class must match exactly, ignoring case.
        Return String.Equals("bosa_sdm_XL9", className, StringComparison.OrdinalIgnoreCase)

    End Function

    Private Shared Function GetClassName(hwnd As IntPtr) As String

        Dim className As New System.Text.StringBuilder("", 256)

        ' GetClassName returns the number of characters copied, so 0 means failure. The empty
        ' string returned then fails every class comparison in this file.
        If WinAPI.GetClassName(hwnd, className, 256) <> 0 Then
            Return className.ToString()
        Else
            Return ""
        End If

    End Function

    Private Shared Function HasCorrectControls(hwnd As IntPtr) As Boolean

        Dim firstControlClass As String = ""
        Dim lastControlClass As String = ""

        Dim textBoxCount As Integer = 0
        Dim scrollbarcount As Integer = 0

        ' The layout check needs exactly five EDTBX windows and one Scrollbar, with EDTBX first
        ' and Scrollbar last in enumeration order. With no child windows, both classes stay "" and
        ' the check fails.
        Dim childWindows As IntPtr() = GetChildWindows(hwnd)

        For i As Integer = 0 To childWindows.Count - 1
            Dim className As String = GetClassName(childWindows(i))
            If i = 0 Then
                firstControlClass = className
            End If
            If i = childWindows.Count - 1 Then
                lastControlClass = className
            End If

            If String.Equals(className, "EDTBX", StringComparison.OrdinalIgnoreCase) Then
                textBoxCount = textBoxCount + 1
            End If

            If String.Equals(className, "Scrollbar", StringComparison.OrdinalIgnoreCase) Then
                scrollbarcount = scrollbarcount + 1
            End If
        Next

        Return (textBoxCount = 5 AndAlso scrollbarcount = 1 AndAlso String.Equals(firstControlClass, "EDTBX", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(lastControlClass, "Scrollbar", StringComparison.OrdinalIgnoreCase))


    End Function

    Public Shared Function GetChildWindows(parentHandle As IntPtr) As IntPtr()

        Dim result As New List(Of IntPtr)

        ' The GCHandle lets the native callback reach the managed list through an IntPtr. It is
        ' freed in Finally even if enumeration throws. The inline delegate only has to live for
        ' this synchronous call.
        Dim listHandle As GCHandle = GCHandle.Alloc(result)
        Try
            WinAPI.EnumChildWindows(parentHandle, New WinAPI.EnumWindowsProcDelegate(AddressOf EnumWindow), GCHandle.ToIntPtr(listHandle))
        Finally
            If listHandle.IsAllocated Then
                listHandle.Free()
            End If
        End Try
        Return result.ToArray()

    End Function

    Private Shared Function EnumWindow(ByVal handle As IntPtr,
      ByVal parameter As IntPtr) As Boolean

        Dim gchParameter As GCHandle = GCHandle.FromIntPtr(parameter)

        Dim list As List(Of IntPtr) = DirectCast(gchParameter.Target, List(Of IntPtr))

        ' This catches a handle whose target is Nothing. A target of some other type makes
        ' DirectCast throw first.
        If list Is Nothing Then
            Throw New Exception("GCHandle Target could not be cast as List(Of IntPtr)")
        End If

        list.Add(handle)
        ' Returning True tells EnumChildWindows to continue with the next window.
        Return True

    End Function

    Friend ReadOnly Property HWnd As IntPtr
        Get
            Return _funWizIntHandle.Handle
        End Get
    End Property

    Private _textElements As AutomationElementCollection
    Friend ReadOnly Property TextElements As AutomationElementCollection
        Get
            ' The result is cached on first access and never cleared here. Only direct children of
            ' Text control type are collected.
            If _textElements Is Nothing Then
                Dim cndSearchByControlType As System.Windows.Automation.Condition = New System.Windows.Automation.PropertyCondition(AutomationElement.ControlTypeProperty, ControlType.Text)
                Dim aeFunWiz As AutomationElement = AutomationElement.FromHandle(_funWizIntHandle.Handle)
                _textElements = aeFunWiz.FindAll(TreeScope.Children, cndSearchByControlType)
            End If
            Return _textElements
        End Get
    End Property

    Private Function GetTextElementParameterLabelStartIndex() As Integer
        ' The search starts at index 5 and moves forward until a name matches a parameter display
        ' name. If no name matches, it returns Count, which GetCurrentParamDisplayName treats as
        ' out of range.
        Dim i As Integer = 5
        While i < _textElementNames.Count AndAlso [Function].Parameters.GetByDisplayName(_textElementNames(i)) Is Nothing
            i = i + 1
        End While
        Return i
    End Function

    Private Function GetTextElementTextboxStartIndex() As Integer
        ' This uses integer division. With 24 names, the textboxes start at 24 \ 3 + 6 = 14.
        Return _textElementNames.Count \ 3 + 6
    End Function

    Private Function GetTextElementTextboxEndIndex() As Integer
        Dim startIndex As Integer = GetTextElementTextboxStartIndex()
        Dim textboxesCount As Integer = _textElementNames.Count - startIndex
        ' The textboxes take the first half of the remaining names. With 24 names, start 14 leaves
        ' 10, so the end is 14 + 10 \ 2 - 1 = 18, covering indices 14 to 18.
        Return startIndex + textboxesCount \ 2 - 1
    End Function

    Friend Sub LoadResolvedValuesFromFunctionHistory()
        ' This only applies when the last executed function is the one shown. Missing arguments
        ' are skipped, so those indices keep their earlier values.
        If Execute.LastRunFunction.Key = [Function].Name Then
            Dim args As New List(Of IArgument)(Execute.LastRunFunction.Value)
            For index As Integer = 0 To args.Count - 1
                Dim arg As Object = args(index).Value
                If TypeOf arg IsNot Reflection.Missing Then
                    _resolvedUserValues(index) = arg
                End If
            Next
        End If
    End Sub

    Friend Function HasResolvedUserValue(index As Integer) As Boolean
        Return _resolvedUserValues.ContainsKey(index)
    End Function

    Friend Function GetResolvedUserValue(index As Integer) As Object
        ' The indexer throws when the key is absent, so check HasResolvedUserValue first.
        Return _resolvedUserValues(index)
    End Function

    Friend Sub SetResolvedUserValue(index As Integer, value As Object)
        _resolvedUserValues(index) = value
    End Sub

    Friend Function GetResolvedUserValues() As ICollection(Of Object)
        Dim values As New List(Of Object)
        ' Gaps between the lowest and highest key are filled with Nothing. Keys 0 and 3 give [v0,
        ' Nothing, Nothing, v3].
        For i As Integer = _resolvedUserValues.First.Key To _resolvedUserValues.Last.Key
            If _resolvedUserValues.ContainsKey(i) Then
                values.Add(_resolvedUserValues(i))
            Else
                values.Add(Nothing)
            End If
        Next
        Return values
    End Function

    Friend ReadOnly Property VisibleElements As AutomationElementCollection
        Get
            ' The collection is cached only when UpdateVisibleElements finds enough on-screen
            ' children. Otherwise this stays Nothing and the next read tries again.
            If _visibleElements Is Nothing Then
                'The idea is to get the elements only at instance, 
                'and if the visible elements are not available, then try to get the visible elements
                UpdateVisibleElements()
            End If
            Return _visibleElements
        End Get
    End Property

    Friend Property FocusedIndex As Integer = 0

    Friend Sub RefreshFunction()
        ' The name is marked stale. The next FunctionName read queries it again and clears
        ' _function, so [Function] is looked up again.
        _dirty = True
    End Sub

    Dim _dirty As Boolean = False

    Friend ReadOnly Property FunctionName() As String
        Get
            ' If the query finds no element, the old name is returned and the flag stays set, so
            ' the next read retries.
            If _dirty OrElse String.IsNullOrWhiteSpace(_functionName) Then
                Dim aeArgsWindow As AutomationElement = GetArgsWindowAutomationElement()
                If aeArgsWindow IsNot Nothing Then
                    ' The function name is taken from the first child of Custom control type.
                    Dim aeFunctionNameTextElement As AutomationElement = aeArgsWindow.FindFirst(TreeScope.Children, New System.Windows.Automation.PropertyCondition(AutomationElement.ControlTypeProperty, ControlType.Custom))
                    If aeFunctionNameTextElement IsNot Nothing Then
                        _functionName = aeFunctionNameTextElement.Current.Name
                        _function = Nothing
                        _dirty = False
                    End If

                End If
            End If
            Return _functionName
        End Get
    End Property

    Private _function As Configuration.Function
    Friend ReadOnly Property [Function]() As Configuration.Function
        Get
            If _function Is Nothing Then
                _function = Configuration.FunctionManager.GetFunction(FunctionName)
            End If
            Return _function
        End Get
    End Property


    Friend ReadOnly Property IsValid() As Boolean
        Get

            ' AndAlso stops at the first failure, so the function lookup and text-element query
            ' only run once a name has been read.
            Dim result As Boolean = Not String.IsNullOrWhiteSpace(Me.FunctionName) _
              AndAlso [Function] IsNot Nothing AndAlso [Function].IsVisible AndAlso Me.TextElements.Count > 0

            If result Then
                ' Once a window validates, its title becomes the only title IsValidWindowTitle
                ' accepts from then on.
                SetValidWindowTitle(_windowTitle)
            End If

            Return result
        End Get
    End Property

    Private Sub SetValidWindowTitle(windowTitle As String)
        _ValidWindowTitle = windowTitle
    End Sub

    Friend ReadOnly Property PaneElementHandles As IList(Of Integer)
        Get
            If _paneElementHandles.Count = 0 Then
                Dim propertyCondition As Condition = New PropertyCondition(AutomationElement.ControlTypeProperty, ControlType.Pane)
                Dim aeFunWiz As AutomationElement = AutomationElement.FromHandle(_funWizIntHandle.Handle)
                Dim collection As AutomationElementCollection = aeFunWiz.FindAll(TreeScope.Children, propertyCondition)
                ' The native handles are kept in automation order. UpdateFocusedIndex uses a
                ' handle's position in this list as FocusedIndex.
                _paneElementHandles = collection.Cast(Of Object)().
                    Select(Function(item) CType(item, AutomationElement).Current.NativeWindowHandle).ToList()
            End If
            Return _paneElementHandles
        End Get
    End Property


    Private ReadOnly Property TextElementValue(ByVal index As Integer) As String
        Get
            If _textElementNames Is Nothing Then
                Throw New InvalidOperationException("_textElementNames has not been set.")
            End If
            ' Double quotes are stripped from both ends of the element name.
            Return _textElementNames(index).Trim(Chr(34))
        End Get
    End Property

    Friend Sub ClearVisibleElements()
        _visibleElements = Nothing
    End Sub

    Private Sub UpdateVisibleElements()
        Dim propertyCondition As Condition = New PropertyCondition(AutomationElement.IsOffscreenProperty, False)
        Dim collection As AutomationElementCollection = GetArgsWindowAutomationElement()?.FindAll(TreeScope.Children, propertyCondition)
        If collection IsNot Nothing Then
            ' Collections with fewer than 19 on-screen children are ignored, so the previous value
            ' is kept.
            If collection.Count >= 19 Then
                _visibleElements = collection
            End If
        End If
    End Sub

    Friend Sub UpdateTextElementNames()
        If Me.TextElements.Count > 0 AndAlso Me.Function IsNot Nothing AndAlso Me.Function.VisibleParameters.Count > 0 Then
            ' The names must be stored before the offset is computed, because
            ' GetCurrentParameterIndex reads the focused label from _textElementNames.
            _textElementNames = Me.TextElements.Cast(Of Object)().
                Select(Function(item) CType(item, AutomationElement).Current.Name).
                ToList()
            ' This offset maps textbox positions to parameter indices. With current parameter 3,
            ' FocusedIndex 1 and start 14, the offset is -12, so textbox 14 is stored under key 2.
            Dim offset As Integer = GetCurrentParameterIndex() - FocusedIndex - Me.GetTextElementTextboxStartIndex
            For i As Integer = GetTextElementTextboxStartIndex() To GetTextElementTextboxEndIndex()
                Dim textValue As String = TextElementValue(i)
                ' An empty textbox is stored as Nothing, so it reads the same as a missing
                ' argument.
                If textValue = String.Empty Then
                    textValue = Nothing
                End If
                ' The value is added for a new key and overwritten for an existing one.
                If Not _resolvedUserValues.ContainsKey(i + offset) Then
                    _resolvedUserValues.Add(i + offset, textValue)
                Else
                    _resolvedUserValues(i + offset) = textValue
                End If
            Next

        End If
    End Sub

    Friend Sub New(funWizIntPtr As IntPtr)
        Me._funWizIntHandle = New HandleRef(Me, funWizIntPtr)
        ' The title is captured now and published to ValidWindowTitle only when IsValid succeeds.
        _windowTitle = WindowsHelpers.GetWindowTitleFromHWnd(funWizIntPtr)
    End Sub

    Private Function GetCurrentParamDisplayName() As String
        If _textElementNames Is Nothing Then
            Return ""
        Else
            ' The focused parameter's label is the first label position plus FocusedIndex.
            Dim labelIndex As Integer = GetTextElementParameterLabelStartIndex() + FocusedIndex
            If labelIndex >= _textElementNames.Count Then
                Return ""
            End If
            Return _textElementNames(labelIndex)
        End If
    End Function

    Private ReadOnly _resolvedUserValues As New SortedDictionary(Of Integer, Object)
    ' Friend directive the Addinpointers to return the current parameter
    Friend Function GetCurrentParameter() As Configuration.Parameter
        If [Function] IsNot Nothing AndAlso [Function].VisibleParameters.Count > 0 Then
            Return [Function].Parameters.GetByDisplayName(GetCurrentParamDisplayName)
        Else
            Return Nothing
        End If
    End Function

    ' Friend directive the Addinpointers to return the current parameter
    Friend Function GetCurrentParameterIndex() As Integer
        If [Function] IsNot Nothing AndAlso [Function].VisibleParameters.Count > 0 Then
            ' The index returned is a position among the visible parameters only. It is -1 when
            ' there is no function, no visible parameter or no current parameter.
            Dim paramCollection As New Configuration.ParameterCollection([Function], [Function].VisibleParameters)
            Dim param = GetCurrentParameter()
            If param IsNot Nothing Then
                Return paramCollection.IndexOf(param.Name)
            End If
        End If
        Return -1
    End Function

    Private _windowTitle As String

    ' Friend directive the Addinpointers to update the _focusedIndex
    Friend Function UpdateFocusedIndex(ByVal focusedObjectHandle As IntPtr) As Boolean
        ' The handle is compared as Int32 to match NativeWindowHandle. It returns True for any
        ' pane handle, but text names are only re-read when the focused position actually changes.
        If Me.PaneElementHandles.Contains(focusedObjectHandle.ToInt32()) Then
            Dim i As Integer = Me.PaneElementHandles.IndexOf(focusedObjectHandle.ToInt32())
            If FocusedIndex <> i Then
                Me.FocusedIndex = i
                UpdateTextElementNames()
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Private Const WM_SETTEXT As Integer = &HC
    Friend Shared Sub SetFunctionWizardValue(focusedElement As AutomationElement, value As String)
        Try
            ' Keyboard and mouse input are blocked while the text is sent, and Finally always
            ' unblocks them. Null or whitespace values are not sent.
            WinAPI.BlockInput(1)
            If Not String.IsNullOrWhiteSpace(value) Then
                ' Message &HC replaces the text of the focused control's native window.
                WinAPI.SendMessage(New IntPtr(focusedElement.Current.NativeWindowHandle), &HC, New IntPtr(0), value)
            End If
        Finally
            WinAPI.BlockInput(0)
        End Try

    End Sub

    Private Shared Sub PasteValue(hwnd As IntPtr)
        Dim WM_PASTE As UInteger = &H302
        ' This sends WM_PASTE to the given window.
        WinAPI.SendMessage(hwnd, WM_PASTE, "WM_PASTE", New IntPtr(0))
    End Sub

    Private Function GetArgsWindowAutomationElement() As AutomationElement
        Try
            ' Failures, such as a handle that no longer exists, are traced and give Nothing.
            ' Callers check for that.
            Return AutomationElement.FromHandle(Me._funWizIntHandle.Handle)
        Catch e As Exception
            Trace.WriteLine(e.Message, "Error")
        End Try
        Return Nothing
    End Function

End Class
End Namespace
