' Creates Excel custom task panes that host a user control of type T, and caches them by title.
' The shorter GetTaskPane overloads fill in defaults (600 by 600, docked right, no dock
' restriction) and all pass through the four-argument version. That version builds a pane only on
' the first request for a title; later requests get the cached pane. The hosted control can ask
' its pane to grow by raising ResizeHost. GetVisible, HideVisible, AnyVisible and SetPrevious all
' act on the first visible pane in the cache.
Imports ExcelDna.Integration.Extensibility
Imports ExcelDna.Integration.CustomUI

Namespace Fenmetia.Insight
Public Class InsightTaskPaneFactory

  ''' <summary>
  ''' The title is the only key, so a later call with the same title returns the existing pane even
  ''' if T, size or dock differ. Nothing in this class removes entries.
  ''' </summary>
  Private Shared Property VisibleTaskPanes As New Dictionary(Of String, CustomTaskPane)
  Private Shared _previousTaskPane As CustomTaskPane

  Public Shared Function GetTaskPane(Of T As Insight.ExtendedUserControl)(title As String) As CustomTaskPane
    Return GetTaskPane(Of T)(title, New Size(600, 600))
  End Function

  Public Shared Function GetTaskPane(Of T As Insight.ExtendedUserControl)(title As String, size As Size) As CustomTaskPane
    Return GetTaskPane(Of T)(title, size, MsoCTPDockPosition.msoCTPDockPositionRight)
  End Function

  Public Shared Function GetTaskPane(Of T As Insight.ExtendedUserControl)(title As String, size As Size, dockPosition As MsoCTPDockPosition) As CustomTaskPane
    Return GetTaskPane(Of T)(title, size, dockPosition, MsoCTPDockPositionRestrict.msoCTPDockPositionRestrictNone)
  End Function

  Public Shared Function GetTaskPane(Of T As Insight.ExtendedUserControl)(title As String, size As Size, dockPosition As MsoCTPDockPosition, docPositionRestrict As MsoCTPDockPositionRestrict) As CustomTaskPane

    If (Not VisibleTaskPanes.ContainsKey(title)) Then

      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

      Dim customTaskPane As CustomTaskPane = CustomTaskPaneFactory.CreateCustomTaskPane(GetType(T), title)
      With customTaskPane
        ' set the floating dock position first to allow manual setting of Width later
        .DockPosition = MsoCTPDockPosition.msoCTPDockPositionFloating

        'set the default width so that it won't cause a re-size of the container when the TaskPane is hidden
        If size.Width > 0 Then .Width = size.Width

        'set the default height so that it won't cause a re-size of the container when the TaskPane is hidden
        If size.Height > 0 Then .Height = size.Height

        ' Width and height were set while floating. After the real dock is applied, only the size
        ' along the docked edge is set again.
        .DockPosition = dockPosition

        'set the version width too
        Select Case .DockPosition
          ' Left and right docks take the width, top and bottom docks take the height. A floating
          ' dock matches neither case and keeps the sizes set above.
          Case MsoCTPDockPosition.msoCTPDockPositionLeft, MsoCTPDockPosition.msoCTPDockPositionRight
            If size.Width > 0 Then .Width = size.Width
          Case MsoCTPDockPosition.msoCTPDockPositionTop, MsoCTPDockPosition.msoCTPDockPositionBottom
            If size.Height > 0 Then .Height = size.Height
        End Select

        .DockPositionRestrict = docPositionRestrict
        AddHandler .VisibleStateChange, AddressOf TaskPane_VisibleStateChange
        ' The constraint on T makes the content an ExtendedUserControl, so the cast holds and the
        ' control can request resizes.
        AddHandler DirectCast(.ContentControl, ExtendedUserControl).ResizeHost, AddressOf ContentControl_ResizeHost

      End With
      VisibleTaskPanes.Add(title, customTaskPane)

      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
    End If

    Return VisibleTaskPanes.Item(title)
  End Function

  Public Shared Function GetTaskPane(contentControl As Insight.ExtendedUserControl) As CustomTaskPane
    ' Returns Nothing when no cached pane hosts this control, since SingleOrDefault yields the
    ' default for an empty match.
    Return (From item In VisibleTaskPanes.Values
            Where item.ContentControl Is contentControl
            Select item).SingleOrDefault
  End Function

  Public Shared Sub RestorePrevious()

    If (_previousTaskPane IsNot Nothing) Then
      '' previous taskpane is not restored -- this causes problems when opening new films in film viewer.
    End If

  End Sub
  Public Shared Sub SetPrevious()

    _previousTaskPane = GetVisible()

  End Sub

  Public Shared Function GetVisible() As CustomTaskPane
    ' Several panes may be visible at once; this takes the first in the dictionary's enumeration
    ' order.
    Return VisibleTaskPanes.Values.Where(Function(item) item.Visible).FirstOrDefault
  End Function

  Public Shared Sub ClearPrevious()
    _previousTaskPane = Nothing
  End Sub

  Public Shared Sub HideVisible()
    Dim taskPane = GetVisible()
    If taskPane IsNot Nothing Then
      taskPane.Visible = False
    End If
  End Sub
  ''' <summary>
  ''' Registered with Excel-DNA as a hidden function, so Excel can query this method.
  ''' </summary>
  <ExcelDna.Integration.ExcelFunction(IsHidden:=True)>
  Public Shared Function AnyVisible() As Boolean
    Dim taskPane = GetVisible()
    Return taskPane IsNot Nothing

  End Function

  Private Shared Sub TaskPane_VisibleStateChange(CustomTaskPaneInst As CustomTaskPane)

    If CustomTaskPaneInst.Visible Then
    End If

  End Sub

  Private Shared Sub ContentControl_ResizeHost(sender As Object, e As ExtendedUserControl.SizeEventArgs)

    Dim customTaskPane As CustomTaskPane = GetTaskPane(DirectCast(sender, ExtendedUserControl))
    ' Panes only grow here, and zero or negative sizes are ignored. For example, with a pane 400
    ' wide, a request of 600 sets 600 and a request of 300 leaves 400.
    If e.Size.Width > 0 Then
      If (e.Size.Width > customTaskPane.Width) Then
        customTaskPane.Width = e.Size.Width
      End If
    End If
    If e.Size.Height > 0 Then
      If (e.Size.Height > customTaskPane.Height) Then
        customTaskPane.Height = e.Size.Height
      End If
    End If
  End Sub

End Class
End Namespace
