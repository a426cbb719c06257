' Builds readable text from an exception and its chain of inner exceptions. The shorter overloads
' fill in defaults of 500 characters per message, a start at the outermost exception and at most
' 99 exceptions. They all end in the four-argument overload, which walks the chain and joins the
' chosen messages.
Namespace Fenmetia.Insight
    Public Class ExceptionFunctions

        Public Shared Function MessageStringFromException(ex As Exception) As String

            Return MessageStringFromException(ex, 500)

        End Function

        Public Shared Function MessageStringFromException(ex As Exception, maxChars As Integer) As String

            Return MessageStringFromException(ex, maxChars, 0)

        End Function

        Public Shared Function MessageStringFromException(ex As Exception, maxChars As Integer, startException As Integer) As String

            Return MessageStringFromException(ex, maxChars, startException, 99)

        End Function

        Public Shared Function MessageStringFromException(ex As Exception, maxChars As Integer, startIndex As Integer, count As Integer) As String
            Dim exMessage As String = ""
            ' Wrapping ex in an empty outer exception means the first InnerException step lands on
            ' ex itself at index 0. A null ex ends the loop at once and returns an empty string.
            Dim errorMessage As Exception = New Exception("", ex)
            Dim maxIndex As Integer = startIndex + count - 1
            For index As Integer = 0 To maxIndex
                errorMessage = errorMessage.InnerException
                If errorMessage Is Nothing Then
                    Exit For
                End If
                ' Exceptions before startIndex are walked past without being written. For example,
                ' startIndex 1 and count 2 give maxIndex 2, so ex is skipped and its next two
                ' inner exceptions are kept.
                If index >= startIndex AndAlso index <= maxIndex Then
                    If Not exMessage = "" Then
                        exMessage = exMessage & System.Environment.NewLine & System.Environment.NewLine
                    End If
                    exMessage = exMessage & Left(errorMessage.Message, maxChars)
                    ' A period is added unless the text already ends with one or the full message
                    ' spans several lines.
                    If Not exMessage.EndsWith(".") AndAlso
                        Not errorMessage.Message.Contains(System.Environment.NewLine) Then
                        exMessage = exMessage & "."
                    End If
                End If
            Next

            Return exMessage
        End Function
    End Class
End Namespace
