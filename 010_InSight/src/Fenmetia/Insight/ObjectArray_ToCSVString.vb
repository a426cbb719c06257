' Renders a two-dimensional object array as text, one line per first-dimension index, with
' elements separated by ", " and null elements written as "Nothing".
Imports System.Text

Namespace Fenmetia.Insight
    Module ObjectArray_ToCSVString

        ''' <summary>
        ''' Returns a CSV (comma-separated) string for the object array target.
        ''' </summary>
        ''' <returns></returns>
        Public Function ToCSVString(ByVal target As Object(,)) As String

            Dim result As New StringBuilder

            For i As Integer = target.GetLowerBound(0) To target.GetUpperBound(0)

                For j As Integer = target.GetLowerBound(1) To target.GetUpperBound(1)

                    Dim element = target(i, j)

                    If element Is Nothing Then
                        result.Append("Nothing")
                    Else
                        result.Append(element.ToString)
                    End If

                    result.Append(", ")

                Next

                ' Drops the ", " appended after the row's last element, so a row {1, 2} becomes
                ' "1, 2".
                If result.Length > 1 Then
                    result.Remove(result.Length - 2, 2)
                End If

                result.Append(Environment.NewLine)

            Next

            ' Removes the final line break, so the text ends with the last row instead of an empty
            ' line.
            If result.Length > 0 Then
                result.Remove(result.Length - Environment.NewLine.Length, Environment.NewLine.Length)
            End If

            Return result.ToString

        End Function

    End Module
End Namespace
