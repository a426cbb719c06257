Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Serialization

Namespace Fenmetia.Insight.Configuration
''' <summary>
''' The user's settings for one configuration file (automation and connection settings such as
''' tokens), kept in an XML file under the user's application data. Values marked with an
''' encryption algorithm are stored encrypted and handed back decrypted.
''' </summary>
Public Class UserSettingsService
    Implements IUserSettingsService

    ''' <summary>
    ''' All settings live in the repository, and this service keeps no state of its own. Adds and
    ''' reads go only to the repository's in-memory list until Save is called.
    ''' </summary>
    Private ReadOnly _repository As IUserSettingsRepository

    Public Sub New(configurationFile As String)
        ' The file path is derived from the configuration file by GetDefaultPath. Two services for
        ' the same configuration file, even with its path spelled in different case, share one XML
        ' file.
        Me.New(New UserSettingsRepository(UserSettingsRepository.GetDefaultPath(configurationFile)))
    End Sub

    Public Sub New(repository As IUserSettingsRepository)
        ' Rejected here so that later calls never meet a missing repository.
        If repository Is Nothing Then Throw New ArgumentNullException(NameOf(repository))
        _repository = repository
    End Sub

    Private Shared Function ConnectionContext(connectionNo As Integer) As String
        ' For example, connectionNo 3 gives the context "Connection-3". Each connection number
        ' therefore gets its own namespace for setting names.
        Return $"Connection-{connectionNo}"
    End Function

    Public Sub AddAutomationSetting(name As String, value As String, Optional encryptionAlgorithm As EncryptionAlgorithm = EncryptionAlgorithm.None) Implements IUserSettingsService.AddAutomationSetting
        AddSetting("Automation", name, value, encryptionAlgorithm)
    End Sub

    Public Sub AddConnectionSetting(connectionNo As Integer, name As String, value As String, Optional encryptionAlgorithm As EncryptionAlgorithm = EncryptionAlgorithm.None) Implements IUserSettingsService.AddConnectionSetting
        AddSetting(ConnectionContext(connectionNo), name, value, encryptionAlgorithm)
    End Sub

    Private Sub AddSetting(context As String, name As String, value As String, encryptionAlgorithm As EncryptionAlgorithm)
        ' The value is encrypted before it is stored, and the algorithm is stored beside it so
        ' that GetSetting can reverse it. An existing setting with the same context and name,
        ' compared case-insensitively, is replaced.
        _repository.AddOrUpdate(New UserSetting With {.Context = context, .Name = name, .EncryptionAlgorithm = encryptionAlgorithm, .Value = SettingEncryption.Encrypt(value, encryptionAlgorithm)})
    End Sub

    Public Function GetAutomationSetting(name As String) As String Implements IUserSettingsService.GetAutomationSetting
        Return GetSetting("Automation", name)
    End Function

    Public Function GetConnectionSetting(connectionNo As Integer, name As String) As String Implements IUserSettingsService.GetConnectionSetting
        Return GetSetting(ConnectionContext(connectionNo), name)
    End Function

    Private Function GetSetting(context As String, name As String) As String
        Dim setting = _repository.Get(context, name)
        ' An unknown context or name gives Nothing, not an exception.
        If setting Is Nothing Then Return Nothing
        ' Decryption uses the algorithm stored with the setting, not one passed by the caller, so
        ' values saved under different algorithms can be read side by side.
        Return SettingEncryption.Decrypt(setting.Value, setting.EncryptionAlgorithm)
    End Function

    ''' <summary>
    ''' Reads the store. A store that does not exist yet starts from the connection parameters
    ''' saved by earlier versions (LocalUserParameters).
    ''' </summary>
    Public Sub Load() Implements IUserSettingsService.Load
        ' Load replaces the whole in-memory list, so any setting added before Load is lost. Load
        ' has to come before the first add.
        _repository.Load()
        ' LastModified is Nothing only when no file was read. The migration therefore runs only
        ' before the first Save. Until that Save, it runs again on each Load, and AddOrUpdate
        ' keeps the repeats from making duplicates.
        If _repository.LastModified Is Nothing Then
            Dim saved = Properties1.Settings.Default.LocalUserParametersRoaming
            If saved IsNot Nothing Then
                For Each parameter In saved.Values
                    Dim setting = parameter.ToUserSetting()
                    ' Parameters that convert to Nothing are skipped. The migrated settings stay
                    ' in memory until Save writes them.
                    If setting IsNot Nothing Then _repository.AddOrUpdate(setting)
                Next
            End If
        End If
    End Sub

    Public Sub Save() Implements IUserSettingsService.Save
        _repository.Save()
    End Sub

End Class

''' <summary>The settings of one user in one XML file.</summary>
Public Class UserSettingsRepository
    Implements IUserSettingsRepository

    Private ReadOnly _path As String
    ''' <summary>
    ''' Insertion order is kept and written to the file in that order. Lookups compare context and
    ''' name case-insensitively.
    ''' </summary>
    Private _settings As New List(Of UserSetting)
    Private _lastModified As DateTime?

    Public Sub New(path As String)
        _path = path
    End Sub

    ''' <summary>%APPDATA%\Fenmetia\Insight\UserSettings-(hash of the configuration file path).xml</summary>
    Public Shared Function GetDefaultPath(configurationFile As String) As String
        ' A Nothing path counts as an empty string. Upper-casing makes paths that differ only in
        ' case map to the same file.
        Dim key = If(configurationFile, String.Empty).ToUpperInvariant()
        Dim hash As String
        Using sha = SHA1.Create()
            ' SHA-1 gives 20 bytes, which is 40 hex digits once the dashes are removed. The first
            ' 16 digits, covering 8 bytes, become the file name part.
            hash = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(key))).Replace("-", "").Substring(0, 16)
        End Using
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Fenmetia", "Insight", $"UserSettings-{hash}.xml")
    End Function

    Public ReadOnly Property LastModified As DateTime? Implements IUserSettingsRepository.LastModified
        Get
            Return _lastModified
        End Get
    End Property

    Public Sub Add(userSetting As UserSetting) Implements IUserSettingsRepository.Add
        ' Add throws on a duplicate context and name, compared case-insensitively. AddOrUpdate
        ' below replaces instead.
        If [Get](userSetting.Context, userSetting.Name) IsNot Nothing Then
            Throw New ArgumentException($"The setting {userSetting.Name} of {userSetting.Context} already exists.", NameOf(userSetting))
        End If
        _settings.Add(userSetting)
    End Sub

    Public Sub AddOrUpdate(userSetting As UserSetting) Implements IUserSettingsRepository.AddOrUpdate
        ' This removes every match before adding, so duplicates in a hand-edited file collapse to
        ' one. The replaced setting moves to the end of the list.
        _settings.RemoveAll(Function(s) String.Equals(s.Context, userSetting.Context, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(s.Name, userSetting.Name, StringComparison.OrdinalIgnoreCase))
        _settings.Add(userSetting)
    End Sub

    Public Function [Get](context As String, name As String) As UserSetting Implements IUserSettingsRepository.Get
        ' When the list holds duplicates, the first match in list order wins.
        Return _settings.FirstOrDefault(Function(s) String.Equals(s.Context, context, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Sub Load() Implements IUserSettingsRepository.Load
        _settings = New List(Of UserSetting)
        ' The list and timestamp are reset before the file is read. If deserializing fails, the
        ' exception propagates and the repository is left empty, with LastModified Nothing.
        _lastModified = Nothing
        If File.Exists(_path) Then
            Using stream = File.OpenRead(_path)
                _settings = CType(New XmlSerializer(GetType(List(Of UserSetting)), New XmlRootAttribute("UserSettings")).Deserialize(stream), List(Of UserSetting))
            End Using
            ' This is a UTC timestamp. It being present tells the service that a file already
            ' existed.
            _lastModified = File.GetLastWriteTimeUtc(_path)
        End If
    End Sub

    Public Sub Save() Implements IUserSettingsRepository.Save
        ' Creates the folder under application data the first time, and does nothing if it already
        ' exists.
        Directory.CreateDirectory(Path.GetDirectoryName(_path))
        ' File.Create truncates any existing file, so the whole list is rewritten each time.
        Using stream = File.Create(_path)
            Call New XmlSerializer(GetType(List(Of UserSetting)), New XmlRootAttribute("UserSettings")).Serialize(stream, _settings)
        End Using
        ' After the first Save, the service's Load stops running the migration.
        _lastModified = File.GetLastWriteTimeUtc(_path)
    End Sub

End Class

''' <summary>Encryption of stored settings by algorithm.</summary>
Friend Module SettingEncryption

    ' The key of Rijndael-encrypted settings, derived from the user's identity, so a settings file
    ' copied to another account does not decrypt.
    Private Function RijndaelKey() As Byte()
        Using sha = SHA256.Create()
            ' SHA-256 gives 32 bytes, so the cipher runs with a 256-bit key. The same user name on
            ' the same domain always gets the same key.
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.UserDomainName & "\" & Environment.UserName & "|Insight.UserSettings"))
        End Using
    End Function

    Public Function Encrypt(value As String, algorithm As EncryptionAlgorithm) As String
        ' Nothing and empty strings are returned as they are for every algorithm, so an empty
        ' value is stored unencrypted.
        If String.IsNullOrEmpty(value) Then Return value
        Select Case algorithm
            Case EncryptionAlgorithm.TripleDES
                ' Delegates to Encryption.EncryptString. Decrypt uses the matching
                ' Encryption.DecryptString.
                Return Encryption.EncryptString(value)
            Case EncryptionAlgorithm.Rijndael
                Using aes = Rijndael.Create()
                    aes.Key = RijndaelKey()
                    ' A fresh IV is made on every call, so encrypting the same value twice gives
                    ' different stored text.
                    aes.GenerateIV()
                    Using encryptor = aes.CreateEncryptor()
                        Dim plain = Encoding.UTF8.GetBytes(value)
                        Dim cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length)
                        ' The IV comes first in the stored bytes. A 5-byte value pads to one
                        ' 16-byte block, and with the 16-byte IV that makes 32 bytes, or 44 Base64
                        ' characters.
                        Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
                    End Using
                End Using
            Case Else
                ' EncryptionAlgorithm.None and any other value not handled above leave the text as
                ' plain text.
                Return value
        End Select
    End Function

    Public Function Decrypt(value As String, algorithm As EncryptionAlgorithm) As String
        If String.IsNullOrEmpty(value) Then Return value
        Select Case algorithm
            Case EncryptionAlgorithm.TripleDES
                Return Encryption.DecryptString(value)
            Case EncryptionAlgorithm.Rijndael
                Dim data = Convert.FromBase64String(value)
                Using aes = Rijndael.Create()
                    aes.Key = RijndaelKey()
                    ' The first 16 bytes are the IV written by Encrypt. This relies on
                    ' Rijndael.Create's default 128-bit block.
                    aes.IV = data.Take(16).ToArray()
                    Using decryptor = aes.CreateDecryptor()
                        ' The ciphertext starts at offset 16. With a key from another user,
                        ' TransformFinalBlock throws instead of returning text.
                        Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
                    End Using
                End Using
            Case Else
                ' Any other algorithm returns the stored text as it is, matching Encrypt.
                Return value
        End Select
    End Function

End Module
End Namespace
