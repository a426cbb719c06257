' Wraps a host collection of format conditions and each condition in it. FormatConditions gives
' zero-based access and enumeration through IIndexEnumerable and IndexEnumerator, and it wraps
' each host item as a FormatCondition. That wrapper hands out Border, Font, Interior and Range
' wrappers through GetChildObject and reads the formulas, operator and type directly. Both
' constructors take a MarshalByRefObject, not the Object taken by the other wrappers.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class FormatConditions
    Inherits ExcelObject
    Implements IFormatConditions, IIndexEnumerable(Of IFormatCondition)

    Public Sub New(COMObject As MarshalByRefObject, parent As ExcelObject)
        MyBase.New(COMObject, parent)

    End Sub

    Public Sub Delete() Implements IFormatConditions.Delete
        ' Calls Delete on the host collection as a whole, not on a single condition.
        COMObject.Delete()
    End Sub

    Public ReadOnly Property Item(index As Integer) As IFormatCondition Implements IFormatConditions.Item, IIndexEnumerable(Of IFormatCondition).Item
        Get
            ' Adds one because the host collection starts at one, so Item(2) returns host item 3.
            Return GetChildObject(Of FormatCondition)(COMObject.Item(index + 1))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of IFormatCondition) Implements IEnumerable(Of IFormatCondition).GetEnumerator
        Return New IndexEnumerator(Of IFormatCondition)(Me)
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Count is read from the host on every access, with no cached value.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IFormatConditions.Count, IIndexEnumerable(Of IFormatCondition).Count
        Get
            Return COMObject.Count
        End Get
    End Property
End Class

Public Class FormatCondition
    Inherits ExcelObject
    Implements IFormatCondition

    Public Sub New(COMObject As MarshalByRefObject, parent As ExcelObject)
        MyBase.New(COMObject, parent)
    End Sub

    Public ReadOnly Property Borders(index As xlBordersIndex) As IBorder Implements IFormatCondition.Borders
        Get
            ' The border index is passed through unchanged, unlike the offset Item of the
            ' collection.
            Return GetChildObject(Of Border)(COMObject.Borders(index))
        End Get
    End Property

    Public ReadOnly Property Font As IFont Implements IFormatCondition.Font
        Get
            Return GetChildObject(Of Font)(COMObject.Font)
        End Get
    End Property

    Public ReadOnly Property Formula1 As String Implements IFormatCondition.Formula1
        Get
            ' The late-bound host value is converted to String on return; Formula2 works the same
            ' way.
            Return COMObject.Formula1
        End Get
    End Property

    Public ReadOnly Property Formula2 As String Implements IFormatCondition.Formula2
        Get
            Return COMObject.Formula2
        End Get
    End Property

    Public ReadOnly Property Interior As IInterior Implements IFormatCondition.Interior
        Get
            Return GetChildObject(Of Interior)(COMObject.Interior)
        End Get
    End Property

    Public ReadOnly Property [Operator] As xlOperator Implements IFormatCondition.Operator
        Get
            Return COMObject.[Operator]
        End Get
    End Property

    Public ReadOnly Property Type As xlFormatConditionType Implements IFormatCondition.Type
        Get
            Return COMObject.Type
        End Get
    End Property

    Public ReadOnly Property AppliesTo As IRange Implements IFormatCondition.AppliesTo
        Get
            Return GetChildObject(Of Range)(COMObject.AppliesTo)
        End Get
    End Property
End Class
