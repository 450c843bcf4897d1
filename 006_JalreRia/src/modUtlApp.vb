''' <summary>
''' Utilities the settings module calls: messages from the message file, folder checks, the error
''' log and speech.
''' </summary>
Module modUtlApp

    Private voice As TTSLib.RefereedVoice

    ''' <summary>
    ''' Returns message intMsgNum from the [Messages] section of strMessageFile in the documents
    ''' folder, or "" when it is missing.
    ''' </summary>
    Public Function GetMsg(ByVal intMsgNum As Short) As String
        Dim messages As New GarraDor.KIniFileIO
        messages.IniFileName = System.IO.Path.Combine(GetMessageFolder(), strMessageFile)
        GetMsg = messages.GetProfileItem("Messages", CStr(intMsgNum))
        If GetMsg Is Nothing Then GetMsg = ""
    End Function

    ' Until InitVars has found the document folder, the user's documents folder is used.
    Private Function GetMessageFolder() As String
        If Len(strDocPath) > 0 Then Return strDocPath
        Return System.IO.Path.Combine(New GarraDor.KDirectoryManager().GetDocumentDirectory(), "DALNELIO", mainProgram)
    End Function

    Public Function FolderExists(ByVal strPath As String) As Boolean
        FolderExists = Len(strPath) > 0 AndAlso System.IO.Directory.Exists(strPath)
    End Function

    ''' <summary>
    ''' Appends the error to Errors.log in the temp folder (the documents folder before InitVars
    ''' sets it) while boolLogErrors is on.
    ''' </summary>
    Public Sub LogError(ByVal intLevel As Short, ByVal strError As String)
        If Not boolLogErrors Then Exit Sub
        Dim strFolder As String = If(FolderExists(strTempDirPath), strTempDirPath, GetMessageFolder())
        If Not FolderExists(strFolder) Then Exit Sub
        System.IO.File.AppendAllText(System.IO.Path.Combine(strFolder, "Errors.log"), Now & vbTab & intLevel & vbTab & strError & vbCrLf)
    End Sub

    ''' <summary>
    ''' Speaks the message through the speech engine unless speech is turned off.
    ''' </summary>
    Public Sub SpeakMessage(ByVal strMessage As String)
        If boolDontSpeak Or Len(strMessage) = 0 Then Exit Sub
        If voice Is Nothing Then voice = New TTSLib.RefereedVoice
        voice.Speak(strMessage)
    End Sub

End Module
