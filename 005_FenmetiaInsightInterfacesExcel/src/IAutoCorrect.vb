' Exposes the host's AutoCorrect switches as read-write Boolean properties on a wrapper object,
' and imports the interop namespace only when NET_5 is undefined.
#If NET_5 Then
#Else
Imports Microsoft.Office.Interop.Excel
#End If

Public Interface IAutoCorrect
    Inherits IExcelObject


    Property AutoExpandListRange() As Boolean


    Property AutoFillFormulasInLists() As Boolean


    Property CapitalizeNamesOfDays() As Boolean


    Property CorrectCapsLock() As Boolean


    Property CorrectSentenceCap() As Boolean


    Property DisplayAutoCorrectOptions() As Boolean


    Property TwoInitialCapitals() As Boolean


End Interface
