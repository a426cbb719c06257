' Declares two sheet-level wrappers. IOLEObjects offers only Add, for embedded or linked objects.
' IPageSetup exposes print layout as read-write properties: margins as Doubles, header and footer
' text for the left, center and right positions, and Boolean switches for centering, gridlines,
' black and white printing, and first-page headers.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IOLEObjects
    Inherits IExcelObject

    ''' <summary>
    ''' All of Add's arguments are optional, with position, size and icon index defaulting to -1,
    ''' and it returns an untyped Object rather than a wrapper.
    ''' </summary>
    Function Add(Optional ByVal ClassType As String = "", Optional ByVal FileName As String = "", Optional ByVal Link As Boolean = False, Optional ByVal DisplayAsIcon As Boolean = False, Optional ByVal IconFileName As String = "", Optional ByVal IconIndex As Integer = -1, Optional ByVal IconLabel As String = "", Optional ByVal Left As Double = -1, Optional ByVal Top As Double = -1, Optional ByVal Width As Double = -1, Optional ByVal Height As Double = -1) As Object

End Interface


Public Interface IPageSetup
    Inherits IExcelObject


    Property AlignMarginsHeaderFooter() As Boolean


    Property BlackAndWhite() As Boolean


    Property CenterHorizontally() As Boolean


    Property CenterVertically() As Boolean


    Property DifferentFirstPageHeaderFooter() As Boolean


    Property HeaderMargin() As Double


    Property FooterMargin() As Double


    Property BottomMargin() As Double


    Property LeftMargin() As Double


    Property RightMargin() As Double


    Property TopMargin() As Double


    Property PrintGridlines() As Boolean


    Property PrintHeader() As Boolean


    Property LeftHeader() As String


    Property LeftFooter() As String


    Property CenterHeader() As String


    Property CenterFooter() As String


    Property RightHeader() As String


    Property RightFooter() As String


End Interface
