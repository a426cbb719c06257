' Collects the application's list, column and row separator characters, plus a comma, into a set,
' so duplicates such as a comma list separator appear only once.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Public Module GetArraySeperators
    <Extension>
    Public Function ez(target As IApplication) As ICollection(Of Char)
        Return New HashSet(Of Char) From {
            Convert.ToChar(target.International(XlApplicationInternational.xlListSeparator)),
            Convert.ToChar(target.International(XlApplicationInternational.xlColumnSeparator)),
            Convert.ToChar(target.International(XlApplicationInternational.xlRowSeparator)),
            ","c}
    End Function
End Module
End Namespace
