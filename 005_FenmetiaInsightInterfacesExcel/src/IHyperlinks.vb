' Declares a named hyperlink and its collection. The collection adds a link at an anchor, with an
' optional sub-address, screen tip and display text, counts its links, and deletes them.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IHyperlink
    Inherits IExcelObject


    Property Name() As String


End Interface


Public Interface IHyperlinks
    Inherits IExcelObject, IEnumerable(Of IHyperlink)

    Function Add(ByVal Anchor As Object, ByVal Address As String, Optional ByVal SubAddress As Object = Nothing, Optional ByVal ScreenTip As Object = Nothing, Optional ByVal TextToDisplay As Object = Nothing) As IHyperlink

    ReadOnly Property Count() As Integer


    Sub Delete()


End Interface
