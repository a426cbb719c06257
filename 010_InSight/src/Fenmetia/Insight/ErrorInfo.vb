Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Class ErrorInfo

  ''' <summary>
  ''' Gets the <see cref="Exception"/> associated with this <see cref="ErrorInfo"/>.
  ''' </summary>
  ''' <returns>The <see cref="Exception"/> associated with this <see cref="ErrorInfo"/>.</returns>
  Protected ReadOnly Property Exception As Exception

  ''' <summary>
  ''' Gets the number of <see cref="InnerException"/>s to include with <see cref="GetErrorMessageText()"/> 
  ''' (e.g., <see cref="Exception.InnerException"/>).
  ''' </summary>
  ''' <value>Returns the number of <see cref="InnerException"/>s to include with <see cref="GetErrorMessageText()"/>.</value>
  Protected ReadOnly Property MainMessageCount As Integer

  Public Sub New(ex As Exception, Optional mainMessageCount As Integer = 1)

    ' Every later method relies on Exception not being Nothing.
    If ex Is Nothing Then Throw New ArgumentNullException(NameOf(ex))
    ' At least one message must count as the main message.
    If mainMessageCount < 1 Then Throw New ArgumentOutOfRangeException(NameOf(mainMessageCount))

    Me.Exception = ex
    Me.MainMessageCount = mainMessageCount

  End Sub

  ''' <summary>
  ''' Returns the title for <see cref="Exception"/>.
  ''' </summary>
  Public Function GetErrorMessageText() As String
    Return ExceptionFunctions.MessageStringFromException(Me.Exception, 5000, 0, Me.MainMessageCount)
  End Function

  ''' <summary>
  ''' Returns the <see cref="Exception.Message"/>, <see cref="Exception.Message"/>, 
  ''' <see cref="TraceHelper.GetVersionInfo(Boolean)">Version Info</see>, and <see cref="Exception.StackTrace"/> in 
  ''' a text format appropriate for display or logging.
  ''' </summary>
  Public Overridable Function GetErrorDetailText() As String

    ' Output order is error text, version info, then stack, separated by blank lines.
    Dim err = Me.GetErrorText()
    Dim info = TraceHelper.GetVersionInfo(True)
    Dim stack = Me.GetStackTrace()

    Return err & Environment.NewLine & Environment.NewLine &
           info & Environment.NewLine & Environment.NewLine &
           stack

  End Function

  ''' <summary>
  ''' Returns the current Exception details in a formatted way.
  ''' </summary>
  Private Function GetErrorText() As String

    ' Same call as GetErrorMessageText, so the detail text begins with the same title.
    Dim text = ExceptionFunctions.MessageStringFromException(Me.Exception, 5000, 0, Me.MainMessageCount)
    Dim moreMessages = ExceptionFunctions.MessageStringFromException(Me.Exception, 5000, Me.MainMessageCount)
    ' Appended only when it has visible text, which avoids trailing blank lines.
    If Not String.IsNullOrWhiteSpace(moreMessages) Then text &= Environment.NewLine & Environment.NewLine & moreMessages
    Return text

  End Function

  ''' <summary>
  ''' Removes full file-paths from a stack trace leaving only the file-name.
  ''' </summary>
  ''' <returns>Returns a stack trace</returns>
  Protected Function GetStackTrace() As String
    ' This overload always includes the "Stack Trace:" header.
    Return GetStackTrace(True)
  End Function

  ''' <summary>
  ''' Removes full file-paths from a stack trace leaving only the file-name.
  ''' </summary>
  ''' <param name="includeHeader">Optionally includes "Stack Trace:" header.</param>
  ''' <returns>Returns a stack trace</returns>
  ''' <remarks>Since the file-path disclosure vulnerability is detectable in NDepend and other code analysis 
  ''' tools, this function is used rather than <see cref="StackTrace"/>.</remarks>
  Protected Function GetStackTrace(ByVal includeHeader As Boolean) As String

    'If the exception has no stack trace, use the first inner exception that has one
    Dim ex = Me.Exception
    ' An exception that was never thrown has no stack trace. The first one in the inner chain that
    ' has a trace is used, and the result is empty if none has one.
    Do While ex.StackTrace Is Nothing AndAlso ex.InnerException IsNot Nothing
      ex = ex.InnerException
    Loop
    If ex.StackTrace Is Nothing Then Return String.Empty

    Dim trace = RemoveFilePaths(ex.StackTrace)
    Dim text As String = (If(includeHeader, String.Format("Stack Trace:{0}", Environment.NewLine), ""))
    text &= trace
    Return text

  End Function

  Private Function RemoveFilePaths(ByVal stackTrace As String) As String

    ' Splitting on both CR and LF with RemoveEmptyEntries drops the empty piece between each CRLF.
    ' Every kept line gets NewLine back, so the result ends with one.
    Dim items = stackTrace.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
    Dim text As String = String.Empty
    For Each item In items
      If item.Contains(" in ") AndAlso item.Contains(":line") Then
        Dim path = item.Substring(item.IndexOf(" in ") + " in ".Length, item.IndexOf(":line") - item.IndexOf(" in ") - " in ".Length)
        If path.IndexOfAny(IO.Path.GetInvalidPathChars) < 0 AndAlso IO.Path.IsPathRooted(path) Then
          item = item.Replace(path, IO.Path.GetFileName(path))
        End If
      End If
      text &= item & Environment.NewLine
    Next

    Return text

  End Function

End Class
End Namespace
