' Collects upload outcomes per sheet name. UploadResults keeps one UploadSheetResult per sheet,
' creating it on first use, and passes it either caller-built UploadError items or batches of web
' service WriteResponse objects. Each UploadSheetResult keeps every response for counting
' successes. It also turns each failed response into an UploadError, built from that response's
' first status detail. Totals across sheets are recomputed from the stored lists on every read,
' and Reset empties the map and clears the cancelled flag so the instance can be reused.
Imports Fenmetia.Insight.NetSuite.WebServices
Imports System.Web.Services.Protocols


Public Class UploadResults
	''' <summary>
	''' Keyed by sheet name with the default case-sensitive comparer, so "Sheet1" and "sheet1"
	''' become separate entries.
	''' </summary>
	Private _UploadSheetResults As Dictionary(Of String, UploadSheetResult)
	Public Sub New()
		_UploadSheetResults = New Dictionary(Of String, UploadSheetResult)
	End Sub
	Public ReadOnly Property UploadSheetResults() As Dictionary(Of String, UploadSheetResult)
		Get
			Return _UploadSheetResults
		End Get
	End Property
	Public Property IsCancelled() As Boolean
		Get
			Return _IsCancelled
		End Get
		Set(ByVal value As Boolean)
			_IsCancelled = value
		End Set
	End Property
	Private _IsCancelled As Boolean
	Public ReadOnly Property TotalErrorCount() As Integer
		Get
			Dim retVal As Integer = 0
			For Each sheetResult As UploadSheetResult In UploadSheetResults.Values
				' Errors is deduplicated by message, so a sheet with three failures sharing one
				' message adds 1 here, not 3.
				retVal += sheetResult.Errors.Count()
			Next
			Return retVal
		End Get
	End Property
	Public ReadOnly Property TotalSuccessCount() As Integer
		Get
			Dim retVal As Integer = 0
			For Each sheetResult As UploadSheetResult In UploadSheetResults.Values
				retVal += sheetResult.SuccessCount
			Next
			Return retVal
		End Get
	End Property
	Public ReadOnly Property SheetCount() As Integer
		Get
			Return UploadSheetResults.Count
		End Get
	End Property

	Public Sub AddError(sheetName As String, ByVal code As Integer, ByVal codeName As String, ByVal message As String)
		Dim newError As New UploadError() With {
			.Code = code,
			.CodeName = codeName,
			.Message = message,
			.Type = "Error"
		}

		' Goes through the shared Add path, which creates the sheet entry if it is missing and
		' throws for a blank sheet name.
		Me.Add(sheetName, New UploadError() {newError})
	End Sub

	Public Sub Add(sheetName As String, writeResponses As IEnumerable(Of WriteResponse))
		Me.Add(sheetName, Nothing, writeResponses)
	End Sub

	Public Sub Add(sheetName As String, errors As IEnumerable(Of UploadError))
		Me.Add(sheetName, errors, Nothing)
	End Sub

	Private Sub Add(sheetName As String, errors As IEnumerable(Of UploadError), writeResponses As IEnumerable(Of WriteResponse))
		If String.IsNullOrWhiteSpace(sheetName) Then
			Throw New ArgumentNullException("sheetName")
		End If

		Dim sheetResult As UploadSheetResult = Nothing
		' The first write for a sheet creates its result; later writes under the same name append
		' to that result.
		If Not UploadSheetResults.TryGetValue(sheetName, sheetResult) Then
			UploadSheetResults.Add(sheetName, New UploadSheetResult(sheetName))
			sheetResult = UploadSheetResults(sheetName)
		End If

		If errors IsNot Nothing Then
			sheetResult.AddErrors(errors)
		End If

		If writeResponses IsNot Nothing Then
			sheetResult.AddWriteResponses(writeResponses)
		End If
	End Sub

	Public Sub Reset()
		If UploadSheetResults.Count > 0 Then
			UploadSheetResults.Clear()
		End If

		' The cancelled flag is cleared along with the results, so a reused instance starts fresh.
		Me.IsCancelled = False
	End Sub
End Class

Public Class UploadSheetResult
	Public Sub New(sheetName As String)
		If (String.IsNullOrWhiteSpace(sheetName)) Then
			Throw New ArgumentNullException("sheetName")
		End If

		_SheetName = sheetName
	End Sub

	Public ReadOnly Property Errors() As IEnumerable(Of UploadError)
		Get
			' Groups errors by message and keeps the first error of each group, in first-seen
			' order; for example, messages A, B, A yield two errors, A and then B.
			Return _errors.GroupBy(Function(item) item.Message).Distinct().Select(Function(item) item(0))
		End Get
	End Property

	Private ReadOnly Property WriteResponses() As IEnumerable(Of WriteResponse)
		Get
			Return _writeResponses
		End Get
	End Property

	Private ReadOnly _writeResponses As New List(Of WriteResponse)
	Private ReadOnly _errors As New List(Of UploadError)
	Public ReadOnly Property SuccessCount() As Integer
		Get
			' Counts over every stored response, so a failed response counts toward Errors but
			' never here.
			Return WriteResponses.Where(Function(response) response.status.isSuccess).Count()
		End Get
	End Property

	Public ReadOnly Property SheetName() As String
		Get
			Return _SheetName
		End Get
	End Property
	Private _SheetName As String

	Public Sub AddWriteResponses(webservicesWriteResponses As IEnumerable(Of WriteResponse))
		If webservicesWriteResponses Is Nothing Then
			Throw New ArgumentNullException("webservicesWriteResponses")
		End If

		' All responses are kept for SuccessCount before the failures are copied into the error
		' list.
		_writeResponses.AddRange(webservicesWriteResponses)

		' add unsuccessful responses to _errors lists
		For Each response As WriteResponse In webservicesWriteResponses
			If Not response.status.isSuccess Then
				AddNetSuiteError(response)
			End If
		Next
	End Sub

	Public Sub AddErrors(uploadErrors As IEnumerable(Of UploadError))
		_errors.AddRange(uploadErrors)
	End Sub

	''' <summary>
	''' Builds one UploadError from the first status detail of a failed response: detail.code
	''' becomes the integer Code, its ToString text becomes CodeName, and the detail type text
	''' becomes Type.
	''' </summary>
	Private Sub AddNetSuiteError(response As WriteResponse)
		' Get the first status detail, ignoring other unsucessful status details if any for this writeResponse
		Dim detail As StatusDetail = response.status.statusDetail(0)

		' convert the detail type to text
		Dim type As Object = GetStatusDetailTypeString(detail.type)

		' add it to our errors list
		Me.AddError(detail.code, detail.code.ToString(), detail.message, type)
	End Sub

	''' <summary>
	''' Unlike UploadResults.AddError, which always sets Type to "Error", this takes the type text
	''' from the caller.
	''' </summary>
	Private Sub AddError(ByVal code As Integer, ByVal codeName As String, ByVal message As String, ByVal type As String)
		Dim newError As New UploadError() With {
			.Code = code,
			.CodeName = codeName,
			.Message = message,
			.Type = type
		}
		_errors.Add(newError)
	End Sub

	''' <summary>
	''' Maps ERROR, INFO and WARN to display text; any other value returns an empty string.
	''' </summary>
	Private Function GetStatusDetailTypeString(typ As StatusDetailType)
		Dim retVal As String = ""
		Select Case typ
			Case StatusDetailType.ERROR
				retVal = "Error"
			Case StatusDetailType.INFO
				retVal = "Info"
			Case StatusDetailType.WARN
				retVal = "Warning"
		End Select
		Return retVal
	End Function
End Class

Public Class UploadError
	Public Property Type() As String
		Get
			Return _Type
		End Get
		Set(ByVal value As String)
			_Type = value
		End Set
	End Property

	Private _Type As String
	Public Property Code() As Integer
		Get
			Return _Code
		End Get
		Set(ByVal value As Integer)
			_Code = value
		End Set
	End Property

	Private _Code As Integer
	Public Property CodeName() As String
		Get
			Return _CodeName
		End Get
		Set(ByVal value As String)
			_CodeName = value
		End Set
	End Property

	Private _CodeName As String
	Public Property Message() As String
		Get
			Return _Message
		End Get
		Set(ByVal value As String)
			_Message = value
		End Set
	End Property

	Private _Message As String
End Class
