Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Application settings for the current user and the local machine, persisted to scrambled files
''' </summary>
Friend Module PersistentStore

    ''' <summary>
    ''' Settings scopes: current user and local machine
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum StoreScope As Int32
        HKEY_CURRENT_USER
        HKEY_LOCAL_MACHINE
    End Enum

    ''' <summary>
    ''' Lock object for the settings lists
    ''' </summary>
    ''' <remarks></remarks>
    Private _syncRoot As Object = New Object

    ''' <summary>
    ''' One settings list per scope
    ''' </summary>
    ''' <remarks></remarks>
    Private _stores As SortedDictionary(Of StoreScope, SortedList) = New SortedDictionary(Of StoreScope, SortedList)

    ''' <summary>
    ''' Have the settings been set up yet?
    ''' </summary>
    ''' <remarks></remarks>
    Private _initialized As Boolean

    ''' <summary>
    ''' Settings are not loaded from files when set
    ''' </summary>
    ''' <remarks></remarks>
    Private _nonPersistent As Boolean = False

    ''' <summary>
    ''' Set a value for a key
    ''' </summary>
    ''' <param name="key"></param>
    ''' <param name="scope"></param>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Friend Sub SetValue(ByVal key As String, ByVal scope As StoreScope, ByVal value As Object)
        If _initialized = False Then
            DebugLog.LogLine(StringTable.GetString(-1707696936))
            Return
        End If
        key = key.ToLower
        SyncLock _syncRoot
            _stores(scope).Item(key) = value
        End SyncLock
    End Sub

    ''' <summary>
    ''' Get the value for a key
    ''' </summary>
    ''' <param name="key"></param>
    ''' <param name="scope"></param>
    ''' <returns></returns>
    ''' <remarks>Returns Nothing when the key is not set</remarks>
    Friend Function GetValue(ByVal key As String, ByVal scope As StoreScope) As Object
        If _initialized = False Then
            DebugLog.LogLine(StringTable.GetString(-1707696911))
            Return Nothing
        End If

        key = key.ToLower

        SyncLock _syncRoot
            If Not _stores(scope).ContainsKey(key) Then
                Return Nothing
            Else
                Return _stores(scope).Item(key)
            End If
        End SyncLock

    End Function

    ''' <summary>
    ''' Scramble or unscramble file contents with a rolling XOR key
    ''' </summary>
    ''' <param name="data">File contents</param>
    ''' <remarks></remarks>
    Private Sub XorTransform(ByRef data() As Byte)
        Dim key As Byte = &HAB
        For i = LBound(data) To UBound(data)
            data(i) = data(i) Xor key
            key = CByte((key + 1) Mod 256)
        Next
    End Sub

    ''' <summary>
    ''' Load a settings file
    ''' </summary>
    ''' <param name="scope"></param>
    ''' <param name="filePath"></param>
    ''' <remarks>Errors leave the scope's list unchanged</remarks>
    Private Sub LoadStoreFile(ByVal scope As StoreScope, ByVal filePath As String)
        Try

            Dim formatter As New BinaryFormatter
            formatter.Binder = New StoreBinder
            Using settingsFile As New FileStream(filePath, FileMode.Open)
                Using buffer As New MemoryStream
                    Dim data(0 To settingsFile.Length - 1) As Byte
                    settingsFile.Read(data, 0, settingsFile.Length)
                    settingsFile.Close()
                    XorTransform(data)
                    buffer.Write(data, 0, data.Length)
                    buffer.Seek(0, SeekOrigin.Begin)
                    _stores.Item(scope) = CType(formatter.Deserialize(buffer), SortedList)
                    buffer.Close()
                End Using
            End Using

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Lets a settings file hold only the settings list and plain values, so no other type is
    ''' created from it
    ''' </summary>
    ''' <remarks>Any other type throws, and LoadStoreFile leaves the list unchanged</remarks>
    Private NotInheritable Class StoreBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim found As Type = Type.GetType(typeName)
            If found Is GetType(SortedList) OrElse found Is GetType(Comparer) OrElse found Is GetType(Globalization.CompareInfo) OrElse found Is GetType(String) OrElse (found IsNot Nothing AndAlso found.IsPrimitive) Then
                Return found
            End If
            Throw New System.Runtime.Serialization.SerializationException(typeName)
        End Function
    End Class

    ''' <summary>
    ''' Set up the settings lists and load them from file
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Initialize()

        ' make up the dictionaries
        _stores.Add(StoreScope.HKEY_LOCAL_MACHINE, New SortedList)
        _stores.Add(StoreScope.HKEY_CURRENT_USER, New SortedList)

        ' test for the non-persistence flag on the command line
        Dim args() As String = Environment.GetCommandLineArgs
        For Each arg As String In args
            arg = arg.ToLower
            If arg = StringTable.GetString(-1707697142) Or arg = StringTable.GetString(-1707697089) Then
                _nonPersistent = True
                Exit For
            End If
        Next

        ' if non-persistence not specified on the command line, load the settings files
        If Not _nonPersistent Then

            LoadStoreFile(StoreScope.HKEY_CURRENT_USER, Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & StringTable.GetString(-1707697108))
            LoadStoreFile(StoreScope.HKEY_LOCAL_MACHINE, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & StringTable.GetString(-1707697108))

        End If

        _initialized = True

    End Sub

    ''' <summary>
    ''' Save a settings file
    ''' </summary>
    ''' <param name="scope"></param>
    ''' <param name="filePath"></param>
    ''' <remarks>Errors are ignored</remarks>
    Private Sub SaveStoreFile(ByVal scope As StoreScope, ByVal filePath As String)
        Try
            Dim formatter As New BinaryFormatter
            Using settingsFile As New FileStream(filePath, FileMode.Create)
                Using buffer As New MemoryStream

                    formatter.Serialize(buffer, _stores(scope))

                    Dim data(0 To buffer.Length - 1) As Byte
                    buffer.Seek(0, SeekOrigin.Begin)
                    buffer.Read(data, 0, buffer.Length)
                    XorTransform(data)
                    settingsFile.Write(data, 0, data.Length)
                    settingsFile.Close()
                    buffer.Close()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Save both settings files
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub SaveAll()
        ' Settings that were not loaded from the files must not replace them
        If _nonPersistent Then Return
        SyncLock _syncRoot
            SaveStoreFile(StoreScope.HKEY_CURRENT_USER, Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & StringTable.GetString(-1707697108))
            SaveStoreFile(StoreScope.HKEY_LOCAL_MACHINE, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & StringTable.GetString(-1707697108))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Save the settings
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Save()
        SaveAll()
    End Sub

End Module
