Imports Microsoft.Win32

Public Module modSpcFldr

    Private Const HKEY_CURRENT_USER As String = "HKEY_CURRENT_USER"
    Private Const HKEY_LOCAL_MACHINE As String = "HKEY_LOCAL_MACHINE"

    ''' <summary>
    ''' Reads a value under HKEY_CURRENT_USER. A missing key or value still returns True, with
    ''' result set to Nothing. Only an exception gives False.
    ''' </summary>
    Public Function QueryValue(ByVal sKeyName As String, ByVal sValueName As String, ByRef result As String) As Boolean
        Try
            Dim fullKeyName As String = HKEY_CURRENT_USER & "\" & sKeyName
            result = CStr(Registry.GetValue(fullKeyName, sValueName, Nothing))
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the key or value is missing, or when the value can't be converted. For
    ''' example, a DWord stored as 0xFFFFFFFF comes back as Integer -1, CUInt throws an overflow,
    ''' and the result is False with result left unchanged.
    ''' </summary>
    Public Function QueryValue(ByVal sKeyName As String, ByVal sValueName As String, ByRef result As UInteger) As Boolean
        Try
            Dim fullKeyName As String = HKEY_CURRENT_USER & "\" & sKeyName
            ' A missing key or value is not read as 0.
            Dim value As Object = Registry.GetValue(fullKeyName, sValueName, Nothing)
            If value Is Nothing Then Return False
            result = CUInt(value)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Registry.SetValue creates the key under HKEY_CURRENT_USER if it is missing. Negative
    ''' integers are stored as their DWord bit pattern.
    ''' </summary>
    Public Function WriteValue(ByVal sKeyName As String, ByVal sValueName As String, ByVal result As Integer) As Boolean
        Try
            Dim fullKeyName As String = HKEY_CURRENT_USER & "\" & sKeyName
            Registry.SetValue(fullKeyName, sValueName, result, RegistryValueKind.DWord)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This is the HKEY_LOCAL_MACHINE twin of the string QueryValue and has the same
    ''' True-with-Nothing result when the value is missing.
    ''' </summary>
    Public Function QueryValueHKLM(ByVal sKeyName As String, ByVal sValueName As String, ByRef result As String) As Boolean
        Try
            Dim fullKeyName As String = HKEY_LOCAL_MACHINE & "\" & sKeyName
            result = CStr(Registry.GetValue(fullKeyName, sValueName, Nothing))
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This is the HKEY_LOCAL_MACHINE twin of the UInteger QueryValue. A missing value or a failed
    ''' conversion returns False.
    ''' </summary>
    Public Function QueryValueHKLM(ByVal sKeyName As String, ByVal sValueName As String, ByRef result As UInteger) As Boolean
        Try
            Dim fullKeyName As String = HKEY_LOCAL_MACHINE & "\" & sKeyName
            ' A missing key or value is not read as 0.
            Dim value As Object = Registry.GetValue(fullKeyName, sValueName, Nothing)
            If value Is Nothing Then Return False
            result = CUInt(value)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This is the machine-wide application data folder shared by all users.
    ''' </summary>
    Public Function GetCommonAppDataFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    End Function

    Public Function GetAppDataFolder() As String
        'AppData (not local) for current user
        Return My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
    End Function

    Public Function GetMyDocFolder() As String
        'My Documents for the current user
        Return My.Computer.FileSystem.SpecialDirectories.MyDocuments
    End Function

End Module
