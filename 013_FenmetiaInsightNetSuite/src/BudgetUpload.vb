Imports Fenmetia.Insight.NetSuite.WebServices

''' <summary>
''' An individual budget to be uploaded.
''' </summary>
Public NotInheritable Class BudgetUpload
    ''' <summary>
    ''' Placeholder meaning no value for an optional dimension. See RemoveIgnoreText.
    ''' </summary>
    Private Const IGNORE_VALUE As String = "- None -"
    Private _AccountCode As String
    Private _AccountName As String
    Private _CategoryName As String
    Private _ClassName As String
    Private _CustomerName As String
    Private _DepartmentName As String
    Private _LocationName As String
    Private _PeriodName As String
    Private _SubsidiaryName As String
    Private _JobName As String
    Private _ItemName As String
    ''' <summary>
    ''' Stored as given, since the constructor does not require a value.
    ''' </summary>
    Private _Value As Double?
    Private _SheetName As String
    Private _CustomSegments As IEnumerable(Of CustomSegmentDefinition)

    ''' <summary>
    ''' Creates a new instance of the Budget record.
    ''' </summary>
    ''' <param name="subsidiaryName">The name of the Subsidiary to upload for.</param>
    ''' <param name="budgetCategoryName">The name of the Budget Category (Exchange/Planning) to upload for.</param>
    ''' <param name="periodName">The name of a <see cref="Period"/> to save the budget to.</param>
    ''' <param name="accountName">The name of the Account to save the budget to. Either <paramref name="accountName"/> or <paramref name="accountCode"/> must be specified.</param>
    ''' <param name="accountCode">The name of the Account to save the budget to. Either <paramref name="accountName"/> or <paramref name="accountCode"/> must be specified.</param>
    ''' <param name="departmentName">The name of the Department to upload for. Optional.</param>
    ''' <param name="className">The name of the Class to upload for. Optional.</param>
    ''' <param name="customerName">The name of the Customer to upload for. Optional.</param>
    ''' <param name="locationName">The name of the Location to upload for. Optional.</param>
    ''' <param name="jobName">The name of the Job to upload for. Optional.</param>
    ''' <param name="itemName">The name of the Item to upload for. Optional.</param>
    ''' <param name="value">The amount to upload for this budget item.</param>
    ''' <param name="sheetName">The name of the Worksheet this budget was found on.</param>
    Public Sub New(ByVal subsidiaryName As String, ByVal budgetCategoryName As String, ByVal periodName As String, ByVal accountName As String, ByVal accountCode As String, ByVal departmentName As String, ByVal className As String, ByVal customerName As String, ByVal locationName As String, ByVal jobName As String, ByVal itemName As String, ByVal customSegments As IEnumerable(Of CustomSegmentDefinition), ByVal value As Nullable(Of Double), ByVal sheetName As String)
        If String.IsNullOrEmpty(periodName) Then Throw New ArgumentNullException(My.Resources.Messages.Period_Not_Specified)
        ' Exactly one of account name and account code must be given. Giving neither throws here,
        ' and giving both throws below.
        If String.IsNullOrEmpty(accountName) AndAlso String.IsNullOrEmpty(accountCode) Then Throw New ArgumentNullException(My.Resources.Messages.Account_Not_Specified)
        If Not String.IsNullOrEmpty(accountName) AndAlso Not String.IsNullOrEmpty(accountCode) Then Throw New ArgumentException(My.Resources.Messages.Account_Name_Or_Number_Not_Both)

        ' These four values are trimmed only, so a literal "- None -" is kept as a name.
        _SubsidiaryName = TrimIfNotNull(subsidiaryName)
        _AccountName = TrimIfNotNull(accountName)
        _AccountCode = TrimIfNotNull(accountCode)
        _PeriodName = TrimIfNotNull(periodName)
        ' Optional dimensions treat "- None -" as blank, so "  - None - " becomes an empty string.
        ' The match is case-sensitive, so "- none -" is kept.
        _CategoryName = RemoveIgnoreText(budgetCategoryName)
        _ClassName = RemoveIgnoreText(className)
        _DepartmentName = RemoveIgnoreText(departmentName)
        _CustomerName = RemoveIgnoreText(customerName)
        _LocationName = RemoveIgnoreText(locationName)
        _JobName = RemoveIgnoreText(jobName)
        _ItemName = RemoveIgnoreText(itemName)
        ' A missing or empty list becomes a new empty list, so CustomSegments is never Nothing and
        ' GetBudgetKey can read it.
        _CustomSegments = If(customSegments IsNot Nothing AndAlso customSegments.Any(),
            customSegments,
            New List(Of CustomSegmentDefinition))

        _CustomSegments = CustomSegments.Select(Function(cs) New CustomSegmentDefinition With {.Name = cs.Name, .Value = RemoveIgnoreText(cs.Value), .CustomFieldType = cs.CustomFieldType}).ToList()
        _Value = value
        ' The sheet name is stored untrimmed and may be Nothing.
        _SheetName = sheetName
    End Sub

    ''' <summary>
    ''' The name of the Account to save the budget to.
    ''' </summary>
    Public ReadOnly Property AccountCode As String
        Get
            Return _AccountCode
        End Get
    End Property
    ''' <summary>
    ''' The name of the Account to save the budget to.
    ''' </summary>
    Public ReadOnly Property AccountName As String
        Get
            Return _AccountName
        End Get
    End Property
    ''' <summary>
    ''' The name of the Budget Category (Exchange/Planning) to upload for.
    ''' </summary>
    Public ReadOnly Property CategoryName As String
        Get
            Return _CategoryName
        End Get
    End Property
    ''' <summary>
    ''' The name fo the Class to upload for.
    ''' </summary>
    Public ReadOnly Property ClassName As String
        Get
            Return _ClassName
        End Get
    End Property
    ''' <summary>
    ''' The name fo the Customer to upload for.
    ''' </summary>
    Public ReadOnly Property CustomerName As String
        Get
            Return _CustomerName
        End Get
    End Property
    ''' <summary>
    ''' The name fo the Department to upload for.
    ''' </summary>
    Public ReadOnly Property DepartmentName As String
        Get
            Return _DepartmentName
        End Get
    End Property
    ''' <summary>
    ''' The name fo the Location to upload for.
    ''' </summary>
    Public ReadOnly Property LocationName As String
        Get
            Return _LocationName
        End Get
    End Property
    ''' <summary>
    ''' The name of a <see cref="Period"/> to save the budget to.
    ''' </summary>
    Public ReadOnly Property PeriodName As String
        Get
            Return _PeriodName
        End Get
    End Property
    ''' <summary>
    ''' The name fo the Subsidiary to upload for.
    ''' </summary>
    Public ReadOnly Property SubsidiaryName As String
        Get
            Return _SubsidiaryName
        End Get
    End Property
    ''' <summary>
    ''' The name fo the Job to upload for.
    ''' </summary>
    Public ReadOnly Property JobName As String
        Get
            Return _JobName
        End Get
    End Property
    ''' <summary>
    ''' The name fo the Item to upload for.
    ''' </summary>
    Public ReadOnly Property ItemName As String
        Get
            Return _ItemName
        End Get
    End Property
    ''' <summary>
    ''' The amount of the budget.
    ''' </summary>
    Public ReadOnly Property Value As Double?
        Get
            Return _Value
        End Get
    End Property
    ''' <summary>
    ''' The name of the worksheet this base was found ont.
    ''' </summary>
    Public ReadOnly Property SheetName As String
        Get
            Return _SheetName
        End Get
    End Property

    Public ReadOnly Property CustomSegments As IEnumerable(Of CustomSegmentDefinition)
        Get
            Return _CustomSegments
        End Get
    End Property

    ''' <summary>
    ''' Builds the key used to match budget entries by joining the fields with "|" in a fixed order.
    ''' It uses the year rather than the month, so all months of one year with the same dimensions
    ''' share a key. With subsidiary Sub1, category Plan, year Year1, account name Rent, calendar
    ''' Cal1 and nothing else, the key is "Sub1|Plan|Year1|Rent||||||||Cal1|".
    ''' </summary>
    Friend Function GetBudgetKey(period As Period) As String

        ' Segment values come after the calendar name in list order, so the same segments in a
        ' different order give a different key.
        Dim customSegmentValues = CustomSegments.Select(Function(cs) cs.Value)
        Return $"{SubsidiaryName}|" &
            $"{CategoryName}|" &
            $"{period.YearPeriodName}|" &
            $"{AccountName}|" &
            $"{AccountCode}|" &
            $"{DepartmentName}|" &
            $"{ClassName}|" &
            $"{LocationName}|" &
            $"{CustomerName}|" &
            $"{JobName}|" &
            $"{ItemName}|" &
            $"{period.FiscalCalendarName}|" &
            $"{String.Join("|", customSegmentValues)}"
    End Function


    ''' <summary>
    ''' Trims the given text if it is not nothing or empty.
    ''' </summary>
    ''' <param name="text">Text.</param>
    ''' <returns>Trimmed value.</returns>
    Private Function TrimIfNotNull(ByVal text As String) As String
        ' Null, empty or whitespace-only input becomes an empty string, so the trimmed names are
        ' never Nothing.
        Return If(String.IsNullOrWhiteSpace(text), String.Empty, text.Trim)
    End Function

    ''' <summary>
    ''' Will remove "- None -" as an empty string.
    ''' </summary>
    ''' <param name="text">Text.</param>
    ''' <returns>Text with any empty values.</returns>
    Private Function RemoveIgnoreText(ByVal text As String) As String
        Dim TrimmedText = TrimIfNotNull(text)
        ' TrimmedText is never Nothing here, so Equals cannot throw. The comparison is ordinal and
        ' case-sensitive.
        If TrimmedText.Equals(IGNORE_VALUE) Then
            Return String.Empty
        Else
            Return TrimmedText
        End If
    End Function

End Class
