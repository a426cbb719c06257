' Turns text a user typed into formula input for a worksheet. FormatForInput first runs the text
' through FormatForSave, which prefixes "=" and either rebuilds an array literal or converts the
' formula to the default culture. It then evaluates the result with the Excel application, falling
' back to the SpreadsheetGear application when that gives an error. From the evaluated value and
' the requested DataType it decides whether the text stays as typed or is wrapped in double quotes
' as a string literal.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight.Configuration
Public Class ExcelUserValueConverter
    Private _FormulaConverter As ExcelFormulaStringConverter
    Private _ArrayColumnSeparator As String

    ''' <summary>
    ''' The worksheet and forceShowNames go only to the formula converter; the separator is later
    ''' used by FormatForSave when it rebuilds arrays.
    ''' </summary>
    Sub New(worksheet As IWorksheet, insightStudioMode As Boolean, arrayColumnSeparator As String, forceShowNames As Boolean)
        _FormulaConverter = New ExcelFormulaStringConverter(worksheet, forceShowNames)
        Me.InsightStudioMode = insightStudioMode
        Me.ArrayColumnSeparator = arrayColumnSeparator
    End Sub

    Public ReadOnly Property FormulaConverter As ExcelFormulaStringConverter
        Get
            Return _FormulaConverter
        End Get
    End Property

    ''' <summary>
    ''' Formats the string for input in the best manner possible and returns the value.
    ''' </summary>
    ''' <returns>The inputValue parameter reformated into the best possible input</returns>
    ''' <remarks>This operation is non destructive and inputValue will not change</remarks>
    Public Function FormatForInput(inputValue As String, excelDataType As DataType) As String
        Dim returnValue As String = ""
        ' Null or empty input is returned unchanged, without any evaluation.
        If String.IsNullOrEmpty(inputValue) Then
            returnValue = inputValue
        Else
            Dim quoteErrorValues As Boolean = False
            Dim doubleValue As Double
            Dim formatedInputValue As String = FormatForSave(inputValue)
            Dim evalValue As Object = ExcelProviders.Application.Evaluate(formatedInputValue)
            ' When the input equals the error text the fallback evaluation resolves to, the user
            ' typed an error literal, and it is kept as typed further down.
            If UserValuesManager.IsError(evalValue, False) Then
                evalValue = ExcelProviders.SpreadsheetGearApplication.Evaluate(formatedInputValue)
                Dim errorText As String = UserValuesManager.ResolveError(evalValue).ToString()
                If inputValue = errorText Then
                    quoteErrorValues = True
                End If
            End If
            ' A value that evaluates to a range is a cell reference, so the text is kept as is.
            If TypeOf evalValue Is IRange Then
                returnValue = inputValue
            ElseIf TypeOf evalValue Is ICollection OrElse (inputValue.StartsWith("{") AndAlso inputValue.EndsWith("}")) Then
                If UserValuesManager.IsError(evalValue, False) AndAlso inputValue.Length < 255 Then
                    returnValue = inputValue
                    ' This adds a missing opening quote to an array element that only ends in a
                    ' quote, so {1,ab"} becomes {1,"ab"}.
                    Dim quotesToObliterate = "([\,\{])((?:[^\r\n{},""][^""]+)"")"
                    returnValue = Regex.Replace(returnValue, quotesToObliterate, "$1""$2")

                    ' This adds a missing closing quote to an element that only opens with one, so
                    ' {"ab,1} becomes {"ab",1}.
                    Dim quotesAtEndToCorrect = """(?>[^\r\n{},""]+)(?!\r?\n"")(?!"")"
                    returnValue = Regex.Replace(returnValue, quotesAtEndToCorrect, "$0""")
                Else
                    returnValue = inputValue
                End If
            ElseIf quoteErrorValues Then
                'Nothing to do should quote user input from above
                returnValue = inputValue
            ElseIf inputValue.StartsWith("""", StringComparison.Ordinal) And inputValue.EndsWith("""", StringComparison.Ordinal) Then
                returnValue = inputValue
            ElseIf excelDataType = DataType.Boolean AndAlso TypeOf evalValue Is Boolean Then
                returnValue = inputValue
            ElseIf (excelDataType = DataType.Date OrElse excelDataType = DataType.DateTime) AndAlso IsDate(inputValue) Then
                returnValue = """" & inputValue & """"
            ElseIf excelDataType <> DataType.String AndAlso inputValue.TryToDouble(doubleValue) Then
                doubleValue = inputValue.ToDouble

                returnValue = doubleValue.ToString
            ElseIf ExcelReferenceManager.ContainsReference(inputValue) Then
                evalValue = ExcelReferenceManager.FullyQualifyReference(inputValue)
                evalValue = UserValuesManager.ResolveValue(evalValue, DataType.Any, False)
                If TypeName(evalValue) <> "ExcelError" Then
                    returnValue = inputValue
                Else
                    returnValue = """" & inputValue & """"
                End If
            ElseIf UserValuesManager.ContainsParameterToken(inputValue) Then
                returnValue = inputValue
            ElseIf Me.InsightStudioMode AndAlso String.IsNullOrEmpty(evalValue.ToString) Then
                returnValue = inputValue.ToString.Replace("=", "")
                returnValue = """" & returnValue & """"
            ElseIf excelDataType = DataType.String AndAlso TypeOf evalValue Is String Then
                returnValue = inputValue
            Else
                ' Any other case is saved as a quoted string literal.
                returnValue = """" & inputValue & """"
            End If
        End If
        Return returnValue
    End Function
    Private Property ArrayColumnSeparator As String
        Get
            Return _ArrayColumnSeparator
        End Get
        Set(value As String)
            _ArrayColumnSeparator = value
        End Set
    End Property

    Private Property InsightStudioMode As Boolean

    Public Function FormatForSave(value As String) As String
        ' The "=" prefix makes the text evaluate as a formula; it is also what comes back if a
        ' COMException is raised.
        Dim returnValue As String = "=" & value
        Try
            Dim evalValue As Object = UserValuesManager.ResolveValue(returnValue, DataType.Any, True)
            If TypeOf evalValue Is ICollection Then
                Dim evalCollection = CType(evalValue, ICollection)
                ' A collection result is rebuilt as an array formula such as ={...}, with
                ' ArrayColumnSeparator between columns.
                returnValue = String.Format("={{{0}}}", evalCollection.ToCSVString(True, Int32.MaxValue, ArrayColumnSeparator, "Nothing", Nothing))
            Else
                returnValue = FormulaConverter.ToDefaultCulture(returnValue)
            End If
            Return returnValue
        Catch ex As COMException
            Trace.WriteLine(String.Format("Unable to convert text to Save - '{0}'", value))
            Return returnValue
        End Try
    End Function
End Class
End Namespace
