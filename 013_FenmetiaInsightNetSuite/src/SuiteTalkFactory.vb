' Static helpers that build the SOAP request objects and turn service error details into
' exceptions. The objects are search criteria, record references, budgets, custom record stubs and
' the two kinds of login credentials. Most builders set a Specified flag beside each operator or
' value-typed member they fill, because XmlSerializer leaves a member out of the request when its
' Specified partner is False. The token passport builder signs a fresh nonce and timestamp with
' HMAC-SHA256, so each call yields a new signature. The error helpers either throw or return an
' exception for the caller to throw.
Imports System.Web.Services.Protocols
Imports Fenmetia.Insight.NetSuite.WebServices
Imports System.Security.Cryptography

Public Class SuiteTalkFactory

    Public Shared Function NewSearchLongField(searchValue As Long, [operator] As SearchLongFieldOperator) As SearchLongField

        Dim searchLongField As New SearchLongField
        searchLongField.operator = [operator]
        searchLongField.operatorSpecified = True
        searchLongField.searchValue = searchValue
        searchLongField.searchValueSpecified = True

        Return searchLongField

    End Function

    Public Shared Function NewSearchStringField(searchTerm As String, [operator] As SearchStringFieldOperator) As SearchStringField

        Dim searchStringField As New SearchStringField
        searchStringField.operator = [operator]
        searchStringField.operatorSpecified = True
        ' Only the operator gets a Specified flag here. The string value is a reference type and
        ' is written whenever it is not Nothing.
        searchStringField.searchValue = searchTerm

        Return searchStringField

    End Function

    Public Shared Function NewSearchBooleanField(searchValue As Boolean) As SearchBooleanField

        Dim searchBooleanField As New SearchBooleanField
        searchBooleanField.searchValue = searchValue
        searchBooleanField.searchValueSpecified = True

        Return searchBooleanField

    End Function

    Public Shared Function NewSearchMultiSelectField(searchRecords As RecordRef(), [operator] As SearchMultiSelectFieldOperator) As SearchMultiSelectField

        Dim searchMultiSelectField As New SearchMultiSelectField
        searchMultiSelectField.operator = [operator]
        searchMultiSelectField.operatorSpecified = True
        searchMultiSelectField.searchValue = searchRecords

        Return searchMultiSelectField

    End Function

    Public Shared Function NewSearchEnumMultiSelectField(searchValue As String(), [operator] As SearchEnumMultiSelectFieldOperator) As SearchEnumMultiSelectField

        Dim searchEnumMultiSelectField As New SearchEnumMultiSelectField
        searchEnumMultiSelectField.operator = [operator]
        searchEnumMultiSelectField.operatorSpecified = True
        searchEnumMultiSelectField.searchValue = searchValue

        Return searchEnumMultiSelectField

    End Function

    Public Shared Function NewRecordRef(internalId As String, name As String, type As RecordType) As RecordRef

        Dim recordRef As New RecordRef
        recordRef.internalId = internalId
        ' The name is optional. The builder in this document passes Nothing and identifies the
        ' record by internalId and type alone.
        recordRef.name = name
        recordRef.type = type
        recordRef.typeSpecified = True

        Return recordRef

    End Function

    Public Shared Function NewBudget(subsidiaryRef As RecordRef, yearPeriodRef As RecordRef, accountRef As RecordRef) As Budget

        Dim budget As New Budget
        budget.subsidiary = subsidiaryRef
        budget.year = yearPeriodRef
        budget.account = accountRef

        Return budget

    End Function

    Public Shared Function NewSearchStringCustomField(scriptId As String, value As String) As SearchStringCustomField

        Dim searchStringCustomField As New SearchStringCustomField

        searchStringCustomField.scriptId = scriptId
        searchStringCustomField.searchValue = value
        ' The operator is fixed to an exact match on the value, so any other comparison needs a
        ' field built directly.
        searchStringCustomField.operator = SearchStringFieldOperator.is
        searchStringCustomField.operatorSpecified = True

        Return searchStringCustomField

    End Function

    Public Shared Function NewCustomRecord(customRecordType As CustomizationRef) As CustomRecord

        If (customRecordType Is Nothing) Then
            Throw New ArgumentNullException("customRecordType")
        End If

        Dim customRecord As New CustomRecord
        customRecord.recType = NewCustomRecordRef(customRecordType)

        Return customRecord

    End Function

    Public Shared Function NewCustomRecordRef(customRecordType As CustomizationRef) As RecordRef

        If (customRecordType Is Nothing) Then
            Throw New ArgumentNullException("customRecordType")
        End If

        Dim customRecordRef As New RecordRef
        ' Only the customization's internalId is copied, and the type and name stay unset on the
        ' reference.
        customRecordRef.internalId = customRecordType.internalId

        Return customRecordRef
    End Function

    Public Shared Function NewCustomRecordSearchBasic(customRecordType As CustomizationRef) As CustomRecordSearchBasic

        If (customRecordType Is Nothing) Then
            Throw New ArgumentNullException("customRecordType")
        End If

        Dim customRecordSearchBasic As New CustomRecordSearchBasic

        customRecordSearchBasic.recType = NewCustomRecordRef(customRecordType)

        Return customRecordSearchBasic

    End Function

    Public Shared Function NewApplicationException(detail As IEnumerable(Of StatusDetail)) As ApplicationException

        Dim exception As ApplicationException = Nothing

        ' An empty detail sequence yields Nothing. Otherwise only the first detail's message is
        ' used and any later details are dropped.
        If Not detail.Count <= 0 Then
            exception = New ApplicationException(detail(0).message)
        End If

        Return exception

    End Function

    ''' <summary>
    ''' Builds the user name and password passport of the older credential class; the role goes by
    ''' internal id.
    ''' </summary>
    Public Shared Function NewPassport(userName As String, password As String, account As String, roleId As String) As Passport

        Dim passport As New Passport
        passport.email = userName
        passport.password = password
        passport.account = account
        passport.role = New RecordRef With {.internalId = roleId}

        Return passport

    End Function

    Public Shared Function NewTokenPassport(tokenId As String, tokenSecret As String, account As String, consumerKey As String, consumerSecret As String) As TokenPassport

        Dim tokenPassport As TokenPassport
        ' Format "N" gives 32 hex digits with no hyphens. It is a new value on each call, so
        ' signatures differ even within the same second.
        Dim nonce As String = Guid.NewGuid.ToString("N")
        ' This is Unix time in whole seconds. The same number goes into both the signed base
        ' string and the passport, and the two must agree for the signature to verify.
        Dim timestamp As Int64 = DateTimeOffset.UtcNow.ToUnixTimeSeconds()

        ' The key is consumerSecret&tokenSecret, and the base string is
        ' account&consumerKey&tokenId&nonce&timestamp. The order and the "&" separators must
        ' match what the service rebuilds, or the signature check fails.
        Dim key As String = String.Format("{0}&{1}", consumerSecret, tokenSecret)
        Dim baseString As String = String.Format("{0}&{1}&{2}&{3}&{4}", account, consumerKey, tokenId, nonce, timestamp)

        ' The key and the base string are both UTF-8 encoded. The 32-byte MAC is Base64 encoded
        ' into a 44-character signature, and Using disposes the hasher afterwards.
        Using hasher = New HMACSHA256(Text.Encoding.UTF8.GetBytes(key))

            tokenPassport = New TokenPassport() With {
                .account = account,
                .consumerKey = consumerKey,
                .token = tokenId,
                .nonce = nonce,
                .timestamp = timestamp,
                .signature = New TokenPassportSignature() With {
                    .algorithm = "HMAC-SHA256",
                    .Value = Convert.ToBase64String(hasher.ComputeHash(Text.Encoding.UTF8.GetBytes(baseString)))
                }
            }

        End Using

        Return tokenPassport

    End Function

    Public Shared Function TryHandleNetSuiteSoapException(ex As SoapException) As Boolean
        ' A fault is wrapped only when its first detail element sits in a namespace containing
        ' "netsuite", compared lower-cased. A fault with no detail falls through.
        If ex.Detail IsNot Nothing AndAlso ex.Detail.FirstChild IsNot Nothing AndAlso ex.Detail.FirstChild.NamespaceURI.ToLower().Contains("netsuite") Then
            Throw New NetSuiteWebServicesException(ex)
        End If

        ' This line is reached only when the fault did not match, because a match leaves by the
        ' throw above. As a result, the function never returns True.
        Return False
    End Function

    ''' <summary>
    ''' Each status detail becomes one inner exception carrying its message, and the prefix becomes
    ''' the aggregate's message. For example, two details give one AggregateException with two inner
    ''' exceptions, while an empty sequence throws nothing and returns normally.
    ''' </summary>
    Friend Shared Sub ThrowNetSuiteException(details As IEnumerable(Of StatusDetail), prefixErrorMessage As String)
        Dim exceptions As New List(Of NetSuiteException)()
        For Each detail In details
            exceptions.Add(New NetSuiteException(detail.message))
        Next

        If exceptions.Count > 0 Then
            Throw New AggregateException(prefixErrorMessage, exceptions)
        End If
    End Sub

End Class
