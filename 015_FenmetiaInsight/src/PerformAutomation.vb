Imports System.IO
Imports System.Net.Mail
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Runs the workbook's automation: for each row of the automation sheet (below its header row),
    ''' the row's values go into the automation cells (REP7P01, REP7P02, ...), the workbook's sheets
    ''' are refreshed, and the result is printed, saved as a copy named by the row's Workbook Name,
    ''' or saved and emailed to the row's Email Address. A blank Workbook Name or Email Address takes
    ''' the previous row's value. The automation cells get back their values at the end.
    ''' </summary>
    Friend NotInheritable Class PerformAutomation

        ''' <summary>
        ''' The class has only shared members, so it is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>One row of the automation sheet.</summary>
        Friend Class AutomationRow
            ''' <summary>
            ''' One entry per automation cell, in cell order: entry i goes into cells(i), and entry
            ''' i-1 replaces the token {i}.
            ''' </summary>
            Friend Property Values As New List(Of Object)
            ''' <summary>
            ''' This stays Nothing until some row names a workbook. SaveCopy then builds a name from
            ''' the values.
            ''' </summary>
            Friend Property WorkbookName As String
            Friend Property EmailAddress As String
        End Class

        ''' <summary>
        ''' First the workbook is checked, then the rows are read and a folder is chosen. Next the
        ''' cell formulas are recorded, and each row is filled in, refreshed and acted on. The
        ''' Finally block restores the cells even when a row throws, for example when SendEmail
        ''' finds no address.
        ''' </summary>
        Friend Shared Sub Show(automationType As AutomationType)
            Dim application = ExcelProviders.Application
            Dim workbook = application.ActiveWorkbook
            Dim sheet = AutomationSheetHelper.AutomationSheet(workbook)
            If sheet Is Nothing Then
                Throw New InsightException("This workbook has no automation sheet: define the automation ranges first.")
            End If

            Using cells = NameManager.GetAutomationCellList(workbook)
                If cells.Count = 0 Then Throw New InsightException("This workbook has no automation ranges: define them first.")
                Dim rows = ReadRows(sheet, cells.Count)
                If rows.Count = 0 Then Throw New InsightException("The automation sheet has no rows to run.")

                Dim folder As String = Nothing
                ' Save asks the user for a folder, and a cancel returns before any cell changes.
                ' SendEmail writes to a fixed folder under the temp path. SendToPrinter produces
                ' no file, so folder stays Nothing.
                If automationType = AutomationType.Save Then
                    Using dialog As New FolderBrowserDialog With {.Description = "Save the automated workbooks in"}
                        If dialog.ShowDialog(ExcelWindow.GetWin32Window()) <> DialogResult.OK Then Return
                        folder = dialog.SelectedPath
                    End Using
                ElseIf automationType = AutomationType.SendEmail Then
                    folder = Path.Combine(Path.GetTempPath(), AppSettingshelpers.ProductName & " Automation")
                    Directory.CreateDirectory(folder)
                End If

                ' Formulas, not values, are recorded, so a cell that held a formula gets the
                ' formula back. Nothing entries keep the indexes lined up with cells.
                Dim originalValues = cells.Select(Function(c) If(c Is Nothing, Nothing, c.Formula)).ToList()
                Dim stateManager As New ExcelStateManager()
                AutomationTracker.IsAutomating = True
                Try
                    For Each row In rows
                        For i = 0 To cells.Count - 1
                            ' ReadRows always yields cellCount values. The length check matters
                            ' only for rows built some other way.
                            If cells(i) IsNot Nothing AndAlso i < row.Values.Count Then cells(i).Value = row.Values(i)
                        Next
                        ' Every sheet except the automation sheet is refreshed with the current
                        ' calculation mode, then the whole application recalculates so the outputs
                        ' reflect this row's inputs.
                        RefreshHelpers.RefreshWorksheets(workbook.Worksheets.Cast(Of IWorksheet)().Where(Function(w) w.Name <> sheet.Name).ToList(), application.Calculation)
                        application.Calculate()

                        Select Case automationType
                            Case AutomationType.SendToPrinter
                                For Each worksheet In workbook.Worksheets.Cast(Of IWorksheet)().Where(Function(w) w.Name <> sheet.Name)
                                    worksheet.PrintOut()
                                Next
                            Case AutomationType.Save
                                SaveCopy(workbook, folder, row)
                            Case AutomationType.SendEmail
                                SendEmail(SaveCopy(workbook, folder, row), row)
                        End Select
                    Next
                Finally
                    ' The flag is cleared before the cells are reset, so the writes that restore
                    ' them happen outside automation mode.
                    AutomationTracker.IsAutomating = False
                    For i = 0 To cells.Count - 1
                        If cells(i) IsNot Nothing Then cells(i).Formula = originalValues(i)
                    Next
                    stateManager.RestoreState()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' The rows under the header row, up to the first one with no automation value. A blank
        ''' Workbook Name or Email Address repeats the previous row's.
        ''' </summary>
        Friend Shared Function ReadRows(sheet As IWorksheet, cellCount As Integer) As IList(Of AutomationRow)
            Dim result As New List(Of AutomationRow)
            ' FirstDataRow is used as the header row; the data starts on the row below it.
            Dim headerRow = AutomationSheetHelper.FirstDataRow
            ' When no header matches, the name column is the one right after the automation values
            ' and the email column the one after that. With three cells, the values are in columns
            ' 1–3, the name in 4 and the email in 5.
            Dim nameColumn = FindHeader(sheet, headerRow, "Workbook Name", cellCount + 1)
            Dim emailColumn = FindHeader(sheet, headerRow, "Email Address", cellCount + 2)
            Dim lastName As String = Nothing, lastEmail As String = Nothing
            Dim rowIndex = headerRow + 1
            Do
                Dim values = Enumerable.Range(1, cellCount).Select(Function(c) sheet.Cells(rowIndex, c).Value).ToList()
                ' Reading stops at the first row whose automation values are all blank; a name or
                ' address alone doesn't keep a row.
                If values.All(Function(v) v Is Nothing OrElse String.IsNullOrEmpty(Convert.ToString(v))) Then Exit Do
                Dim name = Convert.ToString(sheet.Cells(rowIndex, nameColumn).Value)
                Dim email = Convert.ToString(sheet.Cells(rowIndex, emailColumn).Value)
                ' Text starting with "[" is ignored like a blank. If row 2 names "North" and row 3
                ' has "" or "[name]", row 3 also gets "North".
                If Not String.IsNullOrWhiteSpace(name) AndAlso Not name.StartsWith("[") Then lastName = name
                If Not String.IsNullOrWhiteSpace(email) AndAlso Not email.StartsWith("[") Then lastEmail = email
                result.Add(New AutomationRow With {.Values = values, .WorkbookName = lastName, .EmailAddress = lastEmail})
                rowIndex += 1
            Loop
            Return result
        End Function

        Private Shared Function FindHeader(sheet As IWorksheet, headerRow As Integer, header As String, fallback As Integer) As Integer
            ' The search scans at least up to the fallback column, even past the used range, and
            ' the first case-insensitive match wins.
            For column = 1 To Math.Max(fallback, sheet.UsedRange.ColumnCount)
                If String.Equals(Convert.ToString(sheet.Cells(headerRow, column).Value), header, StringComparison.OrdinalIgnoreCase) Then Return column
            Next
            Return fallback
        End Function

        ''' <summary>
        ''' Replaces the tokens {1}..{9} of a text by the row's automation values.
        ''' </summary>
        Friend Shared Function ReplaceTokens(text As String, row As AutomationRow) As String
            If text Is Nothing Then Return Nothing
            ' Only the first nine values are used, and tokens beyond the row's value count stay as
            ' written. Because "{1}" includes its closing brace, it doesn't touch "{10}".
            For i = 1 To Math.Min(9, row.Values.Count)
                text = text.Replace("{" & i & "}", Convert.ToString(row.Values(i - 1)))
            Next
            Return text
        End Function

        Private Shared Function SaveCopy(workbook As IWorkbook, folder As String, row As AutomationRow) As String
            ' Without a name, the workbook's base name and the values are joined with spaces, so
            ' "Sales.xlsx" with values North and 5 gives "Sales North 5". The tokens are replaced
            ' in either case.
            Dim name = ReplaceTokens(If(row.WorkbookName, Path.GetFileNameWithoutExtension(workbook.Name) & " " & String.Join(" ", row.Values)), row)
            ' Each character not allowed in a file name becomes "_", so "North/South" is saved as
            ' "North_South".
            For Each c In Path.GetInvalidFileNameChars()
                name = name.Replace(c, "_"c)
            Next
            Dim fileName = Path.Combine(folder, name & ".xlsx")
            Dim originalName = workbook.FullName
            ' SaveAs moves the open workbook to the copy. Saving again under the original path
            ' points it back, but only if that file exists; a workbook never saved stays under the
            ' copy's name.
            workbook.SaveAs(fileName)
            If File.Exists(originalName) Then workbook.SaveAs(originalName)
            Return fileName
        End Function

        Private Shared Sub SendEmail(attachment As String, row As AutomationRow)
            If String.IsNullOrWhiteSpace(row.EmailAddress) Then
                Throw New InsightException(String.Format("No email address for the automated workbook '{0}'.", Path.GetFileName(attachment)))
            End If
            ' Only the first configured SMTP entry is used, and a missing entry or blank server
            ' stops the whole run.
            Dim settings = ConfigurationManager.Instance.SMTPSettings.FirstOrDefault()
            If settings Is Nothing OrElse String.IsNullOrWhiteSpace(settings.Server) Then
                Throw New InsightException("No email server is configured.")
            End If
            ' A port of 0 or less falls back to 25.
            Using client As New SmtpClient(settings.Server, If(settings.Port > 0, settings.Port, 25)) With {.EnableSsl = settings.EnableSsl}
                If Not String.IsNullOrEmpty(settings.UserName) Then client.Credentials = New Net.NetworkCredential(settings.UserName, settings.Password)
                ' The automation's own sender address, when set, takes precedence over the server
                ' setting's From.
                Dim from = If(String.IsNullOrWhiteSpace(AutomationTracker.EmailFromAddress), settings.From, AutomationTracker.EmailFromAddress)
                Using message As New MailMessage With {.From = New MailAddress(from), .Subject = ReplaceTokens(AutomationTracker.EmailSubject, row), .Body = ReplaceTokens(AutomationTracker.EmailBody, row)}
                    ' The tokens are replaced first, then the text is split on ";". "a@x; b@y;"
                    ' gives two trimmed recipients, and the empty trailing entry is dropped.
                    For Each address In ReplaceTokens(row.EmailAddress, row).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                        message.To.Add(address.Trim())
                    Next
                    ' The attachment holds the file open until the message is disposed at the end
                    ' of the Using block.
                    message.Attachments.Add(New Attachment(attachment))
                    client.Send(message)
                End Using
            End Using
        End Sub

    End Class
End Namespace
