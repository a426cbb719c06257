' Orders Excel names by their text after a leading sheet prefix such as 'Sales'! is stripped, so
' sheet-scoped names sort by their bare name. A comparer built from a names collection whose
' Parent is a worksheet uses that collection's ParentName as the prefix for every name. Otherwise
' each name's own ParentName is used. The string overloads compare a name against plain text,
' which the binary search in NameEnumerator relies on.
Namespace Fenmetia.Insight
Public Class NameComparer
  Inherits System.Collections.Generic.Comparer(Of Interfaces.Excel.IName)

  Dim _parentName As String

  ''' <summary>
  ''' Leaves _parentName as Nothing, so each comparison falls back to the name's own ParentName.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(names As Interfaces.Excel.INames)
    MyBase.New()
    _parentName = If(TypeOf names.Parent Is Interfaces.Excel.IWorksheet,
                     names.ParentName,
                     Nothing)
  End Sub

  Private Function TrimParentName(ByVal name As String, ByVal parentName As String) As String

    ' parentName must not be Nothing, since Replace is called on it. Apostrophes are doubled the
    ' way a quoted sheet name is escaped in a reference, so O'Brien matches as O''Brien.
    parentName = parentName.Replace("'", "''")

    Dim t = name.TrimStart("'"c)
    ' Trace for "'Sales'!Total" with parent Sales: "Sales'!Total", then "'!Total", then "Total".
    If t.StartsWith(parentName) Then
      t = t.Substring(parentName.Length)
    End If
    t = t.TrimStart("'"c).TrimStart("!"c)
    Return t

  End Function

  Public Overrides Function Compare(name1 As Interfaces.Excel.IName, name2 As Interfaces.Excel.IName) As Integer
    Dim n1 = If(_parentName, name1.ParentName)
    Dim n2 = If(_parentName, name2.ParentName)
    Return TrimParentName(name1.Name, n1).CompareTo(TrimParentName(name2.Name, n2))
  End Function

  Public Overloads Function Compare(x As Interfaces.Excel.IName, y As String) As Integer
    Return CompareNames(x.Name, y, If(_parentName, x.ParentName))
  End Function

  Public Overloads Function Compare(x As String, y As Interfaces.Excel.IName) As Integer
    Return CompareNames(x, y.Name, If(_parentName, y.ParentName))
  End Function

  Private Function CompareNames(ByVal name1 As String, ByVal name2 As String, ByVal parentName As String) As Integer
    name1 = TrimParentName(name1, parentName)
    name2 = TrimParentName(name2, parentName)
    Return name1.CompareTo(name2)
  End Function

End Class
End Namespace
