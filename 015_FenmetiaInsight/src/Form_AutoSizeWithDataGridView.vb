Namespace Fenmetia.Insight
Friend Module Form_AutosizeWithDataGridView

  ' <summary>
  ' Shrink or expand Form so that it will be exactly
  ' as wide as necessary to display the DataGridView.  Also set
  ' column sizes appropriately and position form so that it is centered
  ' around its original location.
  ' </summary>
  ' <param name="target">The Form to be resized.</param>
  ' <param name="DataGridView">The DataGridView to fit form to.</param>
  Friend Sub AutosizeWithDataGridView(ByVal target As Form, ByVal DataGridView As DataGridView)
    ' This resolves to the Integer overload further down, not the DataTable one. The width is that
    ' of the working area of the screen holding the form's top-left corner.
    AutosizeWithDataGridView(target, DataGridView, Screen.GetWorkingArea(target.Location).Width)
  End Sub

  '' <summary>
  '' Shrink or expand Form so that it will be exactly
  '' as wide as necessary to display the DataGridView.  Also set
  '' column sizes appropriately and position form so that it is centered
  '' around its original location.
  '' </summary>
  '' <param name="target">The Form to be resized.</param>
  '' <param name="dataGridView">The DataGridView to fit form to.</param>
  '' <param name="dataTable">The DataTable that will populate dataGridView.</param>
  '' <remarks></remarks>
  Friend Sub AutosizeWithDataGridView(ByVal target As Form, ByVal dataGridView As DataGridView, ByVal dataTable As System.Data.DataTable)
    ' The limit is the working area of the screen holding the form's top-left corner.
    AutosizeWithDataGridView(target, dataGridView, dataTable, Screen.GetWorkingArea(target.Location).Width)
  End Sub

  '' <summary>
  '' Size the columns of the DataGridView to the contents of the DataTable and
  '' widen the form if it is narrower than needed, up to maxWidth.
  '' </summary>
  '' <param name="target">The Form to be resized.</param>
  '' <param name="dataGridView">The DataGridView to fit form to.</param>
  '' <param name="dataTable">The DataTable that will populate dataGridView.</param>
  '' <param name="maxWidth">The maximum usable width.</param>
  Friend Sub AutosizeWithDataGridView(ByVal target As Form, ByVal dataGridView As DataGridView, ByVal dataTable As System.Data.DataTable, ByVal maxWidth As Integer)
    Dim neededWidth As Integer = Math.Max(dataGridView.Margin.Left, dataGridView.Margin.Right)
    ' Here the scroll bar width is always added, whatever the row count.
    neededWidth += ResizeDataGridViewColumns(dataGridView, dataTable) + SystemInformation.VerticalScrollBarWidth

    'Limit to maximum usable width.
    neededWidth = Math.Min(neededWidth, maxWidth - 200)

    ' The form only ever grows here. If maxWidth is 200 or less, neededWidth is at most zero and
    ' nothing changes.
    If neededWidth > dataGridView.Width Then
      ResizeFormToDataGridView(target, dataGridView, neededWidth)
    End If
  End Sub

'  ' <summary>
'  ' Resize the master pane width based on the DataGridView's
'  ' column widths.
'  ' </summary>
'  ' <param name="dataGridView">The DataGridView control.</param>
'  ' <returns>Total needed width.</returns>
Private Function ResizeDataGridViewColumns(ByRef dataGridView As DataGridView, ByVal dataTable As System.Data.DataTable) As Integer
  ' As a side effect, the MinimumWidth of every visible column is set. The return value is the sum
  ' for visible columns only.
  Dim totalWidth As Integer = 0
  ' <summary>
  ' Padding between a cell's content and the cell's border.
  ' </summary>
  Dim paddingWidth As Integer = 0

  If dataGridView.RowTemplate IsNot Nothing Then
    paddingWidth = dataGridView.RowTemplate.DefaultCellStyle.Padding.Left + dataGridView.RowTemplate.DefaultCellStyle.Padding.Right
  End If

  Using myGraphics As Drawing.Graphics = dataGridView.CreateGraphics()
    ' Grid column i is measured against DataTable column i, so the table must have at least as
    ' many columns as the grid. Hidden grid columns are skipped, but the indexes stay aligned.
    For i As Integer = 0 To dataGridView.Columns.Count - 1
      Dim n As Integer = i
      If dataGridView.Columns(n).Visible Then
        ' Get the width needed for the column header.
        Dim neededWidth As Integer = dataGridView.Columns(n).GetPreferredWidth(DataGridViewAutoSizeColumnMode.ColumnHeader, True)

        ' Now measure the width needed for the column's longest string.  In case
        ' two strings that are within points of each other from being the longest,
        ' we need to measure both.  We measure in EmSize, points, to ensure
        ' accuracy, even though final display may use some other unit for size, 
        ' such as pixels.  For example, measuring in pixels can sometimes cause
        ' enough precision error in the width to allow the string to be truncated.
        ' Typically, a user would have a hard time looking at two strings that are 
        ' within points of each other.
        Dim candidateStrings = (From dataRow In dataTable
                                Where dataRow.Field(Of Object)(n) IsNot Nothing
                                Select text = dataRow.Field(Of Object)(n).ToString).ToArray()

        ' Null and DBNull fields are left out. A column with no values keeps its header width.
        If candidateStrings.Length > 0 Then
          ' sort by length
          Dim sorted = From s In candidateStrings
                       Order By s.Length

          ' Only the string with the most characters is measured. Order By is stable, so among
          ' equal lengths the last one in table order wins.
          Dim longestString As String = sorted.ToArray.Last
          Dim stringSize As SizeF = myGraphics.MeasureString(longestString, dataGridView.Font)

          ' CType rounds to the nearest even integer. For example, 57.5 becomes 58 and 56.5
          ' becomes 56.
          Dim stringWidth As Integer = CType(stringSize.Width + paddingWidth, Integer)
          If stringWidth > neededWidth Then
            neededWidth = stringWidth
          End If
        End If

        ' If the contents might ever exceed MinimumWidth,
        ' then don't use this resize code.  It locks the
        ' column width programmatically.  This could also
        ' belong in a Resize event handler, rather than here.
        dataGridView.Columns(n).MinimumWidth = neededWidth
        totalWidth += neededWidth
      End If
    Next
  End Using
  Return totalWidth
End Function

'' <summary>
'' Resize the form to its necessary width and move the left and top so that
'' the middle of the form stays in place if possible.
'' </summary>
'' <param name="target"></param>
'' <param name="neededWidth">The width needed to contain the datagridview.</param>
'' <remarks></remarks>
Private Sub ResizeFormToDataGridView(ByRef target As Form, ByRef dataGridView As DataGridView, ByVal neededWidth As Int32)
  'Even if the threshold is changed the window must sit within the 
  'usable desktop area.
  Dim formLeftThres As Integer = 200 + Screen.GetWorkingArea(target.Location).X

  ' Growth is split evenly between the two sides. For example, needed 600 against a 400 grid moves
  ' Left by 100 and adds 200 to Width. Hidden forms always take the Else branch.
  If (target.Visible AndAlso target.Left - (neededWidth - dataGridView.Width) \ 2 < formLeftThres) Then
    ' The form is pinned at the threshold (or stays where it is if already left of it), and the
    ' width grows by twice the room that was left, so the center stays put. For example, Left 260
    ' with a threshold of 200 adds 120.
    target.Width += Math.Max(target.Left - formLeftThres, 0) * 2
    target.Left = Math.Min(target.Left, formLeftThres)
    dataGridView.ScrollBars = ScrollBars.Both
  Else
    target.Left -= (neededWidth - dataGridView.Width) \ 2
    target.Width += neededWidth - dataGridView.Width
  End If

  ' The width is capped at twice the height. For example, width 1000 and height 300 gives height
  ' 500, and Top moves up by 50, a quarter of the growth.
  If target.Width > target.Height * 2 Then
    target.Top = target.Top - (target.Width \ 2 - target.Height) \ 4
    target.Height = target.Width \ 2
  End If
End Sub

Friend Sub AutosizeWithDataGridView(target As Form, DataGridView As DataGridView, maxWidth As Integer)

  'The minimum size the complete window should be reduced to not be squeezed 
  '(This is a very lazy approach here and may be improved).
  Dim formMinWidth As Integer = 200
  Dim formLeftThres As Integer = formMinWidth + Screen.GetWorkingArea(target.Location).X

  'In long lists VerticalScrollBarWidth has to be added
  'Even if the threshold is changed the window must sit within the 
  'usable desktop area.
  Dim neededWidth As Int32
  Dim visibleColumns As Integer

  'Get needed width of the DataGridView.
  'First of all this includes the DataGridView margins and paddings.
  neededWidth = Math.Max(DataGridView.Margin.Left, DataGridView.Margin.Right)

  'Depending on the scrollbars of the DataGridView, a list of e.g. 
  'one row is shown without a scrollbar, but the width additional 
  'columns would then be 17 wider than without. The following ensures,
  'that the scrollbar is acconted for, when it is needed.
  If DataGridView.Rows.GetRowsHeight(DataGridViewElementStates.Visible) >= DataGridView.Height Then
    neededWidth += SystemInformation.VerticalScrollBarWidth
  End If

  'Add column widths.
  Dim column As DataGridViewColumn
  For Each column In DataGridView.Columns
    ' Once the form's DialogResult is Cancel, the remaining columns add no width.
    If column.Visible And target.DialogResult <> DialogResult.Cancel Then

      ' A visible form is measured by applying AllCells to the column. A hidden form has no
      ' layout, so its width is estimated with GetPreferredWidth.
      If target.Visible Then
        ' Columns that already have an explicit AutoSizeMode keep their current width.
        If column.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet Then
          'Granting time to process events(e.g. appying new 
          'column width) so that the next column is resized
          'depending on the removed space of the previous 
          'column.
          Application.DoEvents()

          column.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

          'If this is the last column revert to previous sizing-mode
          'in grid to allow fill and so that scrollbars are not falsely
          'shown. The AutoSizemode of this one is deactivated to make
          'current column width permanent.
          If column Is DataGridView.Columns.GetLastColumn(DataGridViewElementStates.Visible, DataGridViewElementStates.None) Then
            'Add space to allow for column separators in last column
            'if present.
            Dim newColumnWidth As Integer = column.Width + column.DefaultCellStyle.Padding.Right

            ' Going back to NotSet keeps the measured width fixed. The width is then set again
            ' with the padding added.
            column.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
            column.Width = newColumnWidth
          End If
        End If
        neededWidth += column.Width
      Else
          'This try to give an estimated width of not visible columns
          'but is really wrong in many cases
        Dim autoSizeMode As DataGridViewAutoSizeColumnMode = column.AutoSizeMode
        ' NotSet, None and Fill give no content width, so AllCells is used for the estimate.
        If {DataGridViewAutoSizeColumnMode.NotSet, DataGridViewAutoSizeColumnMode.None, DataGridViewAutoSizeColumnMode.Fill}.Contains(autoSizeMode) Then
          autoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        End If

          neededWidth += column.GetPreferredWidth(autoSizeMode, True)
      End If
      visibleColumns += 1
    End If
  Next
  'Limit to maximum usable width.
  neededWidth = Math.Min(neededWidth, maxWidth - formMinWidth)

  If neededWidth > DataGridView.Width Then
    ResizeFormToDataGridView(target, DataGridView, neededWidth)
  Else
    Dim fillNestableColumn As List(Of DataGridViewColumn)

    ' Header text is not wrapped, so AllCells measures each header on a single line.
    DataGridView.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
    fillNestableColumn = (From item As DataGridViewColumn In DataGridView.Columns Where item.Visible).ToList

    For i As Int32 = 0 To fillNestableColumn.Count - 1
      'Granting time to process events(e.g. appying new 
      'column width) so that the next column is resized
      'depending on the removed space of the previous 
      'column.
      If target.DialogResult = DialogResult.Cancel Then Exit Sub
      Application.DoEvents()

      Dim col As DataGridViewColumn = fillNestableColumn(i)

      col.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

      ' Every column except the last gets its preferred width. The last one fills whatever space
      ' is left.
      If i < fillNestableColumn.Count - 1 Then
        Dim nColWidth As Integer = col.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)
        col.Width = nColWidth
      Else
        'Using AutoSizeMode.fill allows the last column to fill the final space, which
        'prevents out of order column display. In this case, the column order is fixed by
        'whenever the final space is not used by filling the grid with the last column.
        col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
      End If
    Next
  End If

End Sub

End Module
End Namespace
