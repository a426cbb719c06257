''' <summary>
''' Built-in dialogs of the application.
''' </summary>
Public Enum xlBuiltInDialog
    xlDialogFunctionWizard = 450
End Enum
