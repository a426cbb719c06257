' Converts the text a user types for a value into the form used to show it for input and to save
' it. FormatForInput first gets a default-culture formula from FormatForSave and evaluates it with
' the Excel application. If that evaluation errors, it evaluates again with SpreadsheetGear. It
' then uses the result and the requested data type to decide whether to keep the input, quote it,
' or turn it into a number. The formula converter is built once per worksheet, and studio mode
' only changes how an empty evaluated result is handled.
Imports System.Text.RegularExpressions

Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Class ExcelUserValueConverter

#Region "Constructors"

    Public Sub New(ByVal worksheet As IWorksheet)
        ' Studio mode defaults to off.
        Me.New(worksheet, False)
    End Sub

    Public Sub New(ByVal worksheet As IWorksheet, insightStudioMode As Boolean)
        MyBase.New()
        ' Binds formula conversion to this worksheet, passing the shared ForceShowNames setting.
        _FormulaConverter = New ExcelFormulaStringConverter(worksheet, DataObject.ForceShowNames)

        Me.InsightStudioMode = insightStudioMode
    End Sub

#End Region

#Region "Properties"
    Private _FormulaConverter As ExcelFormulaStringConverter
    Public ReadOnly Property FormulaConverter() As ExcelFormulaStringConverter
        Get
            Return _FormulaConverter
        End Get
    End Property

    Private _InsightStudioMode As Boolean
    ''' <summary>
    ''' When true, an input that evaluates to an empty string is returned quoted with every "="
    ''' removed.
    ''' </summary>
    Private Property InsightStudioMode As Boolean
        Get
            Return _InsightStudioMode
        End Get
        Set(ByVal Value As Boolean)
            _InsightStudioMode = Value
        End Set
    End Property
#End Region

#Region "Public Methods"
    Public Function FormatForInput(ByVal inputValue As String, ByVal excelDataType As Interfaces.Excel.DataType) As String
        Dim CurrentValue As String = ""

        ' Null or empty input is returned unchanged, so it never reaches evaluation.
        If String.IsNullOrEmpty(inputValue) Then
            CurrentValue = inputValue
            Return CurrentValue
        End If

        Dim ErrorIdenticalToInput As Boolean = False
        Dim FormattedValue As String = FormatForSave(inputValue)
        Dim ResolvedValue As Object = ExcelProviders.Application.Evaluate(FormattedValue)
        ' The second evaluation supplies the error name; if the user typed exactly that name, the
        ' input is kept as typed further down.
        If UserValuesManager.IsError(ResolvedValue, False) Then
            ResolvedValue = ExcelProviders.SpreadsheetGearApplication.Evaluate(FormattedValue)
            Dim ErrorName As String = UserValuesManager.ResolveError(ResolvedValue).ToString

            If inputValue = ErrorName Then
                ErrorIdenticalToInput = True
            End If
        End If

        ' The branches are tested in order, so a range, collection or error result wins over the
        ' data-type checks below.
        If TypeOf ResolvedValue Is IRange Then
            CurrentValue = inputValue
        ElseIf TypeOf ResolvedValue Is ICollection OrElse (inputValue.StartsWith("{") AndAlso inputValue.EndsWith("}")) Then
            'Note the case of when the collection is entered as literal string
            If UserValuesManager.IsError(ResolvedValue, False) AndAlso inputValue.Length < 255 Then
                'In most cases the FormattedValue is equal to the ImputValue.
                'Regex magic (used below) can cause unpredictable editing to inputWith known user intent and so we don't perform
                'those operations if the user hasn't intended to input a collection. E.g ={1,2,3} is the same as typing 1,2,3 in Excel
                CurrentValue = inputValue

                ' Adds a missing opening quote to an array element that ends with a quote but does
                ' not start with one, so {abc",1} becomes {"abc",1}.
                Dim LiteralLookup As String = "([\,\{])((?:[^\r\n{},""][^""]+)"")"
                CurrentValue = Regex.Replace(CurrentValue, LiteralLookup, "$1""$2")
                ' Adds a missing closing quote; the atomic group stops at a comma or brace, and
                ' the lookahead skips literals that are already closed, so {"abc,1} becomes
                ' {"abc",1} while {"abc",1} is left alone.
                Dim CloseLiteralLookup As String = """(?>[^\r\n{},""]+)(?!\r?\n"")(?!"")"
                CurrentValue = Regex.Replace(CurrentValue, CloseLiteralLookup, "$0" & """")
            Else
                CurrentValue = inputValue
            End If
        ElseIf ErrorIdenticalToInput Then
            CurrentValue = inputValue
        ElseIf inputValue.StartsWith("""", StringComparison.Ordinal) And inputValue.EndsWith("""", StringComparison.Ordinal) Then
            'Used when the user is 100% certain of what they want
            '(Insight Base handles Default -> US -> Default conversion and Double quoted string literals are...
            'language independent). Note this is similar to ErrorIdenticalToInput
            CurrentValue = inputValue
        ElseIf excelDataType = Interfaces.Excel.DataType.Boolean AndAlso TypeOf (ResolvedValue) Is Boolean Then
            CurrentValue = inputValue
        Else
            ' For date types, any text that IsDate accepts is returned in double quotes as a
            ' literal.
            If excelDataType = Interfaces.Excel.DataType.Date OrElse excelDataType = Interfaces.Excel.DataType.DateTime Then
                If IsDate(inputValue) Then
                    CurrentValue = """" & inputValue & """"
                    Return CurrentValue
                End If
            End If

            ' For every type except String, text that parses as a number is returned as the
            ' Double's own string, so "2.50" comes back as 2.5.
            If excelDataType <> Interfaces.Excel.DataType.String Then
                Dim d As Double = 0
                If Configuration.String_ToDouble.TryToDouble(inputValue, d) Then
                    d = inputValue.ToDouble
                    CurrentValue = d.ToString
                    Return CurrentValue
                End If
            End If

            ' A reference is kept only when its fully qualified form resolves without an
            ' ExcelError; otherwise CurrentValue stays empty and the empty string is returned.
            If ExcelReferenceManager.ContainsReference(inputValue) Then
                ResolvedValue = ExcelReferenceManager.FullyQualifyReference(inputValue)
                ResolvedValue = UserValuesManager.ResolveValue(ResolvedValue, Interfaces.Excel.DataType.Variant, False)
                If TypeName(ResolvedValue) <> "ExcelError" Then
                    CurrentValue = inputValue
                End If
            ElseIf UserValuesManager.ContainsParameterToken(inputValue) Then
                CurrentValue = inputValue
            ElseIf Me.InsightStudioMode = True AndAlso String.IsNullOrEmpty(ResolvedValue.ToString) Then
                'Treat empty cells in InsightStudio
                CurrentValue = inputValue.ToString.Replace("=", "")
                CurrentValue = """" & CurrentValue & """"
            ElseIf excelDataType = Interfaces.Excel.DataType.String AndAlso TypeOf ResolvedValue Is String Then
                CurrentValue = inputValue
            Else
                ' Any remaining case is quoted as a literal, so abc becomes "abc".
                CurrentValue = """" & inputValue & """"
            End If
        End If

        Return CurrentValue

    End Function

    ''' <summary>
    ''' Prefixes "=" to the value; a collection result is rebuilt as an array literal joined with
    ''' the configured column separator, and anything else is converted to the default culture.
    ''' </summary>
    Public Function FormatForSave(ByVal value As String) As String

        'Notes:
        'This function is an equivalent of the Insight Base function ToDefaultCulture
        Dim CurrentValue As String = "=" & value

        Try
            Dim iSValue As Object = UserValuesManager.ResolveValue(CurrentValue, Interfaces.Excel.DataType.Variant, True)

            If TypeOf iSValue Is ICollection Then
                Dim iSCollection As ICollection = CType(iSValue, ICollection)
                CurrentValue = String.Format("={{{0}}}",
                                             iSCollection.ToCSVString(True,
                                                                      Integer.MaxValue,
                                                                      ApplicationInformation.ArrayColumnSeparator,
                                                                      "Nothing"))
            Else
                CurrentValue = FormulaConverter.ToDefaultCulture(CurrentValue)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            Trace.WriteLine(String.Format("Unable to convert text to Save - '{0}'", value))
        End Try
        Return CurrentValue
    End Function

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Strips any existing double quotes and then applies them again through the string extensions.
    ''' </summary>
    Private Function ReplaceQuotes(value As String) As String
        value = value.RemoveDoubleQuotes().ApplyDoubleQuotes()

        Return value

    End Function

#End Region

End Class
End Namespace
