Imports System.ServiceModel

''' <summary>
''' Contract for a client-driven session: open a connection, open a reader on it, page through its
''' rows, then close the reader and the connection. Every call carries an apiKey.
''' </summary>
<ServiceContract()>
Public Interface IRemoteDataService

    <OperationContract()>
    Function OpenConnection(ByVal apiKey As String, ByVal providerAssembly As String, ByVal providerType As String, ByVal connectionString As String) As Guid

    ''' <summary>
    ''' DBNull is declared as a known type so that parameter values holding database nulls can be
    ''' serialized.
    ''' </summary>
    <OperationContract()> _
    <ServiceKnownType(GetType(System.DBNull))> _
    Function OpenReader(
                        ByVal apiKey As String,
                        ByVal connectionId As Guid,
                        ByVal commandText As String,
                        ByVal parameters As System.Collections.Generic.IEnumerable(Of RemoteClient.RemoteParameter)) As Guid

    ''' <summary>
    ''' Returns at most maxRecords rows of the reader's result, starting at row startRecord.
    ''' </summary>
    <OperationContract()>
    Function ReadData(
                        ByVal apiKey As String,
                        ByVal readerId As Guid,
                        ByVal startRecord As Integer,
                        ByVal maxRecords As Integer) As DataTable

    <OperationContract()>
    Sub CloseReader(ByVal apiKey As String, ByVal readerId As Guid)

    <OperationContract()>
    Sub CloseConnection(ByVal apiKey As String, ByVal connectionId As Guid)

End Interface
