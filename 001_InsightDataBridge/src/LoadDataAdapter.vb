Imports System.Data.Common

''' <summary>
''' Provides a mechanism for loading data into a dataset.
''' </summary>
''' <remarks>
''' Remote data readers are not seekable.  To provide a reader to the data adapter, 
''' you must populate the properties of the selectCommand.
''' </remarks>
Public Class LoadDataAdapter
  Inherits DataAdapter

  ''' <summary>
  ''' The command supplies the reader for every Fill overload except the one that takes a reader
  ''' directly.
  ''' </summary>
  Private _selectCommand As IDbCommand

  Public Sub New(selectCommand As IDbCommand)
    _selectCommand = selectCommand
  End Sub

  Public ReadOnly Property SelectCommand As IDbCommand
    Get
      Return _selectCommand
    End Get
  End Property

  ''' <summary>
  ''' Adds or refreshes rows in the dataset to match thats in the datasource.
  ''' </summary>
  ''' <param name="dataSet">The dataset to fill with rows from the data reader.</param>
  ''' <returns>The number of rows successfuly added to or refreshed in the dataset.</returns>
  Public Overloads Function Fill(dataSet As DataSet) As Integer
    ' A start of 0 and a maximum of 0 mean reading from the first record with no limit.
    Return Fill(dataSet, 0, 0)
  End Function

  ''' <summary>
  ''' Adds or refreshes rows in the dataset to match thats in the datasource.
  ''' </summary>
  ''' <param name="dataSet">The dataset to fill with rows from the data reader.</param>
  ''' <param name="startRecord">The record to start reading.</param>
  ''' <param name="maxRecords">The number of records to read.</param>
  ''' <returns>The number of rows successfuly added to or refreshed in the dataset.</returns>
  Public Overloads Function Fill(dataSet As DataSet, startRecord As Integer, maxRecords As Integer) As Integer
    ' Each call adds a new table to the dataset, so calling this twice leaves two tables rather
    ' than refreshing one.
    Dim dataTable = New DataTable
    dataSet.Tables.Add(dataTable)
    Return Fill(dataTable, startRecord, maxRecords)
  End Function

  ''' <summary>
  ''' Adds or refreshes rows in the datatable to match thats in the datasource.
  ''' </summary>
  ''' <param name="dataTable">The datatable to fill with rows from the data reader.</param>
  ''' <returns>The number of rows successfuly added to or refreshed in the datatable.</returns>
  Public Overloads Function Fill(dataTable As DataTable) As Integer
    Return Fill(dataTable, 0, 0)
  End Function

  ''' <summary>
  ''' Adds or refreshes rows in the datatable to match thats in the datasource.
  ''' </summary>
  ''' <param name="dataTable">The datatable to fill with rows from the data reader.</param>
  ''' <param name="startRecord">The record to start reading.</param>
  ''' <param name="maxRecords">The maximum number of records to read.</param>
  ''' <returns>The number of rows successfuly added to or refreshed in the datatable.</returns>
  Public Overloads Function Fill(dataTable As DataTable, startRecord As Integer, maxRecords As Integer) As Integer
    Dim connection = SelectCommand.Connection
    ' Only a connection the caller left closed is opened here and closed again afterwards; an open
    ' connection is left open.
    Dim wasClosed = connection.State = ConnectionState.Closed
    If wasClosed Then
      connection.Open()
    End If

    Dim filledCount As Integer

    Try
      Using reader = SelectCommand.ExecuteReader()
        ' The reader cannot seek, so records before startRecord are read and discarded.
        filledCount = MyBase.Fill({dataTable}, reader, startRecord, maxRecords)
      End Using
    Finally
      If wasClosed Then
        connection.Close()
      End If
    End Try

    Return filledCount
  End Function

  ''' <summary>
  ''' Uses the caller's reader and never touches SelectCommand or its connection; the row count from
  ''' the base fill is not returned.
  ''' </summary>
  Public Overloads Sub Fill(dataset As DataSet, startRecord As Integer, maxRecords As Integer, srcTable As String, reader As IDataReader)
    MyBase.Fill(dataset, srcTable, reader, startRecord, maxRecords)
  End Sub

End Class
