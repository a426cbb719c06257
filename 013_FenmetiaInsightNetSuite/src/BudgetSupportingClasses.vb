''' <summary>
''' Collects the outcome of a budget upload per sheet, keyed by sheet name, and rolls those outcomes
''' up into totals. Callers pass errors, web-service write responses or budget records to Add or
''' AddError. The private Add creates a BudgetUploadSheetResult the first time a sheet name is seen
''' and forwards each non-null collection to it. Each sheet result turns every unsuccessful write
''' response into an error taken from its first status detail, and it reports errors deduplicated by
''' message. The totals are recomputed by walking all sheets on every read.
''' </summary>
Public Class BudgetUploadResults

  Private _BudgetUploadSheetResults As New Dictionary(Of String, BudgetUploadSheetResult)
  Public ReadOnly Property BudgetUploadSheetResults As Dictionary(Of String, BudgetUploadSheetResult)
    Get
      Return _BudgetUploadSheetResults
    End Get
  End Property

  Private _IsCancelled As Boolean
  Public Property IsCancelled As Boolean
    Get
      Return _IsCancelled
    End Get
    Set(value As Boolean)
      _IsCancelled = value
    End Set
  End Property

  ''' <summary>
  ''' Uses each sheet's deduplicated Errors, so a repeated message counts once per sheet but again
  ''' on every other sheet where it occurs.
  ''' </summary>
  Public ReadOnly Property TotalErrorCount As Integer
    Get

      Dim result As Integer = 0
      For Each sheet In BudgetUploadSheetResults.Values
        result += Aggregate uploadError In sheet.Errors Into Count()
      Next

      Return result

    End Get
  End Property

  ''' <summary>
  ''' Counts only write responses whose status reports success, so errors added directly through
  ''' AddError never lower this total.
  ''' </summary>
  Public ReadOnly Property TotalSuccessCount As Integer
    Get

      Dim result As Integer = 0
      For Each sheet In BudgetUploadSheetResults.Values
        result += sheet.SuccessCount
      Next

      Return result

    End Get
  End Property

  ''' <summary>
  ''' Counts stored budget records whether or not their writes succeeded.
  ''' </summary>
  Public ReadOnly Property TotalBudgetCount As Integer
    Get
      Return BudgetUploadSheetResults.Values.Sum(Function(item) item.BudgetRecords.Count)
    End Get
  End Property

  Public ReadOnly Property SheetCount As Integer
    Get
      Return BudgetUploadSheetResults.Count
    End Get
  End Property

  ''' <summary>
  ''' Errors added this way are always typed "Error", and the call creates the sheet entry if it is
  ''' new.
  ''' </summary>
  Public Sub AddError(sheetName As String, code As Integer, codeName As String, message As String)

    Dim uploadSheetError As New BudgetUploadError
    uploadSheetError.Code = code
    uploadSheetError.CodeName = codeName
    uploadSheetError.Message = message
    uploadSheetError.Type = "Error"

    Add(sheetName, {uploadSheetError})

  End Sub

  Public Sub Add(sheetName As String, writeResponses As IEnumerable(Of WebServices.WriteResponse), budgetRecords As IEnumerable(Of WebServices.Budget))
    Add(sheetName, Nothing, writeResponses, budgetRecords)
  End Sub

  Public Sub Add(sheetName As String, errors As IEnumerable(Of BudgetUploadError))
    Add(sheetName, errors, Nothing, Nothing)
  End Sub

  Private Sub Add(sheetName As String, errors As IEnumerable(Of BudgetUploadError), writeResponses As IEnumerable(Of WebServices.WriteResponse), budgetRecords As IEnumerable(Of WebServices.Budget))

    ' Empty or whitespace names are rejected with ArgumentNullException as well, even when only
    ' errors are being added.
    If String.IsNullOrWhiteSpace(sheetName) Then
      Throw New ArgumentNullException("sheetName")
    End If

    Dim sheetResult As BudgetUploadSheetResult = Nothing
    ' The dictionary uses the default string comparer, which is case-sensitive, so "Sheet1" and
    ' "sheet1" become separate results.
    If Not BudgetUploadSheetResults.TryGetValue(sheetName, sheetResult) Then
      BudgetUploadSheetResults.Add(sheetName, New BudgetUploadSheetResult(sheetName))
      sheetResult = BudgetUploadSheetResults.Item(sheetName)
    End If

    ' The public overloads pass Nothing for the parts they don't supply, and those parts are
    ' skipped here.
    If Not errors Is Nothing Then
      sheetResult.AddErrors(errors)
    End If

    If Not writeResponses Is Nothing Then
      sheetResult.AddWriteResponses(writeResponses)
    End If

    If Not budgetRecords Is Nothing Then
      sheetResult.AddBudgetRecords(budgetRecords)
    End If


  End Sub

End Class

''' <summary>
''' Holds one sheet's raw errors, write responses and budget records, and derives its counts from
''' them.
''' </summary>
Public Class BudgetUploadSheetResult

  Public Sub New(sheetName As String)
    If String.IsNullOrWhiteSpace(sheetName) Then
      Throw New ArgumentNullException("sheetName")
    End If
    _SheetName = sheetName
  End Sub

  Public ReadOnly Property Errors As IEnumerable(Of BudgetUploadError)
    Get

      ' The first error for each message is kept, in order of first appearance, so messages A, B,
      ' A yield A and then B. The result is evaluated again on each enumeration.
      Return _errors.
            GroupBy(Function(item) item.Message).
            Distinct().
            Select(Function(item) item.ElementAtOrDefault(0))
    End Get
  End Property

  Private ReadOnly Property WriteResponses As IEnumerable(Of WebServices.WriteResponse)
    Get
      Return _writeResponses
    End Get
  End Property

  Public ReadOnly Property BudgetRecords As IEnumerable(Of WebServices.Budget)
    Get
      Return _budgetRecords
    End Get
  End Property

  Public ReadOnly Property SuccessCount As Integer
    Get
      Return Aggregate writeResponse In WriteResponses
             Where writeResponse.status.isSuccess Into Count()
    End Get
  End Property

  Private _SheetName As String
  Public ReadOnly Property SheetName As String
    Get
      Return _SheetName
    End Get
  End Property

  Public Sub AddBudgetRecords(budgetRecords As IEnumerable(Of WebServices.Budget))
    If budgetRecords Is Nothing Then
      Throw New ArgumentNullException("budgetRecords")
    End If
    _budgetRecords.AddRange(budgetRecords)
  End Sub

  Public Sub AddWriteResponses(webservicesWriteResponses As IEnumerable(Of WebServices.WriteResponse))
    If webservicesWriteResponses Is Nothing Then
      Throw New ArgumentNullException("webservicesWriteResponses")
    End If
    ' Every response is kept for SuccessCount. Each failed response is also recorded as an error,
    ' and the sequence is enumerated twice.
    _writeResponses.AddRange(webservicesWriteResponses)
    For Each wr In webservicesWriteResponses
      If Not wr.status.isSuccess Then
        AddNetSuiteError(wr)
      End If
    Next
  End Sub

  Private _writeResponses As New List(Of WebServices.WriteResponse)
  Private _budgetRecords As New List(Of WebServices.Budget)
  Private _errors As New List(Of BudgetUploadError)

  ''' <summary>
  ''' There is no null check here, because the only caller in this file already skips Nothing.
  ''' </summary>
  Public Sub AddErrors(budgetUploadErrors As IEnumerable(Of BudgetUploadError))
    _errors.AddRange(budgetUploadErrors)
  End Sub

  Private Sub AddNetSuiteError(writeResponse As WebServices.WriteResponse)
    ' Only the first status detail is read and any others are ignored. Code holds the enum's
    ' numeric value and CodeName holds its name.
    Dim NetSuiteError As WebServices.StatusDetail = writeResponse.status.statusDetail(0)
    Dim tmpGetStatusDetailTypeString = GetStatusDetailTypeString(NetSuiteError.type)
    AddError(CInt(NetSuiteError.code), NetSuiteError.code.ToString, NetSuiteError.message, tmpGetStatusDetailTypeString)
  End Sub

  Private Sub AddError(code As Integer, codeName As String, message As String, type As String)
    Dim sheetError As New BudgetUploadError
    sheetError.Code = code
    sheetError.CodeName = codeName
    sheetError.Message = message
    sheetError.Type = type
    _errors.Add(sheetError)
  End Sub

  ''' <summary>
  ''' Status detail types other than these three map to an empty string.
  ''' </summary>
  Private Function GetStatusDetailTypeString(typ As WebServices.StatusDetailType)
    Dim s As String = ""
    Select Case typ
      Case WebServices.StatusDetailType.ERROR
        s = "Error"
      Case WebServices.StatusDetailType.INFO
        s = "Info"
      Case WebServices.StatusDetailType.WARN
        s = "Warning"
    End Select
    Return s
  End Function

End Class

''' <summary>
''' Type holds "Error", "Info", "Warning" or an empty string, as set by the AddError methods above.
''' </summary>
Public Class BudgetUploadError
  Property Type As String
  Property Code As Integer
  Property CodeName As String
  Property Message As String
End Class
