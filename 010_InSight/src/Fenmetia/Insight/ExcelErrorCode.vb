Namespace Fenmetia.Insight
''' <summary>
''' Excel VBA Errors
''' </summary>
Public MustInherit Class ExcelErrorCode

  ''' <summary>
  ''' An internal error is returned by Microsoft Excel when a call to a server 
  ''' is rejected. This can happen when the server application fails to respond.
  ''' </summary>
  Public Const RPC_E_SERVERCALL_RETRYLATER As Integer = &H8001010A

  ''' <summary>
  ''' User Clicks Ignore when dialog. When changing the properties or accessing an object from VBA, 
  ''' embedded controls can throw a 'fatal error' dialog with Retry, Ignore, & Cancel. 
  ''' </summary>
  Public Const VBA_E_IGNORE As Integer = &H800AC472

  ''' <summary>
  ''' If an Excel file returns open/repair after inserting a chart or other object?
  ''' </summary>
  ''' <remarks>https://support.microsoft.com/en-us/help/3168272/excel-error-vba-bad-index-when-workbook-is-opened-and-a-macro-is-running</remarks>
  Public Const VBA_BAD_INDEX As Integer = &H8002000B

  ''' <summary>
  ''' Containing window was closed
  ''' </summary>
  Public Const WINDOW_CLOSED As Integer = &H800A01A8

  ''' <summary>
  ''' Name not found (Defined Name was Deleted in another Workbook)
  ''' </summary>
  Public Const NAME_NOT_FOUND As Integer = &H800A03EC

  ''' <summary>
  ''' Object Required (Worksheets may be deleted)
  ''' </summary>
  Public Const OBJECT_REQUIRED As Integer = &H800A01A8

End Class
End Namespace
