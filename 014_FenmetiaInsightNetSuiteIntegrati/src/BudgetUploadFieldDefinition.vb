''' <summary>
''' One custom segment of the budget upload settings: its name, the address of its range and
''' its detail ("", "Column Headers" or "Row Headers"). Value and Detail start empty, as a
''' segment not yet set on the sheet has neither.
''' </summary>
Public Class BudgetUploadFieldDefinition
    Implements IBudgetUploadFieldDefinition

    Public Property Name As String = String.Empty Implements IBudgetUploadFieldDefinition.Name
    Public Property Value As String = String.Empty Implements IBudgetUploadFieldDefinition.Value
    Public Property Detail As String = String.Empty Implements IBudgetUploadFieldDefinition.Detail

End Class
