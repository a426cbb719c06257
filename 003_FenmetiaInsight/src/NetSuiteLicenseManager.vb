' Tracks each user's license sessions as rows in a NetSuite custom record table, reached through
' SuiteTalk web-service calls, and implements the license manager's begin, end and user-count
' operations. Each operation builds a fresh web service object, logs in, picks either the legacy
' table or the current table, and works on the caller's session row found by the session's unique
' id. It then logs out in a Finally block. BeginSession must run first, because it stores the
' credentials and session info that the other two reuse and records which table it found.
' Concurrency-limit SOAP faults are swallowed for a limited window tracked in
' _concurrencyErrorTime, and two nested classes map the same logical columns onto each table's
' field script ids.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Fenmetia.Insight.NetSuite
Imports Fenmetia.Insight.NetSuite.WebServices

Public NotInheritable Class NetSuiteLicenseManager
	Implements Configuration.ILicenseManager

	''' <summary>
	''' Appears only in the error message thrown when neither table exists.
	''' </summary>
	Private Const LICENSE_BUNDLE_NAME As String = "Solution 7 - Excel Financial Reporting"
	Private Const LICENSE_TABLE_NAME As String = "Solution 7 Sessions"
	''' <summary>
	''' Looked up before LICENSE_TABLE_NAME in BeginSession, so an account that has both tables
	''' writes its sessions to the legacy one.
	''' </summary>
	Private Const LEGACY_LICENSE_TABLE_NAME As String = "SmartView Sessions"

	''' <summary>
	''' Minutes; TryHandleLicenseConcurrencyException compares the first fault's time with Now minus
	''' this value.
	''' </summary>
	Private Const CONCURRENCY_THRESHOLD As Integer = 15

	''' <summary>
	''' Set by BeginSession and read later for the unique id, user name, version, machine name and
	''' command timeout.
	''' </summary>
	Private _sessionInfo As Configuration.LicenseSessionInfo
	''' <summary>
	''' Nothing until BeginSession builds it; GetUserCount throws InvalidOperationException while it
	''' is Nothing.
	''' </summary>
	Private _webserviceCredentials As NetSuiteWebServiceCredential
	Private _smartViewFieldNames As INetSuiteLicenceTableFieldNames = New SmartViewSessionsFieldNames()
	Private _fenmetiaFieldNames As INetSuiteLicenceTableFieldNames = New FenmetiaSessionsFieldNames()
	''' <summary>
	''' Time of the first concurrency fault in the current run of consecutive ones. It is cleared
	''' after any operation that finishes its work, and whenever an exception is not tolerated.
	''' </summary>
	Private _concurrencyErrorTime As DateTime? = Nothing

	''' <summary>
	''' Set as soon as a table is found, before any record is written, so a later failure still
	''' leaves the choice for EndSession. EndSession does nothing while this is None.
	''' </summary>
	Private _netsuiteLicenseTable As NetSuiteLicenseTable = NetSuiteLicenseTable.None

	Private Enum NetSuiteLicenseTable
		None
		Legacy
		Current
	End Enum

	Private Sub BeginSession(sessionInfo As Configuration.LicenseSessionInfo) Implements Configuration.ILicenseManager.BeginSession
		'Get the parameters from the connection
		With sessionInfo.Connection
			' Null-conditional access makes a parameter whose Item, UserValue or Value is Nothing
			' come through as Nothing instead of throwing.
			_webserviceCredentials = New NetSuiteWebServiceCredential(
				webServiceUrl:=If(.Parameters.Item("NetSuiteWebServiceUrl")?.UserValue?.Value?.ToString(), Nothing),
				systemUrl:=If(.Parameters.Item("NetSuiteUrl")?.UserValue?.Value?.ToString(), Nothing),
				userName:=.UserName, password:=.DecryptedPassword,
				accountNumber:=If(.Parameters.Item("NetSuiteAccountNo")?.UserValue?.Value?.ToString(), Nothing),
				roleId:=If(.Parameters.Item("NetSuiteRoleId")?.UserValue?.Value?.ToString(), Nothing),
				consumerKey:=If(.Parameters.Item("NetSuiteConsumerKey")?.UserValue?.Value?.ToString(), Nothing),
				consumerSecret:=If(.Parameters.Item("NetSuiteConsumerSecret")?.UserValue?.Value?.ToString(), Nothing),
				tokenId:=If(.Parameters.Item("NetSuiteTokenId")?.UserValue?.Value?.ToString(), Nothing),
				tokenSecret:=If(.Parameters.Item("NetSuiteTokenSecret")?.UserValue?.Value?.ToString(), Nothing),
				tokenError:=If(.Parameters.Item("NetSuiteTokenError")?.UserValue?.Value?.ToString(), Nothing))

			' Stored before any web call, because GetOrCreateUserSession and SetUserLoginAt read
			' _sessionInfo.
			_sessionInfo = sessionInfo

			'Create a web service object
			Dim nss As New NetSuiteWebService(_webserviceCredentials, .CommandTimeout)
			Try
				'Login
				nss.Login()

				Dim userSession As CustomRecord

				Dim legacyCustomization As CustomizationRef = NetSuiteCustomizations.GetCustomization(nss, LEGACY_LICENSE_TABLE_NAME)

				If legacyCustomization IsNot Nothing Then
					' The order here is get or create the row, stamp it as logged in, then prune
					' stale rows. Pruning runs after the write, so the caller's own row counts as
					' logged in when it has LoggedIn set to Yes.
					_netsuiteLicenseTable = NetSuiteLicenseTable.Legacy

					'Get or create the user session record
					userSession = GetOrCreateUserSession(nss, legacyCustomization)

					'Save the changes to the record
					SetUserLoginAt(nss, userSession, _smartViewFieldNames)

					'Clean up sessions
					CleanUpSessions(nss, legacyCustomization, _smartViewFieldNames)

				Else
					Dim customization As CustomizationRef = NetSuiteCustomizations.GetCustomization(nss, LICENSE_TABLE_NAME)

					If customization IsNot Nothing Then
						_netsuiteLicenseTable = NetSuiteLicenseTable.Current

						'Get or create the user session record
						userSession = GetOrCreateUserSession(nss, customization)

						'Save the changes to the record
						SetUserLoginAt(nss, userSession, _fenmetiaFieldNames)

						'Clean up sessions
						CleanUpSessions(nss, customization, _fenmetiaFieldNames)
					Else
						' The message names only the current table and bundle, even though the
						' legacy table was also checked.
						Throw New InvalidOperationException(String.Format("The custom record type '{0}' does not exist for '{1}'.  Please install the '{2}' bundle for this account and restart Excel.", LICENSE_TABLE_NAME, _webserviceCredentials.AccountNumber, LICENSE_BUNDLE_NAME))
					End If
				End If

				' Reached only when every call above succeeded, which ends any run of concurrency
				' faults.
				_concurrencyErrorTime = Nothing

			Catch ex As NetSuiteWebServicesException
				' A tolerated concurrency fault makes BeginSession return normally, even though
				' the session write may not have happened. Anything else is rethrown with its
				' original stack.
				If Not TryHandleLicenseConcurrencyException(ex) Then Throw
			Catch ex As SoapException
				' A SOAP fault is swallowed if it is a tolerated concurrency fault or if
				' SuiteTalkFactory reports it handled. The concurrency check runs first and clears
				' the fault streak whenever it returns False.
				If Not TryHandleLicenseConcurrencyException(ex) AndAlso
						Not SuiteTalkFactory.TryHandleNetSuiteSoapException(ex) Then Throw
			Finally
				' Runs on success, on a swallowed fault and on a rethrow, so the login is always
				' paired with a logout.
				nss.Logout()
			End Try
		End With
	End Sub

	Private Sub EndSession() Implements Configuration.ILicenseManager.EndSession
		' Returns quietly when no table was ever chosen, for example if BeginSession never ran or
		' failed before finding a table, so the credential check below is not reached in that
		' case.
		If _netsuiteLicenseTable = NetSuiteLicenseTable.None Then Return
		If _webserviceCredentials Is Nothing Then Throw New InvalidOperationException("You must call BeginSession before EndSession.")

		'Create a web service object
		Dim nss As New NetSuiteWebService(_webserviceCredentials, _sessionInfo.Connection.CommandTimeout)

		Try
			'Login
			nss.Login()

			' The customization is looked up again because refs are not kept between calls. If the
			' table no longer exists, nothing is written.
			If _netsuiteLicenseTable = NetSuiteLicenseTable.Current Then
				Dim customization As CustomizationRef = NetSuiteCustomizations.GetCustomization(nss, LICENSE_TABLE_NAME)

				If customization IsNot Nothing Then
					'Get or create the user session record
					Dim userSession As CustomRecord = GetOrCreateUserSession(nss, customization)

					'Save the changes to the record
					SetUserLogoutAt(nss, userSession, _fenmetiaFieldNames)
				End If
			ElseIf _netsuiteLicenseTable = NetSuiteLicenseTable.Legacy Then
				Dim customization As CustomizationRef = NetSuiteCustomizations.GetCustomization(nss, LEGACY_LICENSE_TABLE_NAME)

				If customization IsNot Nothing Then
					'Get or create the user session record
					Dim userSession As CustomRecord = GetOrCreateUserSession(nss, customization)

					'Save the changes to the record
					SetUserLogoutAt(nss, userSession, _smartViewFieldNames)
				End If
			End If

			_concurrencyErrorTime = Nothing

		Catch ex As NetSuiteWebServicesException
			If Not TryHandleLicenseConcurrencyException(ex) Then Throw
		Catch ex As SoapException
			If Not TryHandleLicenseConcurrencyException(ex) AndAlso
					Not SuiteTalkFactory.TryHandleNetSuiteSoapException(ex) Then Throw
		Finally
			nss.Logout()
		End Try
	End Sub

	''' <summary>
	''' Refreshes the caller's activity time in one table, then sums the logged-in rows of both
	''' tables.
	''' </summary>
	Private Function GetUserCount() As Integer Implements Configuration.ILicenseManager.GetUserCount
		Dim count As Integer

		If _webserviceCredentials Is Nothing Then Throw New InvalidOperationException("You must call BeginSession before GetUserCount.")

		'Create a web service object
		Dim nss As New NetSuiteWebService(_webserviceCredentials, _sessionInfo.Connection.CommandTimeout)

		Try
			'Login
			nss.Login()

			Dim legacyCustomization As CustomizationRef = NetSuiteCustomizations.GetCustomization(nss, LEGACY_LICENSE_TABLE_NAME)
			Dim customization As CustomizationRef = NetSuiteCustomizations.GetCustomization(nss, LICENSE_TABLE_NAME)

			' The legacy table wins when it exists, unless the current table was already chosen
			' and still exists. For example, if Current was chosen and the legacy table now exists
			' as well, Current is kept. If Current was chosen but that table is gone while legacy
			' exists, the state switches to Legacy.
			If legacyCustomization IsNot Nothing AndAlso ((_netsuiteLicenseTable <> NetSuiteLicenseTable.Current) OrElse (_netsuiteLicenseTable = NetSuiteLicenseTable.Current AndAlso customization Is Nothing)) Then
				_netsuiteLicenseTable = NetSuiteLicenseTable.Legacy

				'Get or create the user session record
				Dim userSession As CustomRecord = GetOrCreateUserSession(nss, legacyCustomization)

				'Save the changes to the record
				SetUserActivityAt(nss, userSession, _smartViewFieldNames)
			ElseIf customization IsNot Nothing Then
				_netsuiteLicenseTable = NetSuiteLicenseTable.Current

				'Get or create the user session record
				Dim userSession As CustomRecord = GetOrCreateUserSession(nss, customization)

				'Save the changes to the record
				SetUserActivityAt(nss, userSession, _fenmetiaFieldNames)
			Else
				Throw New InvalidOperationException(String.Format("The custom record type '{0}' does not exist for '{1}'.  Please install the '{2}' bundle for this account and restart Excel.", LICENSE_TABLE_NAME, _webserviceCredentials.AccountNumber, LICENSE_BUNDLE_NAME))
			End If

			' Both tables are counted whichever one holds this user's row, so the result covers
			' every client writing to either table.
			If legacyCustomization IsNot Nothing Then
				'Count all the SmartView Sessions
				count += GetUserCount(nss, legacyCustomization, _smartViewFieldNames)
			End If

			If customization IsNot Nothing Then
				'Count all the current sessions
				count += GetUserCount(nss, customization, _fenmetiaFieldNames)
			End If

			_concurrencyErrorTime = Nothing

		Catch ex As NetSuiteWebServicesException
			If Not TryHandleLicenseConcurrencyException(ex) Then Throw
		Catch ex As SoapException
			If Not TryHandleLicenseConcurrencyException(ex) AndAlso
					Not SuiteTalkFactory.TryHandleNetSuiteSoapException(ex) Then Throw
		Finally
			nss.Logout()
		End Try

		' After a swallowed fault this is whatever was summed before the fault, which is 0 if the
		' fault came before either count.
		Return count
	End Function

	''' <summary>
	''' Returns True to swallow the exception. Example: a first fault at 10:00 stores 10:00 and
	''' returns True. A fault at 10:14 passes because 10:00 is later than 9:59. A fault at 10:16
	''' fails because 10:00 is not later than 10:01, so the time is cleared and it is rethrown. A
	''' fault at 10:17 then starts a new window.
	''' </summary>
	Private Function TryHandleLicenseConcurrencyException(ex As Exception) As Boolean
		If IsConcurrencyException(ex) Then
			'Ignore concurrency errors in a row until the first of them
			' was more than 15 minutes ago.
			If _concurrencyErrorTime Is Nothing Then
				_concurrencyErrorTime = DateTime.Now
				Return True
			ElseIf _concurrencyErrorTime > DateTime.Now.AddMinutes(-CONCURRENCY_THRESHOLD) Then
				Return True
			End If
		End If

		' Reached for any exception that is not a concurrency fault and for an expired window, so
		' either case ends the current streak.
		_concurrencyErrorTime = Nothing
		Return False
	End Function

	''' <summary>
	''' NetSuite wrapper exceptions are judged by their inner exception. A SOAP fault matches when
	''' the inner text of the first child of its Detail starts with either code.
	''' </summary>
	Private Function IsConcurrencyException(ex As Exception) As Boolean
		Dim soapException As Exception = ex
		If TypeOf ex Is NetSuiteWebServicesException Then soapException = ex.InnerException

		If TypeOf soapException Is SoapException Then
			If New String() {"WS_CONCUR_SESSION_DISALLWD", "WS_REQUEST_BLOCKED"}.Any(Function(ec) CType(soapException, SoapException).Detail.FirstChild.InnerText.StartsWith(ec)) Then
				Return True
			End If
		End If

		Return False
	End Function

	''' <summary>
	''' Counts the rows returned by a search for LoggedIn equal to Yes. These are rows, not distinct
	''' users, so a user with two such rows adds 2.
	''' </summary>
	Private Function GetUserCount(service As INetSuiteService, customization As CustomizationRef, fieldNames As INetSuiteLicenceTableFieldNames) As Integer
		Dim searchFieldLoggedIn As SearchCustomField = New SearchStringCustomField() With {
				.scriptId = fieldNames.LoggedIn,
				.[operator] = SearchStringFieldOperator.[is],
				.searchValue = "Yes",
				.operatorSpecified = True
			}

		Return service.SearchByCustomFields(customization, {searchFieldLoggedIn}).recordList.Length
	End Function

	''' <summary>
	''' Deletes stale session rows. For a user who is currently logged in, every No or Crashed row
	''' goes. For any other user, all but the most recent such row go.
	''' </summary>
	Private Sub CleanUpSessions(service As INetSuiteService, customization As CustomizationRef, fieldNames As INetSuiteLicenceTableFieldNames)
		Dim allLoggedOutCustomRecords As IEnumerable(Of CustomRecord) = GetAllLoggedOutCustomRecords(service, customization, fieldNames)
		Dim allUniqueLoggedInUserNames As IEnumerable(Of String) = GetAllLoggedInUsernames(service, customization, fieldNames)

		Dim custRecRefsToDelete As IEnumerable(Of CustomRecordRef) = GetCustomerRecordRefsToDelete(allLoggedOutCustomRecords, allUniqueLoggedInUserNames, customization, fieldNames)

		DeleteCustomRecordRefs(service, custRecRefsToDelete)
	End Sub

	Private Function GetAllLoggedInUsernames(service As INetSuiteService, customization As CustomizationRef, fieldNames As INetSuiteLicenceTableFieldNames) As IEnumerable(Of String)
		Dim searchFieldLoggedIn As SearchCustomField = SuiteTalkFactory.NewSearchStringCustomField(fieldNames.LoggedIn, "Yes")

		Dim records As IEnumerable(Of CustomRecord) = service.SearchByCustomFields(customization, {searchFieldLoggedIn}).recordList.OfType(Of CustomRecord)
		' The search runs once here. Grouping by name yields each logged-in user name once, but it
		' is deferred and runs again on each enumeration, such as every Contains call in
		' GetCustomerRecordRefsToDelete.
		Return records.GroupBy(Function(cr) cr.name).Select(Function(g) g.Key)
	End Function

	Private Function GetAllLoggedOutCustomRecords(service As INetSuiteService, customization As CustomizationRef, fieldNames As INetSuiteLicenceTableFieldNames) As IEnumerable(Of CustomRecord)
		Dim searchFieldIsLoggedInCrashed As SearchCustomField = SuiteTalkFactory.NewSearchStringCustomField(fieldNames.LoggedIn, "Crashed")

		Dim searchFieldIsLoggedInNo As SearchCustomField = SuiteTalkFactory.NewSearchStringCustomField(fieldNames.LoggedIn, "No")

		Dim loggedOutCustomRecords As IEnumerable(Of CustomRecord) = service.SearchByCustomFields(customization, {searchFieldIsLoggedInNo}).recordList.OfType(Of CustomRecord)

		' Two searches, one for Crashed and one for No, are combined with Union, which also drops
		' entries that compare equal.
		Return service.SearchByCustomFields(customization, {searchFieldIsLoggedInCrashed}).recordList.OfType(Of CustomRecord).Union(loggedOutCustomRecords)
	End Function

	''' <summary>
	''' Rows are ordered by LastActivityAt, newest first. Example: logged-in user A has rows dated
	''' the 3rd, 2nd and 1st, so all three are returned for deletion. User B is not logged in and
	''' has the same dates, so the 3rd is kept and the 2nd and 1st are returned.
	''' </summary>
	Private Function GetCustomerRecordRefsToDelete(customRecords As IEnumerable(Of CustomRecord), loggedInUserNames As IEnumerable(Of String), customization As CustomizationRef, fieldNames As INetSuiteLicenceTableFieldNames) As IEnumerable(Of CustomRecordRef)
		'Group all records by the user name, and sort by date descending.  For a user who is not
		' in the logged in list, skip the most recent record.
		'Delete the remaining records.
		'repeat for all users.

		Return customRecords.GroupBy(Function(cr) cr.name).
			Select(Function(g) New With {g.Key,
				.records = g.OrderByDescending(Function(cr) cr.GetFieldByScriptId(Of DateCustomFieldRef)(fieldNames.LastActivityAt).value)}).
			SelectMany(Function(a) a.records.Skip(If(loggedInUserNames.Contains(a.Key), 0, 1)).
				Select(Function(cr) New CustomRecordRef With {.internalId = cr.internalId, .typeId = customization.internalId}))
	End Function

	Private Sub DeleteCustomRecordRefs(service As INetSuiteService, customRecordRefs As IEnumerable(Of CustomRecordRef))
		' Deletes are sent in the groups that Partition(100) yields, rather than one call per
		' record or one call for all.
		Dim partionedResults As IEnumerable(Of IEnumerable(Of CustomRecordRef)) = customRecordRefs.Partition(100)

		For Each p As IEnumerable(Of CustomRecordRef) In partionedResults
			' Failures are traced per group and not thrown, so one bad group does not stop later
			' groups and never fails BeginSession.
			Try
				Dim result As WriteResponseList = service.DeleteList(p.ToArray, Nothing)
				If Not result.status.isSuccess Then
					For Each detail As StatusDetail In result.status.statusDetail
						System.Diagnostics.Trace.WriteLine($"License Service Error: {detail.code.ToString} {detail.message}", "Error")
					Next
				End If
			Catch ex As Exception
				System.Diagnostics.Trace.WriteLine($"License Service Error: {ex.Message} ", "Error")
			End Try
		Next
	End Sub

	Private Function GetOrCreateUserSession(service As INetSuiteService, customization As CustomizationRef) As CustomRecord
		' The row is matched by external id equal to the session's unique id. When nothing
		' matches, the result is a new in-memory record that has not been saved, which callers
		' recognise by its empty internalId.
		Dim userSession As CustomRecord = CType(service.SearchByExternalId(customization, _sessionInfo.UniqueId).recordList.FirstOrDefault(), CustomRecord)
		If userSession Is Nothing Then userSession = SuiteTalkFactory.NewCustomRecord(customization)
		Return userSession
	End Function

	Private Sub SetUserLoginAt(service As INetSuiteService, user As CustomRecord, fieldNames As INetSuiteLicenceTableFieldNames)
		' Writing the unique id as the external id is what lets later GetOrCreateUserSession calls
		' find this same row.
		user.externalId = _sessionInfo.UniqueId
		user.name = _sessionInfo.Connection.UserName

		With user
			.FieldOfType(Of StringCustomFieldRef)(fieldNames.Version).value = _sessionInfo.AppVersion
			.FieldOfType(Of StringCustomFieldRef)(fieldNames.MachineName).value = _sessionInfo.MachineName

			.FieldOfType(Of DateCustomFieldRef)(fieldNames.LastLoginAt).value = Now
			.FieldOfType(Of DateCustomFieldRef)(fieldNames.LastActivityAt).value = Now
			' Clearing the logout time marks a reused row as open again.
			.RemoveCustomFieldByScriptId(fieldNames.LastLogoutAt)
		End With

		Dim result As WriteResponse
		' An empty internalId means the record was never saved, so it must be added; otherwise the
		' existing row is updated.
		If String.IsNullOrWhiteSpace(user.internalId) Then
			result = service.Add(user)
		Else
			result = service.Update(user)
		End If

		' Failure throws ApplicationException with each status detail on its own line.
		' BeginSession's handlers do not catch this type, so it propagates to the caller.
		If Not result.status.isSuccess Then
			Dim message As String = "Error updating license table:"
			For Each detail As StatusDetail In result.status.statusDetail
				message += Environment.NewLine + detail.message
			Next
			Throw New ApplicationException(message)
		End If
	End Sub

	Private Sub SetUserLogoutAt(service As INetSuiteService, user As CustomRecord, fieldNames As INetSuiteLicenceTableFieldNames)
		With user
			.FieldOfType(Of DateCustomFieldRef)(fieldNames.LastLogoutAt).value = Now
		End With

		service.Update(user)
	End Sub

	Private Sub SetUserActivityAt(service As INetSuiteService, user As CustomRecord, fieldNames As INetSuiteLicenceTableFieldNames)
		' A row that was never saved gets the full login write instead, which also sets the
		' external id, name, version, machine and login time.
		If String.IsNullOrWhiteSpace(user.internalId) Then
			SetUserLoginAt(service, user, fieldNames)
			Return
		End If

		' Any logout time is cleared, so activity after a logout reopens the session.
		user.RemoveCustomFieldByScriptId(fieldNames.LastLogoutAt)
		user.FieldOfType(Of DateCustomFieldRef)(fieldNames.LastActivityAt).value = Now

		service.Update(user)
	End Sub

	''' <summary>
	''' Maps the logical columns onto the legacy table's field script ids.
	''' </summary>
	Private Class SmartViewSessionsFieldNames
		Implements INetSuiteLicenceTableFieldNames

		Private _LoggedIn As String = "custrecord_isloggedin"
		Private _Version As String = "custrecord_applicationversion"
		Private _MachineName As String = "custrecord_machinename"
		Private _LastLoginAt As String = "custrecord_lastloginat"
		Private _LastActivityAt As String = "custrecord_lastactivityat"
		Private _LastLogoutAt As String = "custrecord_lastlogoutat"

		Public ReadOnly Property LoggedIn As String Implements INetSuiteLicenceTableFieldNames.LoggedIn
			Get
				Return _LoggedIn
			End Get
		End Property

		Public ReadOnly Property Version As String Implements INetSuiteLicenceTableFieldNames.Version
			Get
				Return _Version
			End Get
		End Property

		Public ReadOnly Property MachineName As String Implements INetSuiteLicenceTableFieldNames.MachineName
			Get
				Return _MachineName
			End Get
		End Property

		Public ReadOnly Property LastLoginAt As String Implements INetSuiteLicenceTableFieldNames.LastLoginAt
			Get
				Return _LastLoginAt
			End Get
		End Property

		Public ReadOnly Property LastActivityAt As String Implements INetSuiteLicenceTableFieldNames.LastActivityAt
			Get
				Return _LastActivityAt
			End Get
		End Property

		Public ReadOnly Property LastLogoutAt As String Implements INetSuiteLicenceTableFieldNames.LastLogoutAt
			Get
				Return _LastLogoutAt
			End Get
		End Property
	End Class

	''' <summary>
	''' Maps the same logical columns onto the current table's field script ids.
	''' </summary>
	Private Class FenmetiaSessionsFieldNames
		Implements INetSuiteLicenceTableFieldNames

		Private _LoggedIn As String = "custrecord_s7sessions_isloggedin"
		Private _Version As String = "custrecord_s7sessions_applicationversion"
		Private _MachineName As String = "custrecord_s7sessions_machinename"
		Private _LastLoginAt As String = "custrecord_s7sessions_lastloginat"
		Private _LastActivityAt As String = "custrecord_s7sessions_lastactivityat"
		Private _LastLogoutAt As String = "custrecord_s7sessions_lastlogoutat"

		Public ReadOnly Property LoggedIn As String Implements INetSuiteLicenceTableFieldNames.LoggedIn
			Get
				Return _LoggedIn
			End Get
		End Property

		Public ReadOnly Property Version As String Implements INetSuiteLicenceTableFieldNames.Version
			Get
				Return _Version
			End Get
		End Property

		Public ReadOnly Property MachineName As String Implements INetSuiteLicenceTableFieldNames.MachineName
			Get
				Return _MachineName
			End Get
		End Property

		Public ReadOnly Property LastLoginAt As String Implements INetSuiteLicenceTableFieldNames.LastLoginAt
			Get
				Return _LastLoginAt
			End Get
		End Property

		Public ReadOnly Property LastActivityAt As String Implements INetSuiteLicenceTableFieldNames.LastActivityAt
			Get
				Return _LastActivityAt
			End Get
		End Property

		Public ReadOnly Property LastLogoutAt As String Implements INetSuiteLicenceTableFieldNames.LastLogoutAt
			Get
				Return _LastLogoutAt
			End Get
		End Property
	End Class

	''' <summary>
	''' Lets every helper work on either table by being handed the matching set of script ids.
	''' </summary>
	Private Interface INetSuiteLicenceTableFieldNames
		ReadOnly Property LoggedIn As String
		ReadOnly Property Version As String
		ReadOnly Property MachineName As String
		ReadOnly Property LastLoginAt As String
		ReadOnly Property LastActivityAt As String
		ReadOnly Property LastLogoutAt As String
	End Interface

End Class
