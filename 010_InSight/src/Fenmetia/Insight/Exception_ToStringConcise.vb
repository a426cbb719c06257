' Shortens an exception's text by removing directory information from stack-trace file paths and
' keeping only the file name. Each line is rebuilt in order, and only lines that hold a rooted
' path between the two delimiters are changed.
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Module Exception_ToStringConcise
    Private Const pathPrefix As String = " in "
    Private Const pathSuffix As String = ":line"
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToStringConcise(target As Exception) As String
        Dim iString As String = target.ToString
        If Not String.IsNullOrWhiteSpace(iString) Then
            'Split into lines
            Dim iArray As IEnumerable(Of String) = iString.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            iString = String.Empty
            ' Splitting on the CR and LF characters separately, with empty entries removed, drops
            ' blank lines, and each kept line is appended with one Environment.NewLine.
            For Each line In iArray
                'Create a path without directory info
                If line.Contains(pathPrefix) AndAlso line.Contains(pathSuffix) Then
                    Dim filePath As String = line.Substring(line.IndexOf(pathPrefix) + pathPrefix.Length, line.IndexOf(pathSuffix) - line.IndexOf(pathPrefix) - pathPrefix.Length)
                    If Not filePath.ToCharArray.Contains(System.IO.Path.GetInvalidPathChars) AndAlso System.IO.Path.IsPathRooted(filePath) Then
                        line = line.Replace(filePath, System.IO.Path.GetFileName(filePath))
                    End If
                End If
                iString += line & Environment.NewLine
            Next
        End If
        ' Nothing-free input that is empty or only whitespace comes back unchanged.
        Return iString
    End Function

End Module
End Namespace
