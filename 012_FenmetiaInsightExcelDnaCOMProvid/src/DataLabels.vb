' Wraps chart data labels. DataLabels is a read-only, zero-based collection of DataLabel wrappers,
' and DataLabel forwards caption, font, orientation, position and placement to the COM label.
' Enumeration runs through IndexEnumerator over the same Count and Item, so iteration and indexing
' agree. Enum-typed properties convert the COM value when read and assign the enum directly when
' written.
Imports System.Collections
Imports System.Collections.Generic
Imports Fenmetia.Insight.Interfaces
Imports Fenmetia.Insight.Interfaces.Excel

Public Class DataLabels
    Inherits ExcelObject
    Implements IDataLabels
    Implements IIndexEnumerable(Of IDataLabel)

    Public Sub New(COMDataLabels As Object, parent As ExcelObject)
        MyBase.New(COMDataLabels, parent)
    End Sub

    ReadOnly Property Count As Integer Implements IDataLabels.Count, IIndexEnumerable(Of IDataLabel).Count
        Get
            Return Me.COMObject.Count
        End Get
    End Property

    Default ReadOnly Property Item(index As Integer) As IDataLabel Implements IDataLabels.Item, IIndexEnumerable(Of IDataLabel).Item
        Get
            ' Calls the COM Item member explicitly instead of the default member but still shifts
            ' by one, so index 0 fetches label 1.
            Return Me.GetChildObject(Of DataLabel)(Me.COMObject.Item(index + 1))
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IDataLabel) Implements IEnumerable(Of IDataLabel).GetEnumerator
        Return New Interfaces.Excel.IndexEnumerator(Of IDataLabel)(Me)
    End Function
End Class

Public Class DataLabel
    Inherits ExcelObject
    Implements IDataLabel

    Public Sub New(COMDataLabel As Object, parent As ExcelObject)
        MyBase.New(COMDataLabel, parent)
    End Sub

    Public Property Caption As String Implements IDataLabel.Caption
        Get
            Return Me.COMObject.Caption
        End Get
        Set
            Me.COMObject.Caption = Value
        End Set
    End Property

    ReadOnly Property Font As IFont Implements IDataLabel.Font
        Get
            ' The Font object returned by COM is wrapped through GetChildObject, so callers change
            ' formatting through IFont and not through COM directly.
            Return Me.GetChildObject(Of Font)(Me.COMObject.Font)
        End Get
    End Property

    Public Property Left As Double Implements IDataLabel.Left
        Get
            Return Me.COMObject.Left
        End Get
        Set
            Me.COMObject.Left = Value
        End Set
    End Property

    Public Property Orientation As xlOrientation Implements IDataLabel.Orientation
        Get
            ' CType to xlOrientation does not validate the value, so any numeric code that COM
            ' returns passes through unchanged.
            Return CType(Me.COMObject.Orientation, xlOrientation)
        End Get
        Set
            Me.COMObject.Orientation = Value
        End Set
    End Property

    Public Property Position As xlDataLabelPosition Implements IDataLabel.Position
        Get
            ' Converted the same way as Orientation, with no check that the value is a defined
            ' xlDataLabelPosition member.
            Return CType(Me.COMObject.Position, xlDataLabelPosition)
        End Get
        Set
            Me.COMObject.Position = Value
        End Set
    End Property

    Public Sub [Select]() Implements IDataLabel.Select
        Me.COMObject.Select
    End Sub

    Public Property Top As Double Implements IDataLabel.Top
        Get
            Return Me.COMObject.Top
        End Get
        Set
            Me.COMObject.Top = Value
        End Set
    End Property
End Class
