' The start of the add-ins. Excel loads them through Excel-DNA; neither is to be had here, so this
' program does their part and no more: it creates the Excel stand-in and hands it to the add-ins
' (ExcelDnaUtil.Application), loads the add-in assemblies by file name, registers their macros and
' functions by name so that Application.Run finds them, starts each IExcelAddIn (AutoOpen) and
' loads each ExcelRibbon (GetCustomUI, onLoad). Then it takes commands, one a line, from a script
' file or standard input, standing in for the user. Queued macros and OnTime procedures run
' between commands, when Excel is ready.
'
' Usage: mono InsightHost.exe [-d ADDIN-FOLDER] [-a A.dll;B.dll] [-n LIBRARY-NAME] [SCRIPT]   (under xvfb-run -a)
'        mono InsightHost.exe -setup [CONFIG-FOLDER [LICENSE-MANAGER-EXE]]   (the registry values, as setup writes them)
Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Windows.Threading
Imports System.Xml.Linq
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports ExcelDna.Integration.Extensibility

Public Module Program

    Private Xl As Excel.ApplicationClass
    Private ReadOnly AddIns As New List(Of IExcelAddIn)
    Private ReadOnly Ribbons As New List(Of Ribbon)
    Private ReadOnly Commands As New ConcurrentQueue(Of String)
    Private InputEnded As Boolean
    Private Busy As Integer          ' > 0 while a command (or the start) runs; a modal form may be open in it
    Private ResumeAt As Date
    Private Failures As Integer
    Private Quitting As Boolean
    Private ContextMenu As Excel.CommandBar   ' the right-click menu open (shown by a right-click, closed by a pick)

    ' The types Excel-DNA passes between Excel and a function.
    Private ReadOnly ExcelTypes As Type() = {GetType(Object), GetType(String), GetType(Double), GetType(Single), GetType(Integer), GetType(Short),
        GetType(Long), GetType(Boolean), GetType(Date), GetType(Decimal), GetType(Object()), GetType(Object(,)), GetType(Double()), GetType(Double(,))}

    Public Function Main(args As String()) As Integer
        ' Mono's X input method (libX11's XIM) crashes natively when the add-in's second message loop shares the display.
        Environment.SetEnvironmentVariable("MONO_WINFORMS_XIM_STYLE", "disabled")
        If args.Length > 0 AndAlso args(0) = "-setup" Then Return Setup(args.Skip(1).ToArray())
        Dim folder = AppDomain.CurrentDomain.BaseDirectory, script As String = Nothing
        Dim files = ConfigurationManager.AppSettings("AddIns"), name = ConfigurationManager.AppSettings("LibraryName")
        Dim i = 0
        While i < args.Length
            Select Case args(i)
                Case "-d" : i += 1 : folder = args(i)
                Case "-a" : i += 1 : files = args(i)
                Case "-n" : i += 1 : name = args(i)
                Case Else : script = args(i)
            End Select
            i += 1
        End While
        Dim paths = If(files, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(f) Path.GetFullPath(Path.Combine(folder, f.Trim()))).ToList()

        ' As Excel-DNA runs the add-ins in a domain of their own, configured by their .xll.config, the
        ' first add-in's .dll.config (if there) configures the domain the host runs them in.
        Dim config = If(paths.Count > 0, paths(0) & ".config", "")
        If AppDomain.CurrentDomain.IsDefaultAppDomain() AndAlso File.Exists(config) Then
            ' The add-in folder is the domain's base, so the add-ins' dependencies are found there.
            Dim setup As New AppDomainSetup With {.ApplicationBase = folder, .ConfigurationFile = config}
            Dim hostArgs = {"-d", folder, "-a", String.Join(";", paths), "-n", name}.Concat(If(script Is Nothing, New String() {}, {script}))
            ' Excel runs them with no managed entry assembly (My.Application.Info then names the add-in
            ' that asks), so the host starts there from a constructor, not as the domain's program.
            AppDomain.CreateDomain(name, Nothing, setup).CreateInstanceFrom(Assembly.GetEntryAssembly().Location, GetType(AddInDomain).FullName, False,
                BindingFlags.Instance Or BindingFlags.Public, Nothing, New Object() {hostArgs.ToArray()}, Nothing, Nothing)
            Return 0
        End If
        DnaLibrary.CurrentLibrary = New DnaLibrary(name)

        Dim reader As New Threading.Thread(
            Sub()
                Using input = If(script Is Nothing, Console.In, New StreamReader(script))
                    Dim line = input.ReadLine()
                    While line IsNot Nothing
                        ' Blank lines and # comments are skipped here, so they never wait for a modal form.
                        If line.Trim() <> "" AndAlso Not line.TrimStart().StartsWith("#") Then Commands.Enqueue(line)
                        line = input.ReadLine()
                    End While
                End Using
                InputEnded = True
            End Sub) With {.IsBackground = True}

        ' Excel's main thread: a message loop, as forms, the Windows Forms context and the dispatcher need one.
        Dim timer As New Timer With {.Interval = 20}
        Dim started = False
        AddHandler timer.Tick, Sub(sender, e)
                                   If Not started Then
                                       started = True
                                       reader.Start()
                                       Busily(Sub() Start(paths))
                                   End If
                                   Pump()
                               End Sub
        timer.Start()
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Application.Run()
        Environment.Exit(If(Failures > 0, 1, 0))
        Return 0
    End Function

    ''' <summary>Starts the host in the add-ins' domain (Main ends the process).</summary>
    Public Class AddInDomain
        Public Sub New(args As String())
            Main(args)
        End Sub
    End Class

    ''' <summary>
    ''' Writes the registry values the add-in reads (HKCU\Software\Fenmetia\Insight; Mono keeps them
    ''' under ~/.mono/registry): the files of a configuration folder (by default the one shipped
    ''' beside the host) and the License Manager program (by default the one built in this tree).
    ''' </summary>
    Private Function Setup(args As String()) As Integer
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Dim config = Path.GetFullPath(If(args.ElementAtOrDefault(0), Path.Combine(here, "config")))
        Dim licenseManager = Path.GetFullPath(If(args.ElementAtOrDefault(1),
            Path.Combine(here, "..", "..", "..", "..", "..", "006_FenmetiaInsight", "src", "bin", "Debug", "net48", "Fenmetia.Insight.LicenseManager.exe")))
        Dim values As New Dictionary(Of String, String) From {
            {"ProviderFile", Path.Combine(config, "Providers.xml")},
            {"ConfigurationFile", Path.Combine(config, "Insight.con")},
            {"FeatureFile", Path.Combine(config, "Features.xml")},
            {"ConfigPath", Path.Combine(config, "Config")},
            {"LicenseServicePath", licenseManager}}
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Fenmetia\Insight")
            For Each value In values
                key.SetValue(value.Key, value.Value)
                Console.WriteLine($"{value.Key} = {value.Value}")
            Next
        End Using
        Return 0
    End Function

    Private Sub Start(paths As List(Of String))
        ' What the add-ins trace shows on the console (Excel-DNA shows it in its log window).
        Diagnostics.Trace.Listeners.Add(New Diagnostics.ConsoleTraceListener())
        Xl = New Excel.ApplicationClass()
        ExcelDnaUtil.Application = Xl
        AddHandler ExcelIntegration.Registered, Sub(name, macro) Xl.RegisterMacro(name, macro)

        Dim types As New List(Of Type)
        For Each file In paths
            Try
                types.AddRange(Assembly.LoadFrom(file).GetExportedTypes())
            Catch ex As Exception
                Fail(New Exception($"The add-in {file} could not be loaded: {ex.Message}", ex))
            End Try
        Next

        ' The macros of the visualisation add-in (Insight.Visualisation, which draws the visualisations
        ' on the sheet and is not to be had here): VisualisationMacros stands in for them.
        Dim visualisationMacros = Type.GetType("Fenmetia.Insight.VisualisationMacros, Insight.Visualisation")
        If visualisationMacros IsNot Nothing Then types.Add(visualisationMacros)

        ' Public shared methods of public types, taking and giving what Excel can pass, are the
        ' add-ins' macros and functions, unless they ask for explicit registration.
        Dim delegates As New List(Of [Delegate]), attributes As New List(Of Object), arguments As New List(Of List(Of Object))
        For Each m In types.Where(Function(t) Not t.ContainsGenericParameters).SelectMany(Function(t) t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly))
            Dim attribute = m.GetCustomAttribute(Of ExcelFunctionAttribute)()
            If m.IsSpecialName OrElse m.IsGenericMethodDefinition OrElse (attribute IsNot Nothing AndAlso attribute.ExplicitRegistration) Then Continue For
            Dim signature = m.GetParameters().Select(Function(p) p.ParameterType).ToList()
            If Not signature.All(Function(t) ExcelTypes.Contains(t)) OrElse Not (m.ReturnType Is GetType(Void) OrElse ExcelTypes.Contains(m.ReturnType)) Then Continue For
            signature.Add(m.ReturnType)
            delegates.Add([Delegate].CreateDelegate(Expression.GetDelegateType(signature.ToArray()), m))
            attributes.Add(If(attribute, New ExcelFunctionAttribute()))
            arguments.Add(New List(Of Object))
        Next
        ExcelIntegration.RegisterDelegates(delegates, attributes, arguments)

        For Each t In types.Where(Function(x) GetType(IExcelAddIn).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
            Dim addIn = DirectCast(Activator.CreateInstance(t), IExcelAddIn)
            AddIns.Add(addIn)
            addIn.AutoOpen()
        Next

        For Each t In types.Where(Function(x) GetType(ExcelRibbon).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
            Dim ribbon As New Ribbon With {.Instance = DirectCast(Activator.CreateInstance(t), ExcelRibbon)}
            Dim custom As Array = New Object() {}
            ribbon.Instance.OnConnection(Xl, ext_ConnectMode.ext_cm_Startup, Nothing, custom)
            Ribbons.Add(ribbon)
            Dim xml = ribbon.Instance.GetCustomUI("Microsoft.Excel.Workbook")
            If String.IsNullOrEmpty(xml) Then Continue For
            ribbon.Xml = XElement.Parse(xml)
            Dim onLoad = ribbon.Xml.Attribute("onLoad")
            If onLoad IsNot Nothing Then ribbon.Call(onLoad.Value, ribbon)
        Next

        Xl.Workbooks.Add()
        Console.WriteLine($"ready: {AddIns.Count} add-in(s), {Ribbons.Count} ribbon(s), {ExcelIntegration.Functions.Count} macro(s) and function(s)")
    End Sub

    ''' <summary>Each tick of Excel's message loop: the dispatcher's work, queued macros and due procedures when ready, then the next command.</summary>
    Private Sub Pump()
        Dim frame As New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New Action(Sub() frame.Continue = False))
        Dispatcher.PushFrame(frame)

        If Busy > 0 Then
            ' Excel is inside a command (a modal form is open): only the form commands are taken.
            Dim pending As String = Nothing
            If Not Commands.TryPeek(pending) OrElse Not Regex.IsMatch(pending, "^\s*(forms|click|type|close|wait)\b", RegexOptions.IgnoreCase) Then Return
        Else
            Busily(Sub()
                       ExcelAsyncUtil.RunQueuedMacros(AddressOf Fail)
                       Xl.RunDueProcedures()
                   End Sub)
        End If
        If Date.Now < ResumeAt Then Return

        Dim line As String = Nothing
        If Not Commands.TryDequeue(line) Then
            If InputEnded AndAlso Busy = 0 Then Quit()
            Return
        End If
        Busily(Sub() Execute(line))
    End Sub

    ''' <summary>
    ''' Runs what Excel does for a command. A form it opens modally runs a message loop of its own,
    ''' in which a timer of this level takes the form commands (a timer does not tick inside its own tick).
    ''' </summary>
    Private Sub Busily(work As Action)
        Busy += 1
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub(sender, e) Pump()
        timer.Start()
        Try
            work()
        Catch ex As Exception
            Fail(ex)
        Finally
            timer.Dispose()
            Busy -= 1
        End Try
    End Sub

    Private Sub Execute(line As String)
        Dim words = Regex.Matches(line, """([^""]*)""|(\S+)").Cast(Of Match)().Select(Function(w) If(w.Groups(1).Success, w.Groups(1).Value, w.Value)).ToList()
        If words.Count = 0 Then Return
        Dim rest = words.Skip(1).ToList()
        Select Case words(0).ToLowerInvariant()
            Case "press" : Press(rest(0), rest.Skip(1).ToList())
            Case "run" : Show(Xl.GetType().GetMethod("Run").Invoke(Xl, New Object() {rest(0)}.Concat(rest.Skip(1).Select(AddressOf ToValue)).Concat(New Object(29) {}).Take(31).ToArray()))
            Case "set"
                Dim value = Regex.Match(line, "^\s*\S+\s+\S+\s?(.*)$").Groups(1).Value
                If value.StartsWith("=") Then Xl.Range(rest(0)).Formula = value Else Xl.Range(rest(0)).Value = ToValue(value)
            Case "get" : Show(If(Xl.Range(rest(0)).Value, ""))
            Case "select"
                Dim target = Xl.Range(rest(0))
                target.Worksheet.Activate()
                target.Select()
            Case "rightclick"
                Dim target = Xl.Range(rest(0))
                ContextMenu = If(Xl.RightClick(target), Nothing, Xl.CommandBars(ContextMenuName(target)))
            Case "menu"
                ' The entry as the user picks it: in the menu or one of its submenus, run by its OnAction.
                Dim caption = String.Join(" ", rest)
                Dim entry = If(ContextMenu Is Nothing, Nothing, Entries(ContextMenu.Controls).FirstOrDefault(Function(c) String.Equals(c.Caption, caption, StringComparison.OrdinalIgnoreCase)))
                If entry Is Nothing OrElse Not entry.Enabled Then Throw New InvalidOperationException($"No entry {caption} to pick in the right-click menu")
                ContextMenu = Nothing
                entry.Execute()
            Case "doubleclick" : Xl.DoubleClick(Xl.Range(rest(0)))
            Case "open" : Xl.Workbooks.Open(Path.GetFullPath(rest(0)))
            Case "new" : Xl.Workbooks.Add()
            Case "controls"
                For Each ribbon In Ribbons.Where(Function(r) r.Xml IsNot Nothing)
                    For Each control In ribbon.Xml.Descendants().Where(Function(c) c.Attribute("id") IsNot Nothing AndAlso c.Attribute("onAction") IsNot Nothing)
                        Console.WriteLine($"{control.Attribute("id").Value}{If(ribbon.IsOn(control, "visible"), "", " (hidden)")}{If(ribbon.IsOn(control, "enabled"), "", " (disabled)")}")
                    Next
                Next
            Case "forms"
                For Each form As Form In Application.OpenForms
                    If form.Visible Then Console.WriteLine($"{form.Name}: {form.Text}{String.Concat(Message(form).Select(Function(t) " | " & t))}")
                Next
            Case "click"
                ' BUTTON/ENTRY: the entry of the menu the button shows.
                Dim target = String.Join(" ", rest.Skip(1)).Split({"/"c}, 2)
                Dim control = FindControl(rest(0), target(0))
                If TypeOf control Is IButtonControl Then DirectCast(control, IButtonControl).PerformClick() Else control.GetType().GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
                If target.Length > 1 Then
                    ' Mono's X11 driver serves every thread from one display, and a window's scroll (a tree's, as an entry adds
                    ' to it) waits there for its own event: the entry runs under the driver's lock, so the add-in's background
                    ' UI thread can't read that event first.
                    SyncLock GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11").GetField("XlibLock", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
                        MenuEntry(target(1)).PerformClick()
                    End SyncLock
                End If
            Case "type" : TypeInto(FindControl(rest(0), rest(1)), String.Join(" ", rest.Skip(2)))
            Case "close" : FindForm(If(rest.FirstOrDefault(), "")).Close()
            Case "wait" : ResumeAt = Date.Now.AddMilliseconds(If(rest.Count > 0, CInt(rest(0)), 1000))
            Case "quit" : Quit()
            Case Else : Throw New ArgumentException($"Unknown command: {line}")
        End Select
    End Sub

    ''' <summary>Presses a ribbon control as the user would: its onAction, with the control and, for a check box or gallery, what was chosen.</summary>
    Private Sub Press(id As String, given As List(Of String))
        ' MENU-ID/LABEL names a button of a dynamic menu by its label, as its id is new each time the menu opens.
        Dim menuId = id.Split("/"c)(0), label = If(id.Contains("/"), id.Substring(menuId.Length + 1), Nothing)
        For Each ribbon In Ribbons.Where(Function(r) r.Xml IsNot Nothing)
            ' A control of the ribbon XML, or of the content a dynamic menu shows when opened.
            Dim control = ribbon.Xml.Descendants().FirstOrDefault(Function(c) CStr(c.Attribute("id")) = menuId)
            If label IsNot Nothing Then
                If control Is Nothing Then Continue For
                If control.Attribute("getContent") Is Nothing OrElse Not ribbon.IsOn(control, "visible") OrElse Not ribbon.IsOn(control, "enabled") Then Throw New InvalidOperationException($"The menu {menuId} can't be opened now.")
                ' A button before a submenu of the same label.
                Dim labelled = ribbon.Content(control).Where(Function(c) c.Attribute("label") IsNot Nothing).ToList()
                control = labelled.Where(Function(c) CStr(c.Attribute("label")) = label).OrderBy(Function(c) c.Attribute("onAction") Is Nothing).FirstOrDefault()
                If control Is Nothing Then Throw New ArgumentException($"No button {label} in the menu {menuId}; it shows: {String.Join(", ", labelled.Select(Function(c) CStr(c.Attribute("label"))))}")
            ElseIf control Is Nothing Then
                control = ribbon.Xml.Descendants().Where(Function(c) c.Attribute("getContent") IsNot Nothing AndAlso ribbon.IsOn(c, "visible")).
                    SelectMany(AddressOf ribbon.Content).FirstOrDefault(Function(c) CStr(c.Attribute("id")) = id)
                If control Is Nothing Then Continue For
            End If
            If Not ribbon.IsOn(control, "visible") OrElse Not ribbon.IsOn(control, "enabled") Then Throw New InvalidOperationException($"The control {id} can't be pressed now.")
            Dim action = CStr(control.Attribute("onAction"))
            If action Is Nothing Then Throw New InvalidOperationException($"The control {id} has no onAction.")
            Dim args As New List(Of Object) From {New RibbonControl(control)}
            If control.Name.LocalName = "checkBox" OrElse control.Name.LocalName = "toggleButton" Then
                ' Pressing turns it over, unless the command says which way.
                Dim pressed = control.Attribute("getPressed")
                args.Add(If(given.Count > 0, CBool(given(0)), Not (pressed IsNot Nothing AndAlso CBool(ribbon.Call(pressed.Value, args(0))))))
            Else
                args.AddRange(given)
            End If
            ribbon.Call(action, args.ToArray())
            Return
        Next
        Throw New ArgumentException($"No ribbon control {id}")
    End Sub

    ''' <summary>What the user types into a form's box: the box focused, its text set (a combo box's item of that text chosen) and left.</summary>
    Private Sub TypeInto(control As Control, text As String)
        control.Focus()
        Dim combo = TryCast(control, ComboBox), grid = TryCast(control, DataGridView), properties = TryCast(control, PropertyGrid)
        Dim chosen = If(combo Is Nothing, -1, combo.FindStringExact(text))
        If grid IsNot Nothing Then
            ' A grid's row showing the text gets its check box ticked, as the user's click does; in a grid with none, the click selects the row.
            Dim ticks = grid.Columns.OfType(Of DataGridViewCheckBoxColumn)().Any()
            Dim row = grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) (Not ticks OrElse Not r.ReadOnly) AndAlso r.Cells.Cast(Of DataGridViewCell)().Any(Function(c) CStr(c.FormattedValue) = text))
            If row Is Nothing Then Throw New ArgumentException($"No row {text} in {control.Name}")
            If ticks Then row.Cells.OfType(Of DataGridViewCheckBoxCell)().First().Value = True Else grid.CurrentCell = row.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        ElseIf properties IsNot Nothing Then
            ' LABEL=VALUE: the property grid's entry of that label selected and given the value typed.
            Dim label = text.Split("="c)(0), root = properties.SelectedGridItem
            While root.Parent IsNot Nothing
                root = root.Parent
            End While
            Dim item = GridItems(root).FirstOrDefault(Function(g) g.Label = label AndAlso g.PropertyDescriptor IsNot Nothing)
            If item Is Nothing Then Throw New ArgumentException($"No entry {label} in {control.Name}")
            item.Select()
            item.PropertyDescriptor.SetValue(properties.SelectedObject, text.Substring(label.Length + 1))
            properties.Refresh()
        ElseIf chosen >= 0 Then
            combo.SelectedIndex = chosen
            combo.GetType().GetMethod("OnSelectionChangeCommitted", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(combo, {EventArgs.Empty})
        ElseIf combo IsNot Nothing AndAlso combo.DropDownStyle = ComboBoxStyle.DropDownList Then
            Throw New ArgumentException($"No item {text} in {control.Name}")
        Else
            control.Text = text
        End If
        control.FindForm().SelectNextControl(control, True, True, True, True)
    End Sub

    ''' <summary>What a form tells the user: its visible labels, and the text a message box (Mono's own, which has none) draws.</summary>
    Private Function Message(form As Form) As IEnumerable(Of String)
        Dim texts = Shown(form).OfType(Of Label)().Select(Function(l) l.Text).ToList()
        Dim drawn = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If drawn IsNot Nothing Then texts.Add(CStr(drawn.GetValue(form)))
        Return texts.Where(Function(t) Not String.IsNullOrWhiteSpace(t)).Select(Function(t) Regex.Replace(t.Trim(), "\s*\r?\n\s*", " "))
    End Function

    Private Function GridItems(item As GridItem) As IEnumerable(Of GridItem)
        Return item.GridItems.Cast(Of GridItem)().SelectMany(Function(g) {g}.Concat(GridItems(g)))
    End Function

    ''' <summary>The entry of that text in a menu shown (Mono lists every tool strip in ToolStripManager).</summary>
    Private Function MenuEntry(text As String) As ToolStripItem
        Dim strips = DirectCast(GetType(ToolStripManager).GetField("toolstrips", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IEnumerable(Of WeakReference))
        Dim entry = strips.Select(Function(w) TryCast(w.Target, ToolStripDropDown)).Where(Function(m) m IsNot Nothing AndAlso m.Visible).
            SelectMany(Function(m) m.Items.Cast(Of ToolStripItem)()).FirstOrDefault(Function(i) i.Enabled AndAlso i.Text = text)
        If entry Is Nothing Then Throw New ArgumentException($"No entry {text} in the menu shown")
        Return entry
    End Function

    Private Function Shown(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().Where(Function(c) c.Visible).SelectMany(Function(c) {c}.Concat(Shown(c)))
    End Function

    ''' <summary>The right-click menu Excel shows for a range: a pivot table's, a table's (list object's) or the cell's.</summary>
    Private Function ContextMenuName(target As Excel.Range) As String
        If CType(target.Worksheet.PivotTables(), IEnumerable).Cast(Of Excel.PivotTable)().Any(Function(p) Xl.Intersect(p.TableRange1, target) IsNot Nothing) Then Return "PivotTable Context Menu"
        Return If(target.ListObject IsNot Nothing, "List Range Popup", "Cell")
    End Function

    ''' <summary>The entries of a menu the user can pick: its visible buttons and those of its submenus.</summary>
    Private Function Entries(controls As Excel.CommandBarControls) As IEnumerable(Of Excel.CommandBarControl)
        Return controls.Cast(Of Excel.CommandBarControl)().Where(Function(c) c.Visible).SelectMany(Function(c) If(c.Controls Is Nothing, {c}, Entries(c.Controls)))
    End Function

    Private Function FindControl(form As String, name As String) As Control
        ' A control by name, else by the text it shows (Mono's message-box buttons have no names).
        Dim found = FindForm(form)
        Dim control = If(found.Controls.Find(name, True).FirstOrDefault(), Shown(found).FirstOrDefault(Function(c) c.Text.Replace("&", "") = name))
        If control Is Nothing Then Throw New ArgumentException($"No control {name} on {form}")
        Return control
    End Function

    Private Function FindForm(name As String) As Form
        Dim forms = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
        Dim form = If(name = "", forms.LastOrDefault(), forms.LastOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(f.Text, name, StringComparison.OrdinalIgnoreCase)))
        If form Is Nothing Then Throw New ArgumentException($"No open form {name}")
        Return form
    End Function

    Private Sub Quit()
        If Quitting Then Return
        Quitting = True
        For Each ribbon In Ribbons
            Dim custom As Array = New Object() {}
            ribbon.Instance.OnBeginShutdown(custom)
        Next
        For Each addIn In AddIns
            addIn.AutoClose()
        Next
        For Each ribbon In Ribbons
            Dim custom As Array = New Object() {}
            ribbon.Instance.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Next
        Xl.Quit()
        Application.Exit()
    End Sub

    ''' <summary>What the user types: a number, TRUE/FALSE, or text.</summary>
    Private Function ToValue(text As String) As Object
        Dim number As Double, flag As Boolean
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return number
        If Boolean.TryParse(text, flag) Then Return flag
        Return text
    End Function

    ''' <summary>Writes a value, or the rows of an array tab-separated.</summary>
    Private Sub Show(value As Object)
        Dim cells = TryCast(value, Object(,))
        If cells Is Nothing Then
            If value IsNot Nothing Then Console.WriteLine(Convert.ToString(value, CultureInfo.InvariantCulture))
            Return
        End If
        For r = cells.GetLowerBound(0) To cells.GetUpperBound(0)
            Dim row = r
            Console.WriteLine(String.Join(vbTab, Enumerable.Range(cells.GetLowerBound(1), cells.GetLength(1)).Select(Function(c) Convert.ToString(cells(row, c), CultureInfo.InvariantCulture))))
        Next
    End Sub

    Private Sub Fail(ex As Exception)
        While TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing
            ex = ex.InnerException
        End While
        Failures += 1
        Console.WriteLine($"error: {ex.GetType().Name}: {ex.Message}")
    End Sub

    ''' <summary>A loaded ribbon: the add-in's ExcelRibbon, its XML, and the IRibbonUI Office hands to onLoad.</summary>
    Private Class Ribbon
        Implements IRibbonUI

        Public Instance As ExcelRibbon
        Public Xml As XElement

        ''' <summary>Calls a callback of the ribbon by name, as Office does (case aside).</summary>
        Public Function [Call](name As String, ParamArray args As Object()) As Object
            Dim method = Instance.GetType().GetMethods().FirstOrDefault(Function(m) String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters().Length = args.Length)
            If method Is Nothing Then Throw New MissingMethodException(Instance.GetType().Name, name)
            Dim ps = method.GetParameters()
            Return method.Invoke(Instance, args.Select(Function(a, i) If(a Is Nothing OrElse ps(i).ParameterType.IsInstanceOfType(a), a, Convert.ChangeType(a, ps(i).ParameterType, CultureInfo.InvariantCulture))).ToArray())
        End Function

        ''' <summary>The controls a dynamic menu shows when opened (its getContent).</summary>
        Public Function Content(menu As XElement) As IEnumerable(Of XElement)
            Return XElement.Parse(CStr([Call](menu.Attribute("getContent").Value, New RibbonControl(menu)))).DescendantsAndSelf()
        End Function

        ''' <summary>Whether a control and the groups and tabs around it are visible (or enabled), by attribute or get callback.</summary>
        Public Function IsOn(control As XElement, what As String) As Boolean
            For Each e In If(what = "visible", control.AncestorsAndSelf(), {control})
                Dim getter = e.Attribute("get" & Char.ToUpper(what(0)) & what.Substring(1))
                If getter IsNot Nothing AndAlso Not CBool([Call](getter.Value, New RibbonControl(e))) Then Return False
                If String.Equals(CStr(e.Attribute(what)), "false", StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            Return True
        End Function

        ' Office asks the callbacks again after an invalidation; the host asks them each time it shows or presses a control.
        Public Sub Invalidate() Implements IRibbonUI.Invalidate
        End Sub

        Public Sub InvalidateControl(ControlID As String) Implements IRibbonUI.InvalidateControl
        End Sub
    End Class

    ''' <summary>The control a callback is made for: its id and tag from the ribbon XML, in the active window.</summary>
    Private Class RibbonControl
        Implements IRibbonControl

        Private ReadOnly _element As XElement

        Public Sub New(element As XElement)
            _element = element
        End Sub

        Public ReadOnly Property Id As String Implements IRibbonControl.Id
            Get
                Return CStr(_element.Attribute("id"))
            End Get
        End Property

        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
            Get
                Return CStr(_element.Attribute("tag"))
            End Get
        End Property

        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
            Get
                Return Xl.ActiveWindow
            End Get
        End Property
    End Class
End Module
