Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' Builds a data model file: the user picks tables of a connection's database (BuildModelView),
    ''' and the chosen tables, with their columns, are written as a DataModel in a configuration file
    ''' that the add-in can load.
    ''' </summary>
    Friend NotInheritable Class BuildModelController

        ''' <summary>
        ''' Handed to a new TablesViewModel on each call to ShowForm.
        ''' </summary>
        Private ReadOnly _connections As IEnumerable(Of Connection)
        ''' <summary>
        ''' Set by ShowForm; the view's event handlers close the dialog through it.
        ''' </summary>
        Private _form As InsightForm(Of BuildModelView)

        Friend Sub New(connections As IEnumerable(Of Connection))
            _connections = connections
        End Sub

        Friend Sub ShowForm()
            Try
                Dim viewModel As New TablesViewModel(_connections)
                _form = InsightFormFactory.GetFixedInsightForm(Of BuildModelView)("Build Model")
                Dim view As IBuildModelView = _form.ChildControl
                view.InitialiseView(viewModel)
                ' Handlers are attached before the modal dialog and detached in Finally, so
                ' showing the form again does not run them twice.
                AddHandler view.BuildAndClose, AddressOf View_BuildAndClose
                AddHandler view.Cancel, AddressOf View_Cancel
                Try
                    ' Blocks until a handler sets the form's DialogResult or the user closes it.
                    _form.ShowDialog(ExcelWindow.GetWin32Window())
                Finally
                    RemoveHandler view.BuildAndClose, AddressOf View_BuildAndClose
                    RemoveHandler view.Cancel, AddressOf View_Cancel
                    view.ClosingView()
                    viewModel.CleanUpCacheAsync()
                End Try
            Catch ex As Exception
                XDIFMsgBox.ShowEx(ex)
            End Try
        End Sub

        Private Sub View_BuildAndClose(sender As Object, e As BuildModelEventArgs)
            Try
                WriteModel(e)
                ' Set only once the model is written, which closes the modal form; a failed write
                ' leaves the form open with the error shown.
                _form.DialogResult = DialogResult.OK
                ' Opens the written file with the program the system associates with it.
                If e.OpenOutput Then Process.Start(e.OutputPath)
            Catch ex As Exception
                XDIFMsgBox.ShowEx(New InsightException("Unable to build the model.", ex))
            End Try
        End Sub

        Private Sub View_Cancel(sender As Object, e As EventArgs)
            _form.DialogResult = DialogResult.Cancel
        End Sub

        ''' <summary>
        ''' Writes the model named e.ModelName with e.Tables to e.OutputPath.
        ''' </summary>
        Friend Shared Sub WriteModel(e As BuildModelEventArgs)
            Dim model As New DBModelInfo With {.Name = e.ModelName}
            ' Each chosen table becomes a DBTableInfo and each of its columns a DBColumnInfo,
            ' copying names, aliases, data types and descriptions.
            model.DBTableInfos = e.Tables.Select(Function(table) New DBTableInfo With {
                .Name = table.Name,
                .Alias = table.Alias,
                .Schema = table.Schema,
                .TableName = table.TableName,
                .Description = table.Description,
                .DBColumnInfos = table.DBColumns.Select(Function(column) New DBColumnInfo With {
                    .Name = column.Name,
                    .Alias = column.Alias,
                    .DataType = column.DataType,
                    .Description = column.Description}).ToArray()}).ToArray()

            Dim file As New ConfigurationFile(e.OutputPath, False)
            ' The file holds only this one model.
            file.RootInfo.DBModels = {model}
            file.Save()
        End Sub

    End Class
End Namespace
