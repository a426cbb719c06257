Imports Fenmetia.Insight.Interfaces.Excel

Public Class Characters
    Inherits ExcelObject
    Implements Fenmetia.Insight.Interfaces.Excel.ICharacters

    Sub New(COMCharacters As Object, parent As ExcelObject)
        MyBase.New(COMCharacters, parent)
    End Sub

    ''' <summary>
    ''' The getter wraps Excel's Font, and the setter hands the native COM font behind the given
    ''' value to the COM property.
    ''' </summary>
    Public Property Font As IFont Implements ICharacters.Font
        Get
            Return GetChildObject(Of Font)(COMObject.Font)
        End Get
        Set(value As IFont)
            COMObject.Font = DirectCast(value, ExcelObject).COMObject
        End Set
    End Property

    ''' <summary>
    ''' Text covers only the characters this object spans.
    ''' </summary>
    Public Property Text As String Implements ICharacters.Text
        Get
            Return COMObject.Text
        End Get
        Set(value As String)
            COMObject.Text = value
        End Set
    End Property
End Class
