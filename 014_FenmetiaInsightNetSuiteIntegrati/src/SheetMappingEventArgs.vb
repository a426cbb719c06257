''' <summary>
''' Event data wrapping the SheetMapping given at construction plus an optional ColumnMapping
''' string; both properties have setters, so a handler can replace either value on the shared event
''' object.
''' </summary>
Public Class SheetMappingEventArgs
    Inherits EventArgs

    Private _ColumnMapping As String
    Public Property ColumnMapping As String
        Get
            Return _ColumnMapping
        End Get
        Set(value As String)
            Me._ColumnMapping = value
        End Set
    End Property

    Private _SheetMapping As SheetMapping
    Public Sub New(sheetMapping As SheetMapping)
        Me.SheetMapping = sheetMapping
    End Sub

    Public Property SheetMapping As SheetMapping
        Get
            Return Me._SheetMapping
        End Get
        Set(value As SheetMapping)
            Me._SheetMapping = value
        End Set
    End Property
   
End Class
