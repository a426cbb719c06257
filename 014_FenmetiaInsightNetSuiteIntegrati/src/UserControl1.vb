''' <summary>
''' An empty user control, plus event data that carries a table name.
''' </summary>
Public Class UserControl1

End Class

Public Class TableChangedEventArgs
    Inherits EventArgs

    Property TableName As String

End Class
