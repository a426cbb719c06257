' Declares chart data labels: a counted, indexed collection, and for each label its caption, font,
' position, orientation and coordinates, plus Select. Position and orientation use interop enums,
' which are imported only when NET_5 is undefined.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IDataLabels
    Inherits IExcelObject, IEnumerable(Of IDataLabel)

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IDataLabel


End Interface

Public Interface IDataLabel
    Inherits IExcelObject

    Property Caption() As String


    ReadOnly Property Font() As IFont


    Property Left() As Double


    Property Orientation() As xlOrientation


    Property Position() As xlDataLabelPosition


    Sub [Select]()


    Property Top() As Double


End Interface
