Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Threading.Tasks
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Threading.Thread

''' <summary>
''' Extends the ReactiveCache to create a persistable cache that serializes keys and values
''' with the option to encrypt. Note that the cache bases the expiration of a file based
''' off the LastWriteDate. So if the original source to be compared against for the date
''' is coming from other than a file, make sure you do write operations so the LastWriteDate
''' is consistent.
''' </summary>
Public Class PersistantReactiveCache(Of TKey, TValue)
    Inherits ReactiveCache(Of TKey, TValue)

    ''' <summary>
    ''' Without a password or salt, values are stored unencrypted and keys use the default comparer.
    ''' </summary>
    Public Sub New(storagePath As String)
        Me.New(storagePath, Nothing)
    End Sub

    Public Sub New(storagePath As String, comparer As IEqualityComparer(Of TKey))
        Me.New(storagePath, Nothing, Nothing, comparer)
    End Sub

    Public Sub New(storagePath As String, password As String, salt As Byte())
        Me.New(storagePath, password, salt, Nothing)
    End Sub

    Public Sub New(storagePath As String, password As String, salt As Byte(), comparer As IEqualityComparer(Of TKey))
        MyBase.New(comparer)
        _storagePath = storagePath
        ' Encryption is on only when both password and salt are given. GetBytes continues the same
        ' PBKDF2 output stream, so the 24-byte TripleDES key and the 8-byte IV are different
        ' consecutive bytes.
        If (password IsNot Nothing AndAlso salt IsNot Nothing) Then
            Dim deriveBytes = New Rfc2898DeriveBytes(password, salt)
            _symmetricAlgorithm = New TripleDESCryptoServiceProvider()
            _symmetricAlgorithm.Key = deriveBytes.GetBytes(24)
            _symmetricAlgorithm.IV = deriveBytes.GetBytes(8)
        End If
    End Sub

    ''' <summary>
    ''' Serializes every file read and write of this cache instance, both background saves and
    ''' loads.
    ''' </summary>
    Private ReadOnly _fileLock As New Object()
    ''' <summary>
    ''' Increments once per SetValue call, so each save gets a unique, increasing number.
    ''' </summary>
    Private _saveSequence As Long
    ''' <summary>
    ''' Highest save number written so far for each file name. It lets an older save be skipped.
    ''' </summary>
    Private ReadOnly _savedSequences As New Dictionary(Of String, Long)

    Private _storagePath As String
    Public ReadOnly Property StoragePath As String
        Get
            Return _storagePath
        End Get
    End Property

    Private _formatter As IFormatter
    Protected ReadOnly Property Formatter As IFormatter
        Get
            If _formatter Is Nothing Then
                ' Created lazily on first use. The same formatter is used for both saving and
                ' loading.
                _formatter = New BinaryFormatter
            End If
            Return _formatter
        End Get
    End Property

    Private _symmetricAlgorithm As SymmetricAlgorithm
    Protected ReadOnly Property SymmetricAlgorithm As SymmetricAlgorithm
        Get
            Return _symmetricAlgorithm
        End Get
    End Property

    Public Overrides Sub SetValue(key As TKey, value As TValue, effectiveFrom As Date, [error] As Exception, resetWaitHandle As Boolean)
        ' The in-memory value is updated synchronously. The file is written later on a background
        ' task.
        MyBase.SetValue(key, value, effectiveFrom, [error], resetWaitHandle)
        Dim fileName = GetFileName(key)
        ' The number is taken before the task starts, so it reflects call order rather than the
        ' order tasks run. Example: calls get 5 then 6 for one key. If 6's task writes first, 5's
        ' task sees 6 > 5 and returns without writing.
        Dim sequence = Interlocked.Increment(_saveSequence)
        Task.Factory.StartNew(
            Sub()
                SyncLock _fileLock
                    Dim lastSequence As Long
                    If _savedSequences.TryGetValue(fileName, lastSequence) AndAlso lastSequence > sequence Then
                        Return
                    End If
                    _savedSequences(fileName) = sequence
                    ' The directory is created lazily on the first save, not in the constructor.
                    EnsureStoragePathExists()
                    SaveValueToFile(value, fileName)
                End SyncLock
            End Sub).ContinueWith(Sub(item)
                                      ' A failed save is only traced. The value already set in
                                      ' memory stays in place.
                                      If item.Exception IsNot Nothing Then
                                          Trace.WriteLine(item.Exception.Flatten().InnerException)
                                      End If
                                  End Sub, Tasks.TaskContinuationOptions.OnlyOnFaulted)
    End Sub

    Public Overrides Sub ExpireAllValues()
        ' Only in-memory items are expired. Files on disk and their write times are left as they
        ' are.
        MyBase.ExpireAllValues()
    End Sub

    ''' <summary>
    ''' If value is not in cache but is available in file, then return false
    ''' </summary>
    Protected Overrides Function IsNullOrExpired(key As TKey, item As ReactiveValue(Of TValue), effectiveFrom As Date) As Boolean
        ' With no in-memory item, freshness comes from the file alone. Example: a file written at
        ' 10:00 with effectiveFrom 09:30 counts as valid, while a missing file counts as expired.
        If item Is Nothing Then
            With New FileInfo(GetFileName(key))
                Return Not .Exists OrElse .LastWriteTime < effectiveFrom
            End With
        Else
            Return MyBase.IsNullOrExpired(key, item, effectiveFrom)
        End If
    End Function

    Protected Overrides Function CreateItem(key As TKey) As ReactiveValue(Of TValue)
        Dim result As ReactiveValue(Of TValue) = MyBase.CreateItem(key)
        ' MinValue is earlier than any file's write time, so the background load accepts whatever
        ' the file holds.
        result.EffectiveFrom = DateTime.MinValue
        ' The item is returned at once, before the file is read. Callers may see an empty value
        ' until the load assigns Value, which signals the item's WaitHandle.
        Task.Factory.StartNew(
            Sub()
                LoadItemFromFile(result, GetFileName(key))
            End Sub).ContinueWith(Sub(item)
                                      If item.Exception IsNot Nothing Then
                                          Trace.WriteLine(item.Exception.Flatten().InnerException)
                                      End If
                                  End Sub, Tasks.TaskContinuationOptions.OnlyOnFaulted)
        Return result
    End Function

    Private Sub EnsureStoragePathExists()
        If Not Directory.Exists(StoragePath) Then
            Directory.CreateDirectory(StoragePath)
        End If
    End Sub

    Private Function GetFileName(key As TKey) As String
        ' The name is key.ToString() with '+' replaced by '-' and '/' by '_', plus ".tmp".
        ' Example: key "a+b/c" becomes "a-b_c.tmp" under StoragePath.
        Return Path.Combine(StoragePath, key.ToString().Replace("+", "-").Replace("/", "_") & ".tmp")
    End Function

    Private Sub LoadItemFromFile(item As ReactiveValue(Of TValue), fileName As String)
        ' Taking the same lock as saves means a load never reads a file that this instance is
        ' still writing.
        SyncLock _fileLock
            Dim fileInfo = New FileInfo(fileName)
            If fileInfo.Exists Then
                Dim [object] = Nothing
                Dim stream As Stream = fileInfo.OpenRead()
                Try
                    If SymmetricAlgorithm IsNot Nothing Then
                        ' Decrypts with the same derived key and IV used when saving.
                        stream = New CryptoStream(stream, SymmetricAlgorithm.CreateDecryptor(), CryptoStreamMode.Read)
                    End If
                    [object] = Formatter.Deserialize(stream)
                Finally
                    stream.Close()
                End Try
                ' The value is applied only if it has type TValue and the file is newer than what
                ' the item holds. This keeps a SetValue that landed before the load from being
                ' overwritten by older disk data.
                If [object] IsNot Nothing AndAlso TypeOf ([object]) Is TValue AndAlso fileInfo.LastWriteTime > item.EffectiveFrom Then
                    item.Value = DirectCast([object], TValue)
                    ' The file's write time becomes the item's date, so later freshness checks
                    ' compare against the disk.
                    item.EffectiveFrom = fileInfo.LastWriteTime
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs under _fileLock, taken by the save task.
    ''' </summary>
    Private Sub SaveValueToFile(value As TValue, fileName As String)
        Dim fileInfo = New FileInfo(fileName)
        ' A Nothing value deletes the file, so a cleared entry is not reloaded later.
        If value IsNot Nothing Then
            ' FileMode.Create truncates any existing file before writing.
            Dim stream As Stream = fileInfo.Open(FileMode.Create, FileAccess.Write)
            Try
                If SymmetricAlgorithm IsNot Nothing Then
                    stream = New CryptoStream(stream, SymmetricAlgorithm.CreateEncryptor(), CryptoStreamMode.Write)
                End If
                Formatter.Serialize(stream, value)
            Finally
                ' Closing the outermost stream also closes the file stream beneath it.
                stream.Close()
            End Try
        ElseIf fileInfo.Exists Then
            fileInfo.Delete()
        End If
    End Sub
End Class
