' Carries a message for display, either as text with a caller-given category or from an exception,
' whose message it copies and whose category is Error.
Namespace Fenmetia.Insight
Public Structure SmartViewEvent
    Public Sub New(message As String, category As String)
        ' Me.New() zeroes every field first, so Exception and the category both start as Nothing.
        Me.New()
        Me.Message = message
        Me._category = category
    End Sub

    Public Sub New(exception As Exception)
        Me.New()
        Me.Exception = exception
        Message = exception.Message
        _category = "Error"
    End Sub

    Public Property Message As String

    Public Property Exception As Exception

    Public ReadOnly Property IsException As Boolean
        Get
            Return Exception IsNot Nothing
        End Get
    End Property

    Private _category As String

    Public ReadOnly Property Category As String
        Get
            ' The category is filled in lazily so that a default-constructed instance still
            ' reports Verbose, or Error when it holds an exception.
            If _category Is Nothing Then
                If Exception Is Nothing Then
                    _category = "Verbose"
                Else
                    _category = "Error"
                End If
            End If
            Return _category
        End Get
    End Property
End Structure
End Namespace
