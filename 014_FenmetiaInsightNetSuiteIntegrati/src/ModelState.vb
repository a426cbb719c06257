Imports System.ComponentModel.DataAnnotations
''' <summary>
''' Handles validation errors
''' </summary>
Public Class ModelState
    ''' <summary>
    ''' Starts empty, so Errors never returns Nothing.
    ''' </summary>
    Private _Errors As IEnumerable(Of ValidationResult) = New List(Of ValidationResult)()

    ''' <summary>
    ''' Returns a summary of the validation errors
    ''' </summary>
    Public ReadOnly Property Errors As IEnumerable(Of ValidationResult)
        Get
            Return _Errors
        End Get
    End Property

    ''' <summary>
    ''' Validates the object
    ''' </summary>
    Public Sub Validate(viewModel As Object)
        Dim context As ValidationContext = New ValidationContext(viewModel, Nothing)
        Dim results As List(Of ValidationResult) = New List(Of ValidationResult)
        ' True checks every property attribute, not only Required ones.
        Validator.TryValidateObject(viewModel, context, results, True)
        _Errors = results
    End Sub
End Class
