''' <summary>
''' Folders, file checks and the patch log. The install's folders come from the
''' SOFTWARE\DALNELIO\Welnemex 3000\Installed key, whose ProgramPath the Read The Web host also reads.
''' </summary>
Public Module modDirUtils

    Public Enum FileVersionCompareResult
        ' The source is newer, or the destination is missing: copy.
        NEWER_IN_SOURCE
        ' The destination's version (or, without versions, its time stamp) is newer or the same.
        NEWER_OR_SAME_IN_DEST
        ' The source is itself the destination.
        NEWER_OR_SAME_IN_SOURCE
        ERROR_UNABLE_TO_COMPARE
    End Enum

    Private Const INSTALLED_KEY As String = "SOFTWARE\DALNELIO\Welnemex 3000\Installed"

    Public boolLogInFile As Boolean
    Private strLogFileName As String = ""
    Private ReadOnly accumulatedErrors As New System.Text.StringBuilder

    Public Sub SelectLogFileName(ByVal fileName As String)
        strLogFileName = fileName
    End Sub

    ''' <summary>
    ''' Appends the message to the log file while boolLogInFile is set. Level 1 marks an error,
    ''' which is also kept for GetAccumulatedErrorMessages.
    ''' </summary>
    Public Sub LogInFile(ByVal level As Integer, ByVal message As String)
        If level = 1 Then accumulatedErrors.AppendLine(message)
        If Not boolLogInFile OrElse Len(strLogFileName) = 0 Then Exit Sub
        Try
            File.AppendAllText(strLogFileName, String.Format("{0:yyyy-MM-dd HH:mm:ss}{1}{2}{3}{4}", Now, vbTab, If(level = 1, "ERROR: ", ""), message, vbCrLf))
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Public Function GetAccumulatedErrorMessages() As String
        Return accumulatedErrors.ToString()
    End Function

    ''' <summary>
    ''' Lets Everyone read and write the folder and what it holds. Failures are logged.
    ''' </summary>
    Public Sub SetDirReadWriteEveryonePerms(ByVal folder As String)
        If Not Directory.Exists(folder) Then Exit Sub
        Try
            Dim everyone As New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing)
            Dim security As System.Security.AccessControl.DirectorySecurity = Directory.GetAccessControl(folder)
            security.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(everyone,
                System.Security.AccessControl.FileSystemRights.Modify,
                System.Security.AccessControl.InheritanceFlags.ContainerInherit Or System.Security.AccessControl.InheritanceFlags.ObjectInherit,
                System.Security.AccessControl.PropagationFlags.None, System.Security.AccessControl.AccessControlType.Allow))
            Directory.SetAccessControl(folder, security)
        Catch ex As Exception
            LogInFile(0, String.Format("Unable to give Everyone access to {0}: {1}", folder, ex.Message))
        End Try
    End Sub

    Public Sub ClearRO(ByVal fileName As String)
        If File.Exists(fileName) Then File.SetAttributes(fileName, File.GetAttributes(fileName) And Not FileAttributes.ReadOnly)
    End Sub

    ''' <summary>Deletes the file if it is there; a failure is only logged.</summary>
    Public Sub SafeKill(ByVal fileName As String)
        Try
            If File.Exists(fileName) Then File.Delete(fileName)
        Catch ex As Exception
            LogInFile(1, String.Format("Unable to delete {0}: {1}", fileName, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' A name ending in a backslash is a folder, so it is reported as no file. Names such as
    ''' "English\K3000Msg.txt" are tested with this system's folder separator.
    ''' </summary>
    Public Function FileExists(ByVal fileName As String) As Boolean
        Return Len(fileName) > 0 AndAlso Not fileName.EndsWith("\") AndAlso File.Exists(fileName.Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' Compares the file versions when both files have one, else their time stamps. Backslashes in
    ''' the names are taken as this system's folder separator.
    ''' </summary>
    Public Function FileNewer(ByVal sourceFile As String, ByVal destFile As String) As FileVersionCompareResult
        Try
            sourceFile = sourceFile.Replace("\"c, Path.DirectorySeparatorChar)
            destFile = destFile.Replace("\"c, Path.DirectorySeparatorChar)
            If Not File.Exists(sourceFile) OrElse Not File.Exists(destFile) Then Return FileVersionCompareResult.NEWER_IN_SOURCE
            If String.Equals(Path.GetFullPath(sourceFile), Path.GetFullPath(destFile), StringComparison.OrdinalIgnoreCase) Then Return FileVersionCompareResult.NEWER_OR_SAME_IN_SOURCE

            Dim sourceVersion As Version = GetFileVersion(sourceFile)
            Dim destVersion As Version = GetFileVersion(destFile)
            If sourceVersion IsNot Nothing AndAlso destVersion IsNot Nothing Then
                Return If(sourceVersion > destVersion, FileVersionCompareResult.NEWER_IN_SOURCE, FileVersionCompareResult.NEWER_OR_SAME_IN_DEST)
            End If
            Return If(File.GetLastWriteTimeUtc(sourceFile) > File.GetLastWriteTimeUtc(destFile), FileVersionCompareResult.NEWER_IN_SOURCE, FileVersionCompareResult.NEWER_OR_SAME_IN_DEST)
        Catch ex As Exception
            LogInFile(1, String.Format("Unable to compare {0} and {1}: {2}", sourceFile, destFile, ex.Message))
            Return FileVersionCompareResult.ERROR_UNABLE_TO_COMPARE
        End Try
    End Function

    ' Nothing when the file carries no version.
    Private Function GetFileVersion(ByVal fileName As String) As Version
        Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(fileName)
        If info.FileMajorPart = 0 AndAlso info.FileMinorPart = 0 AndAlso info.FileBuildPart = 0 AndAlso info.FilePrivatePart = 0 Then Return Nothing
        Return New Version(info.FileMajorPart, info.FileMinorPart, info.FileBuildPart, info.FilePrivatePart)
    End Function

    ''' <summary>
    ''' Reads the file version of an exe or DLL: False when the file is missing or has no version.
    ''' </summary>
    Public Function GetVNum(ByVal fileName As String, ByRef major As Integer, ByRef minor As Integer, ByRef release As Integer) As Boolean
        If Not File.Exists(fileName) Then Return False
        Dim version As Version = GetFileVersion(fileName)
        If version Is Nothing Then Return False
        major = version.Major
        minor = version.Minor
        release = version.Build
        Return True
    End Function

    ''' <summary>
    ''' The install folder of a program: ProgramPath for K3000, otherwise the value named after
    ''' the program with "Path" added. Empty when the install is not registered.
    ''' </summary>
    Public Function GetProgDir(ByVal programName As String) As String
        Dim valueName As String = If(programName = "K3000", "ProgramPath", programName & "Path")
        Return modUpgrade.GetRegistrySettingQuiet(INSTALLED_KEY, valueName, "")
    End Function

    Public Function GetCommonDir(ByVal progDir As String) As String
        Return Path.Combine(progDir, "Common")
    End Function

    ''' <summary>The user's document folder for Welnemex 3000.</summary>
    Public Function GetDocDir() As String
        Return Path.Combine(modSpcFldr.GetMyDocFolder(), "DALNELIO", "Welnemex 3000")
    End Function

    Public Function GetWritingTemplatesDir() As String
        Return Path.Combine(GetDocDir(), "Writing Templates")
    End Function

    ''' <summary>True when the install asks for Welnemex 3000 to be started after a patch.</summary>
    Public Function LaunchK3AfterPatch() As Boolean
        Return modUpgrade.GetRegistrySettingQuiet(INSTALLED_KEY, "LaunchAfterPatch", "0") = "1"
    End Function

End Module
