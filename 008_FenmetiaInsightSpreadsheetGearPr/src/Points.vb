' Defines chart-point wrappers. Points implements IPoints as an indexed, enumerable collection of
' IPoint, and Point implements IPoint with data labels and a position. Neither class holds fields
' or a wrapped library object. Every member of both throws NotImplementedException, including the
' generic and non-generic enumerators, so a For Each over Points fails as soon as it asks for an
' enumerator.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Points
   Inherits ExcelObject
   Implements IPoints

   Public ReadOnly Property Count As Integer Implements IPoints.Count
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public ReadOnly Property Item(ByVal index As Integer) As IPoint Implements IPoints.Item
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Function GetEnumerator() As IEnumerator(Of IPoint) Implements IPoints.GetEnumerator
      Throw New NotImplementedException()
   End Function

   ''' <summary>
   ''' This enumerator is private, so the public surface shows only the typed GetEnumerator. It is
   ''' reached only through the IEnumerable interface.
   ''' </summary>
   Private Function GetIEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Throw New NotImplementedException()
   End Function

   Public Overrides ReadOnly Property Application As IApplication
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Overrides Function Clone() As Object
      Throw New NotImplementedException()
   End Function
End Class

''' <summary>
''' Point follows IPoint: Left and Top are read-write, Width is read-only, and all three are Double.
''' </summary>
Public Class Point
   Inherits ExcelObject
   Implements IPoint

   ''' <summary>
   ''' The optional defaults show the value and hide every other label part, but the body throws
   ''' before any argument is read.
   ''' </summary>
   Public Sub ApplyDataLabels(Optional ByVal Type As xlDataLabelsType = xlDataLabelsType.xlDataLabelsShowValue, Optional ByVal LegendKey As Object = False, Optional ByVal AutoText As Object = False, Optional ByVal HasLeaderLines As Object = False, Optional ByVal ShowSeriesName As Object = False, Optional ByVal ShowCategoryName As Object = False, Optional ByVal ShowValue As Object = True, Optional ByVal ShowPercentage As Object = False, Optional ByVal ShowBubbleSize As Object = False, Optional ByVal Separator As Object = Nothing) Implements IPoint.ApplyDataLabels
      Throw New NotImplementedException()
   End Sub

   Public ReadOnly Property DataLabel As IDataLabel Implements IPoint.DataLabel
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Property Left As Double Implements IPoint.Left
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Double)
         Throw New NotImplementedException()
      End Set
   End Property

   Public Property Top As Double Implements IPoint.Top
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Double)
         Throw New NotImplementedException()
      End Set
   End Property

   Public ReadOnly Property Width As Double Implements IPoint.Width
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Overrides ReadOnly Property Application As IApplication
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Overrides Function Clone() As Object
      Throw New NotImplementedException()
   End Function
End Class
