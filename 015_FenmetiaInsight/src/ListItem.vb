Imports ExcelDna.Integration

Namespace Fenmetia.Insight

  ''' <summary>
  ''' LI returns its value unchanged; rowIndex and colIndex have no effect on the result.
  ''' </summary>
  Public Class ListItem

    ''' <summary>
    '''  Function used to display list items (InternalKey and InternalDescription). Used for internal purposes only.
    ''' </summary>
    <ExcelFunction(isHidden:=True)>
    Public Shared Function LI(ByVal value As Object, ByVal rowIndex As Integer, ByVal colIndex As Integer) As Object

      ' Just return value
      Return value

    End Function

  End Class

End Namespace
