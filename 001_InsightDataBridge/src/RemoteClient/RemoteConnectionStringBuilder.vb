Imports System.Data.Common


Namespace RemoteClient
''' <summary>
'''   Provides a means to create and manage the contents of connection strings used by the
'''   <see cref="RemoteConnection"></see> class.
''' </summary>
''' <remarks></remarks>
Public Class RemoteConnectionStringBuilder
    Inherits DbConnectionStringBuilder

#Region " Private Classes "

    Private Class KeyWords

    End Class

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RemoteConnectionStringBuilder" /> class.
    '''</summary>
    '''<remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the RemoteConnectionStringBuilder class and sets the ConnectionString property if a connectionString is supplied.
    ''' </summary>
    ''' <param name="connectionString">A RemoteData connection string.</param>
    Public Sub New(ByVal connectionString As String)
        MyClass.New()
        Me.ConnectionString = connectionString
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    '''   Gets a value that indicates whether the <see cref="RemoteConnectionStringBuilder" />
    '''   has a fixed size.
    ''' </summary>
    ''' <returns>
    '''   true in all cases.
    ''' </returns>
    Public Overrides ReadOnly Property IsFixedSize() As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    '''   Gets or sets the value associated with the specified key.
    ''' </summary>
    ''' <param name="keyword">The key to access in the collection.</param>
    ''' <returns>
    '''   The value at the specified key or null if a key is not present in the connection string.
    ''' </returns>
    Default Public Overrides Property Item(ByVal keyword As String) As Object
        Get
            Dim value As Object = Nothing

            If keyword.Equals("ApiKey", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ApiKey
            End If

            If keyword.Equals("Endpoint", StringComparison.OrdinalIgnoreCase) Then
                value = Me.Endpoint
            End If

            If keyword.Equals("Provider Assembly", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ProviderAssembly
            End If

            If keyword.Equals("Provider Type", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ProviderType
            End If

            If keyword.Equals("Provider Connection String", StringComparison.OrdinalIgnoreCase) Then
                value = Me.ProviderConnectionString
            End If

            Return value

        End Get
        Set(value As Object)

            If value Is Nothing Then
                Me.Remove(keyword)
            Else
                Dim tempValue As String = TryCast(value, String)

                If keyword.Equals("ApiKey", StringComparison.OrdinalIgnoreCase) Then
                    Me.ApiKey = tempValue
                End If

                If keyword.Equals("Endpoint", StringComparison.OrdinalIgnoreCase) Then
                    Me.Endpoint = tempValue
                End If

                If keyword.Equals("Provider Assembly", StringComparison.OrdinalIgnoreCase) Then
                    Me.ProviderAssembly = tempValue
                End If

                If keyword.Equals("Provider Type", StringComparison.OrdinalIgnoreCase) Then
                    Me.ProviderType = tempValue
                End If

                If keyword.Equals("Provider Connection String", StringComparison.OrdinalIgnoreCase) Then
                    Me.ProviderConnectionString = tempValue
                End If

            End If

        End Set
    End Property

    ''' <summary>
    '''   Gets an <see cref="ICollection" /> containing the keys within the
    ''' <see
    '''     cref="RemoteConnectionStringBuilder" />
    ''' .
    ''' </summary>
    ''' <returns>
    '''   An <see cref="ICollection" /> containing the keys.
    ''' </returns>
    Public Overrides ReadOnly Property Keys() As ICollection
        Get
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(New String() {"ApiKey", "Endpoint", "Provider Assembly", "Provider Type", "Provider Connection String"})
        End Get
    End Property

    ''' <summary>
    '''   Gets the API Key that was assigned in the ApiKey property of the <see cref="RemoteConnectionStringBuilder" /> object.
    '''   </summary>
    Public Property ApiKey() As String
        Get
            Return Me._apiKey
        End Get
        Set(value As String)
            Me._apiKey = value
            MyBase.Item("ApiKey") = value
        End Set
    End Property
    Private _apiKey As String

    ''' <summary>
    '''   Gets the endpoint the <see cref="RemoteConnection"></see> will connect to.
    ''' </summary>
    Public Property Endpoint As String
        Get
            Return Me._endpoint
        End Get
        Set(value As String)
            Me._endpoint = value
            MyBase.Item("Endpoint") = value
        End Set
    End Property
    Private _endpoint As String

    ''' <summary>
    '''   Gets the ProviderAssembly of the database provider that the <see cref="RemoteConnection"></see> will use.
    ''' </summary>
    Public Property ProviderAssembly As String
        Get
            Return Me._providerAssembly
        End Get
        Set(value As String)
            Me._providerAssembly = value
            MyBase.Item("Provider Assembly") = value
        End Set
    End Property
    Private _providerAssembly As String

    ''' <summary>
    '''   Gets the ProviderType of the database provider that the <see cref="RemoteConnection"></see> will use.
    ''' </summary>
    Public Property ProviderType As String
        Get
            Return Me._providerType
        End Get
        Set(value As String)
            Me._providerType = value
            MyBase.Item("Provider Type") = value
        End Set
    End Property
    Private _providerType As String

    ''' <summary>
    '''   Gets the ProviderConnectionString of the database provider that the <see cref="RemoteConnection"></see> will use.
    ''' </summary>
    Public Property ProviderConnectionString As String
        Get
            Return Me._providerConnectionString
        End Get
        Set(value As String)
            Me._providerConnectionString = value
            MyBase.Item("Provider Connection String") = value
        End Set
    End Property
    Private _providerConnectionString As String


#End Region

#Region " Public Methods "


    ''' <summary>
    '''   Determines whether the <see cref="RemoteConnectionStringBuilder" /> contains a
    '''   specific key.
    ''' </summary>
    ''' <param name="keyword">
    '''   The key to locate in the <see cref="RemoteConnectionStringBuilder" />.
    ''' </param>
    ''' <returns>
    '''   true if the <see cref="RemoteConnectionStringBuilder" /> contains an entry with the
    '''   specified key; otherwise <c>false</c>.
    ''' </returns>
    ''' <exception cref="ArgumentNullException">
    '''   The key cannot be a null reference (Nothing in Visual Basic).
    ''' </exception>
    Public Overrides Function ContainsKey(keyword As String) As Boolean
        Return MyBase.ContainsKey(keyword)
    End Function

    ''' <summary>
    '''   Clears the <see cref="RemoteConnectionStringBuilder" /> instance.
    ''' </summary>
    Public Overrides Sub Clear()
        MyBase.Clear()
        Me._apiKey = Nothing
        Me._endpoint = Nothing
        Me._providerAssembly = Nothing
        Me._providerType = Nothing
        Me._providerConnectionString = Nothing

    End Sub

    ''' <summary>
    '''   Removes the entry with the specified key from the <see cref="RemoteConnectionStringBuilder" /> instance.
    ''' </summary>
    ''' <param name="keyword">The key of the key/value pair to be removed from the connection string in this <see cref="RemoteConnectionStringBuilder" /> .</param>
    ''' <returns>
    '''   <c>true</c> if the key existed within the connection string and was removed;
    '''   <c>false</c> if the key did not exist.
    ''' </returns>
    ''' <exception cref="ArgumentNullException">
    '''   <paramref
    '''     name="keyword" />
    '''   cannot be a null reference (Nothing in Visual Basic).
    ''' </exception>
    Public Overrides Function Remove(keyword As String) As Boolean
        If keyword.Equals("ApiKey", StringComparison.OrdinalIgnoreCase) Then
            Me._apiKey = Nothing
        End If

        If keyword.Equals("Endpoint", StringComparison.OrdinalIgnoreCase) Then
            Me._endpoint = Nothing
        End If

        If keyword.Equals("Provider Assembly", StringComparison.OrdinalIgnoreCase) Then
            Me._providerAssembly = Nothing
        End If

        If keyword.Equals("Provider Type", StringComparison.OrdinalIgnoreCase) Then
            Me._providerType = Nothing
        End If

        If keyword.Equals("Provider Connection String", StringComparison.OrdinalIgnoreCase) Then
            Me._providerConnectionString = Nothing
        End If


        Return MyBase.Remove(keyword)
    End Function

    ''' <summary>
    '''   Retrieves a value that corresponds to the supplied key from this <see cref="RemoteConnectionStringBuilder" />.
    ''' </summary>
    ''' <param name="keyword">
    '''   The key of the item to retrieve.
    ''' </param>
    ''' <param name="value">
    '''   The value that corresponds to the requested key, or <c>Nothing</c> if the key is not
    '''   found.
    ''' </param>
    ''' <returns>
    '''   <c>true</c> if <paramref name='keyword' /> was found within the connection string, <c>false</c>
    '''   otherwise.
    ''' </returns>
    ''' <exception cref="ArgumentNullException">
    '''   The value of <paramref
    '''     name="keyword" />
    '''   cannot be a null reference (Nothing in Visual Basic).
    ''' </exception>
    Public Overrides Function TryGetValue(keyword As String, ByRef value As Object) As Boolean
        Dim found As Boolean
        If Me.ContainsKey(keyword) Then
            value = Me(keyword)
            found = True
        Else
            value = Nothing
            found = False
        End If
        Return found
    End Function

#End Region

End Class
End Namespace
