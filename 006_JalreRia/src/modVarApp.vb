Option Strict Off
Option Explicit On

''' <summary>
''' Holds the global preference state. InitVars must run first because it creates preferencesFile,
''' which every pref file read and write needs.
''' </summary>
Module modVarApp

    'TTS object Global variables...
	Public lngVolume As Integer
	Public intRate As Short
	Public intPitch As Short
	Public strVoiceName As String
	Public strVoiceManuf As String
	Public strVoiceProduct As String
	Public intVoiceLang As Short
	'speech functions
	Public boolLogErrors As Boolean
	Public boolDontSpeak As Boolean
	'keypad functions
	Public boolInvertKeypad As Boolean
	'Standard functions
	Public boolMetricUnits As Boolean
	Public strTempDirPath As String
	'echo review functions
	Public boolEchoChars As Boolean
	Public boolEchoWords As Boolean
	'printing functions
	Public strPrintName As String
	Public strPrintBin As String
	Public strPrintPaperSize As String
	Public boolPrintPortrait As Boolean
	'scanning functions
	Public boolUseSCL As Boolean
	Public boolUseAccuPage As Boolean
	Public intScanSource As Short
	'reading window functions
	Public intMagnification As Short
	Public intTextColor As Short
	Public intBackColor As Short
	Public intHighColor As Short
	Public intHiBkColor As Short
	Public intTracking As Short
    'reading window font functions
	Public boolFixedFont As Boolean
	Public boolBold As Boolean
	Public boolItalic As Boolean
	Public strFontName As String
	Public intFontSize As Short
	Public strDocPath As String
	'Calibrate Touchscreen
	Public intBrightness As Short
	'view mode
	Public intCalcView As Short
	Public boolReadAsDigits As Boolean
	Public boolSwitchingView As Boolean
	Public Declare Function GetUserName Lib "advapi32.dll"  Alias "GetUserNameA"(ByVal lpBuffer As String,ByRef nSize As Short) As Short
	Private strUserName As String
	
    Public boolIgnoreAllCaps As Boolean
	Public boolIgnorePartNum As Boolean
	Public boolIgnoreCap As Boolean
	'Spell checker words
	Public arrStrSpellPref() As String
	Public arrStrSpellSuff() As String
	
	'Message file
	Public strMessageFile As String
	
	'The following constants are used by the tts call/response function and
	'corresponding rtb_approaching procedure
	Public Const mainProgram As String = "Welnemex 3000"
	Private Const PRODUCTCODE As String = "20.0"
	'Used for Registry where exe itself keeps its settings
	Public Const PROD_KEY As String = "SOFTWARE\DALNELIO\"
	
    Public Declare Function GetKeyState Lib "user32" (ByVal nVirtKey As Integer) As Integer
	
	Public settingsFileBasePath As String
    Public k3000SettingsFilePath As String
    Public calculatorSettingsFilePath As String
	Private preferencesFile As GarraDor.KIniFileIO
	
	Public Sub InitVars()
		'Initialize the var for preferences
		preferencesFile = New GarraDor.KIniFileIO

        '  Checking the  registry for the key that says the product is a trial and is now expired
        If RegistrySaysK3Expired Then
            ' End stops the whole process here, before any defaults or settings are loaded.
            DemoExpireMessage()
            End
        End If

        'Must set the defaults for the variables so the damn thing does not crash. 
        SetDefaultsForVars()

        'Get the name of the user who is logged into the computer using Windows.
        GetLogonUserName()

        'Get the base settings directory path where settings are stored for a particular Windows user...
        settingsFileBasePath = GetBaseSettingsPath()

        'Get the settings file path for the calculator
        calculatorSettingsFilePath = GetCalculatorSettingsFileName(settingsFileBasePath)
        'Get the settings file path for K3000...
        k3000SettingsFilePath = GetParentProgramSettingsFileName(settingsFileBasePath)

#If DEBUG Then
        Debugger.Launch()
#End If
        'Load the settings for K3000 so that we're in the right state...
        LoadK3000Settings()

        Call LoadK3000CalcSettings()

        'The messages file is stored in the document directory. Let's go find out where it is
        strDocPath = GetK3000DocDirPath()
        ' strDocPath must be set before this combine.
        strTempDirPath = System.IO.Path.Combine(strDocPath, modUtlApp.GetMsg(2))

        ' A newly created temp folder also turns error logging off for this run.
        If Not modUtlApp.FolderExists(strTempDirPath) Then
            MkDir(strTempDirPath)
            boolLogErrors = False
        End If

    End Sub

    ''' <summary>
    ''' Must run before any load. Each load passes the current value as its default, so a key
    ''' missing from the file keeps the value set here.
    ''' </summary>
    Private Sub SetDefaultsForVars()
		strMessageFile = "Messages.txt"
		
		'TTS object variables initialization...
		lngVolume = 65535
		intRate = 170
		intPitch = - 1
		strVoiceName = "Will"
        strVoiceManuf = "Acapela Group SA"
		strVoiceProduct = ""
		intVoiceLang = 9
		'speech vars
		boolLogErrors = True
		boolDontSpeak = False
		'keypad vars
		boolInvertKeypad = False
		'Standard vars
		boolMetricUnits = False
        boolEchoChars = True
        boolEchoWords = False
		strPrintName = ""
		strPrintBin = ""
		strPrintPaperSize = ""
		boolPrintPortrait = True
		'scanning vars
		boolUseSCL = True
		boolUseAccuPage = False
		intScanSource = 1
		'reading window vars
		intMagnification = 1
		intTextColor = 0
		intBackColor = 15
		intHighColor = 14
		intHiBkColor = 9
		intTracking = 0
		'reading window font vars
		boolFixedFont = False
		boolBold = False
		boolItalic = False
		strFontName = "Arial"
		intFontSize = 14
		boolReadAsDigits = False
        intCalcView = 2
		
		' Spell checker variables
        boolIgnoreAllCaps = False
		boolIgnorePartNum = False
		boolIgnoreCap = False

        ' Leaves one element at index 0 rather than an empty array.
        ReDim arrStrSpellPref(0)
        ReDim arrStrSpellSuff(0)

    End Sub

    ''' <summary>
    ''' Runs before the path lookups because they replace "LocalService" with strUserName.
    ''' </summary>
    Private Sub GetLogonUserName()
		Dim lngResult As Integer
		
		strUserName = Space(255)
		lngResult = GetUserName(strUserName,255)
		' Cuts the name at the Chr(0) the API writes after it. If the call fails, the 255 spaces
		' are kept.
		If lngResult <> 0 And Len(strUserName) <> 0 Then strUserName = Left(strUserName,InStr(strUserName,Chr(0)) - 1)
		
	End Sub

    ''' <summary>
    ''' Get the base path where settings are stored for the calculator
    ''' </summary>
    Private Function GetBaseSettingsPath() As String

        Dim strPath As String
        Dim lngPos As Short
        Dim directoryManager As GarraDor.KDirectoryManager = New GarraDor.KDirectoryManager

        ' VB Specific code for Path
        strPath = My.Application.Info.DirectoryPath

        'Make sure the 1000 part of the path gets trimmed off. 
        lngPos = InStr(strPath, "1000")
        ' Keeps the path up to and including "1000". For "C:\Apps\K1000\bin", position 10 gives
        ' Left(..., 13) = "C:\Apps\K1000".
        If Not lngPos = 0 Then
            strPath = Left(strPath, lngPos + 3)
        End If
        strPath = System.IO.Path.Combine(strPath, modUtlApp.GetMsg(3))

        Dim settingsDirectory As String
        settingsDirectory = directoryManager.GetSettingsDirectory()

        'If we for some reason can not find a settings directory path we'll create one in the calculator directory
        If (Len(settingsDirectory) = 0) Or Not modUtlApp.FolderExists(settingsDirectory) Then
            Return strPath
        End If

        'we have a settings directory path that we can use...
        settingsDirectory = System.IO.Path.Combine(settingsDirectory, "DALNELIO", mainProgram)
        settingsDirectory = Replace(settingsDirectory, "LocalService", strUserName)
        Return settingsDirectory
    End Function

    ''' <summary>
    ''' Gets the filename for the setting settings for the Welnemex 3000 Calculator software.
    ''' </summary>
    Private Function GetCalculatorSettingsFileName(ByVal settingsFileBasePath As String) As String
        If String.IsNullOrEmpty(settingsFileBasePath) Then
            Throw New ArgumentException("The base settings file path must be defined.")
        End If
        ' ChangeExtension forces ".ost" whatever extension message 6 carries.
        Return System.IO.Path.ChangeExtension(System.IO.Path.Combine(settingsFileBasePath, modUtlApp.GetMsg(6)), ".ost")
    End Function

    ''' <summary>
    ''' Gets the filename of the settings file for the parent application (Welnemex 3000  Calculator is so far)
    ''' </summary>
    Private Function GetParentProgramSettingsFileName(ByVal settingsFileBasePath As String)
        If String.IsNullOrEmpty(settingsFileBasePath) Then
            Throw New ArgumentException("The base settings file path must be defined.")
        End If
        Return System.IO.Path.Combine(settingsFileBasePath, "K3000Settings.k3s")
    End Function

    Private Function GetK3000DocDirPath() As String
        Dim DirPath As String
        Dim directoryManager As GarraDor.KDirectoryManager = New GarraDor.KDirectoryManager
        DirPath = directoryManager.GetDocumentDirectory()

        If Len(DirPath) = 0 Then
            ' Used when no document directory is reported.
            DirPath = System.IO.Path.Combine("C:\", modUtlApp.GetMsg(4))
        End If

        DirPath = Replace(DirPath, "LocalService", strUserName)
        DirPath = System.IO.Path.Combine(DirPath, "DALNELIO", mainProgram)
        VerifyDocDir(DirPath)
        GetK3000DocDirPath = DirPath
    End Function
	
	
	'****************************************************VerifyDocDir*******************************************
	'This function is called to ensure that there is a valid document directory and that it can be written to.
	'If the data directory path is not valid it returns false.
	Public Function VerifyDocDir(ByRef strPath As String) As Boolean
		
		'Initialize the results
		VerifyDocDir = False
		
        ' Only checks that the folder exists. No write test is made, and strPath is not changed.
        If Not modUtlApp.FolderExists(strPath) Then
			'The standard directory or the user directory apparently does not exist
			Exit Function
		End If
		
		'Results must be good because it passed the tests!
		VerifyDocDir = True
		
	End Function
	
	Private Sub LoadK3000Settings()
		
		' An error jumps straight to the handler, so settings read before it stay and later ones
		' keep their defaults.
		On Error GoTo LoadK3000Settings_Err
		
		'Speech
		intVoiceLang = GetFromNamedPrefFile("Speech", "ReadingLanguage", CStr(intVoiceLang), k3000SettingsFilePath)
		' Keeps only the low 10 bits of the stored language, so 1033 And 1023 = 9 and the English
		' branch is taken.
		intVoiceLang = intVoiceLang And 1023 'Just using the last 10 bits, doing a comparison on all 32 bits always results in a mismatch
		
		' A language code not listed here uses the English keys.
		Select Case intVoiceLang
			Case 9
				intRate = GetFromNamedPrefFile("Speech", "EnglishReadingSpeed", CStr(intRate), k3000SettingsFilePath)
				strVoiceName = GetFromNamedPrefFile("Speech", "EnglishReadingVoice", strVoiceName, k3000SettingsFilePath)
				strVoiceManuf = GetFromNamedPrefFile("Speech", "EnglishVoiceManufacturer", strVoiceManuf, k3000SettingsFilePath)
			Case 19
				intRate = GetFromNamedPrefFile("Speech", "DutchReadingSpeed", CStr(intRate), k3000SettingsFilePath)
				strVoiceName = GetFromNamedPrefFile("Speech", "DutchReadingVoice", strVoiceName, k3000SettingsFilePath)
				strVoiceManuf = GetFromNamedPrefFile("Speech", "DutchVoiceManufacturer", strVoiceManuf, k3000SettingsFilePath)
			Case 12
				intRate = GetFromNamedPrefFile("Speech", "FrenchReadingSpeed", CStr(intRate), k3000SettingsFilePath)
				strVoiceName = GetFromNamedPrefFile("Speech", "FrenchReadingVoice", strVoiceName, k3000SettingsFilePath)
				strVoiceManuf = GetFromNamedPrefFile("Speech", "FrenchVoiceManufacturer", strVoiceManuf, k3000SettingsFilePath)
			Case 7
				intRate = GetFromNamedPrefFile("Speech", "GermanReadingSpeed", CStr(intRate), k3000SettingsFilePath)
				strVoiceName = GetFromNamedPrefFile("Speech", "GermanReadingVoice", strVoiceName, k3000SettingsFilePath)
				strVoiceManuf = GetFromNamedPrefFile("Speech", "GermanVoiceManufacturer", strVoiceManuf, k3000SettingsFilePath)
			Case Else
				intRate = GetFromNamedPrefFile("Speech", "EnglishReadingSpeed", CStr(intRate), k3000SettingsFilePath)
				strVoiceName = GetFromNamedPrefFile("Speech", "EnglishReadingVoice", strVoiceName, k3000SettingsFilePath)
				strVoiceManuf = GetFromNamedPrefFile("Speech", "EnglishVoiceManufacturer", strVoiceManuf, k3000SettingsFilePath)
		End Select
		
        'Standard Functions

        boolReadAsDigits = CBool(GetFromNamedPrefFile("Calculator", "ReadAsDigits", CStr(boolReadAsDigits), k3000SettingsFilePath))


        Exit Sub

LoadK3000Settings_Err:
		LogError(1, "Error in ReloadUserSettings. " & Err.Number & " " & Err.Description & ".")
		
	End Sub
	
    Private Sub LoadK3000CalcSettings()

        ' As in LoadK3000Settings, a failed read or conversion skips the keys after it.
        On Error GoTo LoadK3000CalcSettings_Err

        intCalcView = GetFromNamedPrefFile("Calculator", "CalcView", CStr(intCalcView), calculatorSettingsFilePath)

        'speech settings
        boolDontSpeak = CBool(GetFromNamedPrefFile("Calculator", "DontSpeak", CStr(boolDontSpeak), calculatorSettingsFilePath))

        'keypad settings
        boolInvertKeypad = CBool(GetFromNamedPrefFile("Calculator", "InvertKeypad", CStr(boolInvertKeypad), calculatorSettingsFilePath))

        Exit Sub

LoadK3000CalcSettings_Err:
        LogError(1, "Error in ReloadUserSettings. " & Err.Number & " " & Err.Description & ".")

    End Sub

    Public Sub SaveCalcSettings()
        SaveK3000CalcSettings()
    End Sub

	Private Sub SaveK3000CalcSettings()
		
		On Error GoTo SaveK3000CalcSettings_Err

        ' These three keys must stay in step with the ones LoadK3000CalcSettings reads.
        SaveToNamedPrefFile("Calculator", "CalcView", CStr(intCalcView), calculatorSettingsFilePath)

        'speech settings
        SaveToNamedPrefFile("Calculator", "DontSpeak", CStr(boolDontSpeak), calculatorSettingsFilePath)

        'keypad settings
        SaveToNamedPrefFile("Calculator", "InvertKeypad", CStr(boolInvertKeypad), calculatorSettingsFilePath)

        Exit Sub

SaveK3000CalcSettings_Err:
        MessageBox.Show("Where there was an error!")
		
	End Sub

    Public Sub AnnounceKeyState(ByRef KeyCode As Short)

        Dim lngRetVal As Integer
        Dim intMsgNum As Short
        lngRetVal = GetKeyState(KeyCode)
        ' The low bit is the toggle: set picks the "on" message, whether or not the key is held
        ' down (the high bit).
        If (lngRetVal And 1) = 1 Then
            Select Case KeyCode
                ' Any other key leaves intMsgNum at 0.
                Case Keys.NumLock
                    intMsgNum = 61
                Case Keys.CapsLock
                    intMsgNum = 63
                Case Keys.Scroll
                    intMsgNum = 65
            End Select
        Else
            Select Case KeyCode
                Case Keys.NumLock
                    intMsgNum = 62
                Case Keys.CapsLock
                    intMsgNum = 64
                Case Keys.Scroll
                    intMsgNum = 66
            End Select
        End If
        SpeakMessage(GetMsg(intMsgNum))

    End Sub

    ''' <summary>
    ''' Get a saved preference value from a specified setting file in a specified section
    ''' </summary>
    ''' <param name="SectionName">The section name to continue the value from</param>
    ''' <param name="keyname">The keyname for the value to retrieve</param>
    ''' <param name="DefaultValue">The default value we'll have if the setting keyname/value doesn't exist in the file (will be updated with a new save)</param>
    ''' <param name="fileLoc">The full path of the file where settings should be loaded from</param>
    ''' <returns>A string,make sure to cast if you want something else (like a boolean)</returns>
    Public Function GetFromNamedPrefFile(ByVal SectionName As String, ByVal keyname As String, ByVal DefaultValue As String, ByVal fileLoc As String) As String

        On Error GoTo GetFromPrefFile_Err

        ' A single shared reader serves both settings files, so the file name is set again on
        ' every call.
        preferencesFile.IniFileName = fileLoc
        GetFromNamedPrefFile = preferencesFile.GetProfileItemWithDefault(SectionName, keyname, DefaultValue)

        Exit Function

GetFromPrefFile_Err:
        ' After an error the function returns Nothing, not DefaultValue.
        LogError(1, "Error in GetFromNamedPrefFile. " & Err.Number & " " & Err.Description & ".")
        Resume Next

    End Function

    ''' <summary>
    ''' Save a preference value to a specified file
    ''' </summary>
    ''' <param name="SectionName">The section name to continue the value from</param>
    ''' <param name="keyname">What will be the key name for the value to save</param>
    ''' <param name="prefValue">The value to save</param>
    ''' <param name="fileLoc">The full path of the file where settings should be saved to</param>
    Public Sub SaveToNamedPrefFile(ByVal SectionName As String, ByVal keyname As String, ByVal prefValue As String, ByVal fileLoc As String)

        On Error GoTo SaveToPrefFile_Err

        preferencesFile.IniFileName = fileLoc
        preferencesFile.SetProfileItem(SectionName, keyname, prefValue)

        Exit Sub

SaveToPrefFile_Err:
        LogError(1, "Error in SaveToNamedPrefFile. " & Err.Number & " " & Err.Description & ".")
        Resume Next

    End Sub

    Public Function RegistrySaysK3Expired() As Boolean
        'Declare variables used to check registry for the value that says whether or not a product is a demo...
        On Error Resume Next
        Dim demoVariable As Integer
        RegistrySaysK3Expired = False

        ' A missing key gives Nothing, which CInt turns into 0. Under Resume Next a failed read
        ' also leaves 0, so in both cases the trial is not treated as expired.
        demoVariable = CInt(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & PROD_KEY & PRODUCTCODE, "app", Nothing))


        If demoVariable = 536049353 Then ' it is a trial and has expired
            RegistrySaysK3Expired = True
        End If

    End Function


    Private Sub DemoExpireMessage()

        Dim msgText As String

        ' The message differs for a demo install and for a full install that is not logged in.
        If RegistrySaysDemoVersion() Then
            msgText = "This trial edition of Welnemex 3000 Calculator has expired."
            msgText = msgText & "  If you have already purchased Welnemex 3000 you need to activate the product"
            msgText = msgText & " by starting Welnemex 3000 and clicking on the ""Activate Now"" button. "
        Else
            msgText = "You have to log into Welnemex 3000 or have a valid License-to-Go before using Welnemex 3000 Calculator."
        End If


        MsgBox(msgText)

    End Sub

    Public Function RegistrySaysDemoVersion() As Boolean
        'Declare variables used to check registry for the value that says whether or not a product is a demo...

        On Error Resume Next

        Dim demoVariable As Integer
        Dim registryValue As String
        ' Starts as True, so any read failure reports a demo.
        RegistrySaysDemoVersion = True


        'Get the value from the registry, see if it is blank (dangerous but sometimes we have to)
        registryValue = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & PROD_KEY & PRODUCTCODE, "EnvironUse", Nothing))

        ' A blank value takes the demo constant. Both constants go through the same key, so a
        ' blank value always reports a demo.
        If registryValue = "" Then
            demoVariable = EncryptValue(13579135) ' Demo Version Number

        Else
            ' A non-numeric value makes CInt fail. Resume Next then leaves demoVariable at 0.
            demoVariable = CInt(registryValue)

        End If

        If demoVariable = EncryptValue(24680246) Then RegistrySaysDemoVersion = False

    End Function

    Public Function EncryptValue(ByVal nValue As Integer) As Integer


        On Error Resume Next

        Dim encrypt As Integer
        Dim installDateTime As String
        Dim day As String
        Dim month As String
        Dim year As String
        Dim time As String
        Dim hour As String
        Dim minute As String
        Dim seconds As String
        installDateTime = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DALNELIO", "InstallDateTime", Nothing))
        If installDateTime = "" Then
            installDateTime = "1225453015"
        End If
        day = Piece(installDateTime, " ", 1)
        month = Piece(day, "/", 1)
        year = Piece(day, "/", 2)

        time = Piece(installDateTime, " ", 2)
        hour = Piece(time, ":", 1)
        minute = Piece(time, ":", 2)
        seconds = Piece(time, ":", 3)


        'Build a number based on the date of the box itself.
        installDateTime = month & year & seconds & minute & hour

        ' If the joined digits are not a valid Integer, CInt fails and On Error Resume Next skips
        ' this assignment. encrypt then stays 0, so nValue comes back unchanged.
        encrypt = CInt(installDateTime)
        ' Every call in the same run uses the same key, so two different inputs always give two
        ' different outputs.
        Return encrypt Xor nValue

    End Function


    ''' <summary>
    ''' Returns the PieceNum-th field of ParseString, counted from 1. Piece("a:b:c", ":", 2) = "b"
    ''' and Piece("12/25", "/", 2) = "25". With no delimiter, piece 1 is the whole string, and any
    ''' piece past the last field, or below 1, is "".
    ''' </summary>
    Function Piece(ByVal ParseString As String, ByRef PieceDelimeter As String, ByRef PieceNum As Integer) As String
        ' Purpose: Finds the given piece within the (ParseString) that is
        '          delimeted by the (PieceDelimeter) return the n (PieceNum).
        '

        On Error GoTo Err_Piece
        Piece = ""
        Dim i As Integer
        Dim NumPos As Integer
        Dim Num1, Num2, NumCount As Integer
        Num1 = 0
        Num2 = 0
        NumCount = 0
        For i = 1 To PieceNum Step 1
            NumPos = InStr(Num1 + 1, ParseString, PieceDelimeter, CompareMethod.Binary)
            If i = PieceNum Then
                Num2 = NumPos
                Exit For
            End If
            If NumPos < 1 Then
                Exit For
            End If
            NumCount = NumCount + 1
            Num1 = NumPos
        Next i
        If Num1 < 1 And Num2 < 1 Then
            If PieceNum = 1 Then Piece = ParseString
            Exit Function
        End If
        If Num1 < 1 And Num2 >= 1 Then
            Piece = Left(ParseString, Num2 - 1)
        ElseIf Num1 >= 1 And Num2 < 1 Then
            ' Asking for more than one piece beyond the last delimiter found returns "".
            If PieceNum > NumCount + 1 Then Exit Function
            Piece = Right(ParseString, Len(ParseString) - Num1)
        ElseIf Num1 >= 1 And Num2 >= 1 Then
            Piece = Mid(ParseString, Num1 + 1, Num2 - Num1 - 1)
        End If

        Exit Function
Err_Piece:
        Resume Next
    End Function

End Module
