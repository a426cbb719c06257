Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight.Configuration
''' <summary>
''' Converts formula text between the user's Excel culture (its decimal and list separators) and
''' the default (invariant) culture that saved values use. Text in quotes is left alone.
''' </summary>
Public Class ExcelFormulaStringConverter

    Private ReadOnly _worksheet As IWorksheet

    Public Sub New(worksheet As IWorksheet, forceShowNames As Boolean)
        _worksheet = worksheet
        Me.ForceShowNames = forceShowNames
    End Sub

    Public ReadOnly Property ForceShowNames As Boolean

    Private Function LocalSeparators() As (DecimalSeparator As String, ListSeparator As String)
        Dim application = ExcelProviders.Application
        ' Excel's decimal separator is the system's (the thread culture's).
        Dim decimalSeparator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim listSeparator As String = Nothing
        Try
            If application IsNot Nothing Then
                listSeparator = CStr(application.International(XlApplicationInternational.xlListSeparator))
            End If
        Catch ex As Exception
            ' An application without international settings uses the thread's culture.
        End Try
        If String.IsNullOrEmpty(listSeparator) Then listSeparator = Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
        Return (decimalSeparator, listSeparator)
    End Function

    ''' <summary>Formula text of the user's culture in the default culture ("." and ",").</summary>
    Public Function ToDefaultCulture(formula As String) As String
        Dim local = LocalSeparators()
        Return Swap(formula, local.DecimalSeparator, ".", local.ListSeparator, ",")
    End Function

    ''' <summary>Formula text of the default culture in the user's culture.</summary>
    Public Function ToLocalCulture(formula As String) As String
        Dim local = LocalSeparators()
        Return Swap(formula, ".", local.DecimalSeparator, ",", local.ListSeparator)
    End Function

    Private Shared Function Swap(formula As String, fromDecimal As String, toDecimal As String, fromList As String, toList As String) As String
        If String.IsNullOrEmpty(formula) OrElse (fromDecimal = toDecimal AndAlso fromList = toList) Then Return formula
        Dim result As New Text.StringBuilder(formula.Length)
        Dim inQuotes As Boolean = False
        Dim i As Integer = 0
        While i < formula.Length
            Dim c As Char = formula(i)
            If c = """"c Then
                inQuotes = Not inQuotes
                result.Append(c)
            ElseIf Not inQuotes AndAlso String.CompareOrdinal(formula, i, fromList, 0, fromList.Length) = 0 Then
                result.Append(toList)
                i += fromList.Length - 1
            ElseIf Not inQuotes AndAlso String.CompareOrdinal(formula, i, fromDecimal, 0, fromDecimal.Length) = 0 Then
                result.Append(toDecimal)
                i += fromDecimal.Length - 1
            Else
                result.Append(c)
            End If
            i += 1
        End While
        Return result.ToString()
    End Function

End Class
End Namespace
