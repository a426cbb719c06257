''' <summary>
''' Conditional format rules met by a cell, worked out by ConditionalFormatHelpers over the Excel
''' provider. The Excel stand-in keeps no rules, so a cell here carries one rule of its own.
''' </summary>
<Collection("Insight")>
Public Class ConditionalFormatTests

    <Fact>
    Public Sub ExpressionRule_OverSeveralRows_IsTestedAgainstEachCellsOwnRow()
        Dim sheet = CreateObject("Excel.Application").Workbooks.Add().Worksheets(1)
        sheet.Range("A2").Value = 9
        sheet.Range("A3").Value = 1
        Dim rule As New ExpressionRule With {.Formula1 = "=$A2>5", .AppliesTo = sheet.Range("B2:B3")}

        Assert.NotNull(ConditionalFormatHelpers.GetMetFormatCondition(New RuledCell(sheet.Range("B2"), rule)))
        Assert.Null(ConditionalFormatHelpers.GetMetFormatCondition(New RuledCell(sheet.Range("B3"), rule)))
    End Sub

    ''' <summary>A one-rule FormatConditions collection and its expression rule, as Excel gives them.</summary>
    Public Class ExpressionRule
        Inherits MarshalByRefObject
        Public Property Formula1 As String
        Public Property AppliesTo As Object
        Public ReadOnly Property Type As Integer = XlFormatConditionType.xlExpression
        Public ReadOnly Property Count As Integer = 1
        Public ReadOnly Property Application As Object
            Get
                Return AppliesTo.Application
            End Get
        End Property
        Public Function Item(index As Integer) As Object
            Return Me
        End Function
    End Class

    ''' <summary>A cell of the stand-in whose FormatConditions holds the given rule.</summary>
    Private Class RuledCell
        Inherits ExcelDnaCOMProvider.Range
        Implements IRange
        Private ReadOnly _rule As ExpressionRule
        Public Sub New(cell As MarshalByRefObject, rule As ExpressionRule)
            MyBase.New(cell)
            _rule = rule
        End Sub
        Public Shadows ReadOnly Property FormatConditions As IFormatConditions Implements IRange.FormatConditions
            Get
                Return New ExcelDnaCOMProvider.FormatConditions(_rule, Me)
            End Get
        End Property
    End Class

End Class
