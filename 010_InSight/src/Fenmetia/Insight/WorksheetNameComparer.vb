' Treats two worksheets as equal when both are Nothing or both have the same Name, for use by
' hashed collections. The members are Private, so they are reachable only through
' IEqualityComparer.
Namespace Fenmetia.Insight
Public Class WorksheetNameComparer
  Implements System.Collections.Generic.IEqualityComparer(Of Interfaces.Excel.IWorksheet)

  Private Overloads Function Equals(x As Interfaces.Excel.IWorksheet, y As Interfaces.Excel.IWorksheet) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of Interfaces.Excel.IWorksheet).Equals
    If x Is Nothing Then
      Return y Is Nothing
    Else
      Return y IsNot Nothing AndAlso x.Name = y.Name
    End If
  End Function
  Private Function GetHashCode(obj As Interfaces.Excel.IWorksheet) As Integer Implements System.Collections.Generic.IEqualityComparer(Of Interfaces.Excel.IWorksheet).GetHashCode
    If obj Is Nothing Then
      ' Nothing hashes to 0, consistent with Equals treating two Nothing values as equal.
      Return 0
    Else
      Return obj.Name.GetHashCode
    End If
  End Function
End Class
End Namespace
