' Runs a one-shot, in-place update of an installed desktop application, using files that sit
' beside the patcher executable, and shows progress in this form. Activating the form starts
' DoPatch once. DoPatch resolves the install folders and refuses to run when the installed main
' executable reports a different major version or a later minor version. It then records the
' attempt through a ClientUpdateLogger, copies files through MyCopyFile, registers COM components
' with regsvr32 and opens up folder permissions. MyCopyFile only replaces a target when the source
' compares newer. When a target is in use it stages a side copy, schedules a replace and sets
' boolRebootNeeded; any other copy error sets boolFailure. Those two flags decide how the run
' ends: a reboot prompt, a failure record, or a completion record plus archiving of the patch
' executable.
Option Strict On
Option Explicit On

Imports KClientUpdateLogger
Imports PatcherCommon
Imports System.Net

Partial Friend Class frmPatcher
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Checked by btn_OK_Click and after the version-check abort to decide whether the form is
	''' closed before the process ends; DoPatch resets it to False at the start of every run.
	''' </summary>
	Dim boolAutoExit As Boolean
	''' <summary>
	''' Filled by DoPatch from GetSystemDirectory, trimmed to the length the API returns.
	''' </summary>
	Dim WinSysDir As String
	''' <summary>
	''' Filled by DoPatch from GetWindowsDirectory; the Fonts path is derived from it.
	''' </summary>
	Dim WinDir As String
	''' <summary>
	''' Set by MyCopyFile whenever a copy ends with an error that was not handled as a locked file;
	''' DoPatch checks it after the reboot flag to record the update as failed.
	''' </summary>
	Dim boolFailure As Boolean
	''' <summary>
	''' Set by MyCopyFile when a locked target is replaced through a side copy plus MoveFile; it
	''' takes precedence over boolFailure in DoPatch's closing branch and leads to the restart
	''' prompt.
	''' </summary>
	Dim boolRebootNeeded As Boolean
	Dim boolAsmOtherChecked As Boolean
	Dim boolAsmOther As Boolean
	Dim strAsmDirOther As String
	''' <summary>
	''' Reset by DoPatch and then assigned from the registry web-client check.
	''' </summary>
	Dim boolIsWebClient As Boolean

	''' <summary>
	''' Overwritten by DoPatch with the AppDomain base directory, which then becomes the current
	''' directory so that relative source names such as "English\K3000Msg.txt" resolve against the
	''' patcher's own folder.
	''' </summary>
	Public PatcherPath As String
	''' <summary>
	''' When it equals "-k3", the main executable is relaunched with "-patch" after either a failed
	''' or a successful patch, no matter what LaunchK3AfterPatch returns.
	''' </summary>
	Public cmdLine As String
	''' <summary>
	''' When True, every MsgBox is replaced by a log line or an automatic answer; the restart prompt
	''' counts as answered Yes, so a silent run that needs a reboot restarts at once.
	''' </summary>
	Public SilentUpdate As Boolean
	''' <summary>
	''' Selects the localized assets folder and the product-edition prefix. Only "Standard" or an
	''' empty string gets the English-only copies and the COM registrations in DoPatch.
	''' </summary>
	Public PatchType As String
	''' <summary>
	''' Joined with the patch suffix to form the self-extracting package name, for example a prefix
	''' "K3P" gives "K3P20.19.exe"; that file is archived into "Completed Patches" after a
	''' successful run.
	''' </summary>
	Public SfxFilenamePrefix As String

	Const CHROME_READ_THE_WEB_JSON_FILE As String = "com.welnemexedu.k3000.readtheweb.chrome.json"
	Const FIREFOX_READ_THE_WEB_JSON_FILE As String = "com.welnemexedu.k3000.readtheweb.firefox.json"

	''' <summary>
	''' ANSI Win32 declarations. Both directory functions fill a caller-supplied buffer and return
	''' the number of characters written, which DoPatch uses to cut off the padding.
	''' </summary>
	Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal Path As String, ByVal cbBytes As Integer) As Integer
	Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal Path As String, ByVal cbBytes As Integer) As Integer
	Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
	''' <summary>
	''' GetModuleHandle, GetProcAddress and IsWow64Process are used together by IsHost64Bit, which
	''' only calls IsWow64Process after confirming that kernel32 exports it.
	''' </summary>
	Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As Integer, ByVal lpProcName As String) As Integer
	Private Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Integer
	Private Declare Function GetCurrentProcess Lib "kernel32" () As Integer
	Private Declare Function IsWow64Process Lib "kernel32" (ByVal hProc As Integer, ByRef bWow64Process As Boolean) As Integer

	''' <summary>
	''' Closes the form only when boolAutoExit is set; the End statement that follows then
	''' terminates the whole process in both cases.
	''' </summary>
	Private Sub btn_OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btn_OK.Click
		If boolAutoExit Then Me.Close()
		End
	End Sub

	''' <summary>
	''' Activated fires every time the form regains focus, so the flag makes sure DoPatch runs only
	''' on the first activation; DoPatch also sets the flag itself.
	''' </summary>
	Private Sub frmPatcher_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
		If m_bHasDoPatchStarted = False Then
			m_bHasDoPatchStarted = True
			DoPatch()
		End If

	End Sub

	''' <summary>
	''' Maps PatchType to the name of the localized assets subfolder under the program directory.
	''' "Standard", an empty string and any unrecognized value all map to "English".
	''' </summary>
	Private Function GetLocalizedAssetsShortFolder() As String
		Dim shortFolder As String = String.Empty

		Select Case PatchType
			Case "Dutch"
				shortFolder = "Dutch"
			Case "Standard"
				shortFolder = "English"
			Case "French"
				shortFolder = "French"
			Case "German"
				shortFolder = "German"
			Case Else
				shortFolder = "English"
		End Select
		Return shortFolder
	End Function

	''' <summary>
	''' The web client check runs last, so it wins when the registry reports both. Any type other
	''' than "Standard" gets the prefix, e.g. French network gives "Zalvarix Network".
	''' </summary>
	Private Function GetProductEdition() As String
		' The default applies when neither registry check is true.
		Dim productEdition As String = "StandAlone"

		If modUpgrade.RegistrySaysNetworkClient Then productEdition = "Network"
		If modUpgrade.RegistrySaysWebClient Then productEdition = "Web License"

		' Calls Equals on PatchType, so PatchType must be assigned before this runs or a null
		' reference error is raised.
		If PatchType.Equals("Standard") = False Then
			productEdition = "Zalvarix " + productEdition
		End If

		Return productEdition
	End Function

	''' <summary>
	''' Returns the MAC address string of the first interface, in enumeration order, that is not
	''' PPP, loopback or tunnel and whose address is neither empty nor the single excluded literal.
	''' It returns an empty string when no interface qualifies or when enumeration throws.
	''' </summary>
	Private Function GetMacAddress() As String
		Try
			Dim networkInterfaces() As NetworkInformation.NetworkInterface = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
			Dim retVal As String = String.Empty

			For Each netInterface As NetworkInformation.NetworkInterface In networkInterfaces
				Select Case netInterface.NetworkInterfaceType
					Case NetworkInformation.NetworkInterfaceType.Ppp,
									NetworkInformation.NetworkInterfaceType.Loopback,
									NetworkInformation.NetworkInterfaceType.Tunnel
						' skip these interfaces
					Case Else
						' Both conditions are evaluated because And does not short-circuit, so
						' GetPhysicalAddress is called twice per interface here.
						If netInterface.GetPhysicalAddress.ToString() <> String.Empty And netInterface.GetPhysicalAddress.ToString() <> "00000000000000E0" Then
							retVal = netInterface.GetPhysicalAddress.ToString()
							Exit For
						End If
				End Select
			Next

			Return retVal
		Catch ex As Exception
			Return String.Empty
		End Try
	End Function
	Private Function GetProductSerialNumber() As String
		Dim macAddress As String = String.Empty
		Try
			Dim sCmnDocs As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
			Dim filePath As String = System.IO.Path.Combine(sCmnDocs, "DALNELIO\K3000CommonSettings.k3s")
			Dim k3CommonSettings As New GarraDor.KIniFileIO
			k3CommonSettings.IniFileName = filePath

			' Only FileNotFoundException is caught here; any other error from reading the settings
			' file propagates to DoPatch's On Error handler.
			Dim serialNumber As String = k3CommonSettings.GetProfileItem("Installed", "CustomerServiceCode")
			macAddress = UnobfuscateSerialNumber(serialNumber)
		Catch ex As System.IO.FileNotFoundException
			' do not log. Log file was not created when K3 was installed.
		End Try

		' If the serial number is still empty, use the computer name
		Try
			' Reached when the settings file is missing, the key is empty, or the code has fewer
			' than two dashes.
			If String.IsNullOrEmpty(macAddress) Then
				Dim macAddressHW As String = GetMacAddress()
				Dim hostName As String = System.Net.Dns.GetHostName()

				If String.IsNullOrEmpty(macAddressHW) Then
					macAddressHW = hostName
				End If

				If String.IsNullOrEmpty(hostName) = False Then
					' AddressList(0) is whichever address resolution lists first, IPv4 or IPv6. An
					' empty list throws, and the surrounding Try swallows it, so the method then
					' returns an empty string.
					Dim ipAddress As String = System.Net.Dns.GetHostEntry(hostName).AddressList(0).ToString()
					macAddress = String.Format("{0}|{1}|{2}", System.Environment.UserName, ipAddress, macAddressHW)
				End If
			End If

		Catch ex As Exception

		End Try

		Return macAddress

	End Function

	Private Function GetScreenResolution() As String
		Dim ScreenWidth As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
		Dim ScreenHeight As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
		Return String.Format("{0}x{1}", ScreenWidth, ScreenHeight)
	End Function

	''' <summary>
	''' Convert serial number from highly confidential number to six digits to uniquely identify the computer.
	''' </summary>
	''' <param name="serialNumber">highly confidential number</param>
	''' <returns>6 digit number that uniquely identifies the computer.</returns>
	Private Function UnobfuscateSerialNumber(ByVal serialNumber As String) As String
		' Keeps the text before the first dash and everything after the second dash, prefixed with
		' "SN ". For example, "AB12-XYZ-345" has dashes at 4 and 8 and gives "SN AB12345", while
		' "A-B-C-D" gives "SN AC-D" because later dashes are kept.
		If String.IsNullOrEmpty(serialNumber) Then
			Return String.Empty
		End If
		Dim FirstDelimiter As Integer = serialNumber.IndexOf("-")
		' When there is no first dash the search starts at index 0; the -1 test on FirstDelimiter
		' then returns empty regardless of what this finds.
		Dim SecondDelimiter As Integer = serialNumber.IndexOf("-", FirstDelimiter + 1)
		If FirstDelimiter = -1 OrElse SecondDelimiter = -1 Then
			Return String.Empty
		Else
			Return String.Format("SN {0}{1}", serialNumber.Substring(0, FirstDelimiter), serialNumber.Substring(SecondDelimiter + 1))
		End If
	End Function

	''' <summary>
	''' Guards against a second DoPatch run from repeated Activated events.
	''' </summary>
	Dim m_bHasDoPatchStarted As Boolean = False

	''' <summary>
	''' The whole patch runs synchronously on the UI thread, in this order: resolve paths, check the
	''' version, stop the taskbar, open an update record, copy files in groups, register COM
	''' components, set permissions, then finish according to boolRebootNeeded and boolFailure. Any
	''' error outside the On Error Resume Next regions jumps to ErrDoPatch, which records the
	''' failure and closes the form.
	''' </summary>
	Public Sub DoPatch()
		m_bHasDoPatchStarted = True

		On Error GoTo ErrDoPatch
		lbl_OneLineStatus.Text = "Executing patch..."

		boolAutoExit = False
		boolFailure = False

		Dim strProgDir As String
		Dim strCommonDir As String
		Dim strAppsDir As String
		Dim strConvDir As String
		Dim strAsmsDir As String
		Dim strFontDir As String
		Dim strDocDir As String
		Dim strK3DataDir As String
		Dim strPrintDir As String
		Dim strGoogleDriveDir As String
		Dim strTemplatesBrainstorm As String
		Dim strTemplatesBrainstormTeacher As String
		Dim strTemplatesDraft As String
		Dim strTemplatesDraftTeacher As String
		Dim strK3ProgramsDir As String
		Dim strUserAssetsShortFolder As String
		Dim strUserTipsDir As String
		Dim strLocalReadTheWebDir As String
		Dim strLocalePubReaderControlDir As String
		Dim strLocalePubReaderReaderDir As String
		Dim strPatchesDir As String
		Dim strLangSelProgDir As String

		boolIsWebClient = False
		modDirUtils.boolLogInFile = True

		' Logging starts in a fixed root-level file because the program directory is not known
		' yet; SelectLogFileName is called again below once it is.
		Dim strLogFile1 As String = "C:\DALNELIO Patch Log.txt"
		SelectLogFileName(strLogFile1)

		Dim modifiedPatcher As New KPatcher.KPatcher()

		' Called before any path resolution or file changes.
		modifiedPatcher.GetPatchControlMutex()

		'****************************************************************
		'*** INITIALIZE VARIABLES AND OBJECTS

		'Get path information for the application.
		PatcherPath = System.AppDomain.CurrentDomain.BaseDirectory

		Dim intPathLength As Integer

		Dim strPathBuffer As String
		' Fills the buffer with 256 spaces so the API has room to write; Left then keeps only the
		' returned length, dropping the unused padding.
		strPathBuffer = Space(256)
		intPathLength = GetSystemDirectory(strPathBuffer, Len(strPathBuffer))
		WinSysDir = Microsoft.VisualBasic.Left(strPathBuffer, intPathLength)
		intPathLength = GetWindowsDirectory(strPathBuffer, Len(strPathBuffer))
		WinDir = Microsoft.VisualBasic.Left(strPathBuffer, intPathLength)
		'These ended up same as before, I just found another function to
		'call to make sure I was getting the right path.
		strFontDir = System.IO.Path.Combine(WinDir, "Fonts")
		strDocDir = GetDocDir()
		strProgDir = GetProgDir("K3000")
		strCommonDir = GetCommonDir(strProgDir)
		' Takes the parent of the program directory, so Diags sits beside the program folder
		' rather than inside it.
		strPrintDir = System.IO.Path.Combine(IO.Path.GetDirectoryName(strProgDir), "Diags")
		strK3ProgramsDir = strProgDir

		strAppsDir = System.IO.Path.Combine(strK3ProgramsDir, "Apps")

		strConvDir = System.IO.Path.Combine(strCommonDir, "Converters")
		strAsmsDir = System.IO.Path.Combine(strK3ProgramsDir, "Asms")
		strGoogleDriveDir = System.IO.Path.Combine(strK3ProgramsDir, "GoogleDrive")

		strTemplatesBrainstorm = System.IO.Path.Combine(GetWritingTemplatesDir, "Brainstorm Templates")
		strTemplatesBrainstormTeacher = System.IO.Path.Combine(strTemplatesBrainstorm, "Brainstorm Templates for Teachers")

		strTemplatesDraft = System.IO.Path.Combine(GetWritingTemplatesDir, "Draft Templates")
		strTemplatesDraftTeacher = System.IO.Path.Combine(strTemplatesDraft, "Draft Templates for Teachers")

		strK3DataDir = System.IO.Path.Combine(modSpcFldr.GetCommonAppDataFolder, "DALNELIO\Welnemex 3000")
		' Combined with GetLocalizedAssetsShortFolder, so for example a "French" patch targets the
		' French subfolder of the program directory.
		strUserAssetsShortFolder = System.IO.Path.Combine(strK3ProgramsDir, GetLocalizedAssetsShortFolder)
		strUserTipsDir = System.IO.Path.Combine(strUserAssetsShortFolder, "Tips")
		strLocalReadTheWebDir = System.IO.Path.Combine(strProgDir, "ReadTheWeb")
		strLocalePubReaderControlDir = System.IO.Path.Combine(strProgDir, "ePubReader")
		strLocalePubReaderReaderDir = System.IO.Path.Combine(strK3DataDir, "ePubReader", "reader")
		strPatchesDir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DALNELIO\Welnemex 3000\Patches")
		boolIsWebClient = modUpgrade.RegistrySaysWebClient()
		strLangSelProgDir = GetProgDir("SwitchUILanguage")

		' Switches logging to the program directory for the rest of the run.
		strLogFile1 = System.IO.Path.Combine(strK3ProgramsDir, "DALNELIO Patch Log.txt")
		SelectLogFileName(strLogFile1)

		LogAction(String.Format("Patcher.exe is located in {0}.", PatcherPath))

		Dim strCurDir As String = FileIO.FileSystem.CurrentDirectory
		LogAction(String.Format("Current Directory is {0}.", strCurDir))

		' MyCopyFile, MyCopyAllFilesInFolderNoRecurse and PatchCompleteKePubReaderControl all pass
		' relative source paths, so they rely on the current directory being the patcher folder;
		' the comparison ignores case.
		If Not PatcherPath.Equals(strCurDir, StringComparison.CurrentCultureIgnoreCase) Then
			FileIO.FileSystem.CurrentDirectory = PatcherPath
			LogAction(String.Format("Changed Current Directory to {0}.", PatcherPath))
		End If

		'******************************************************************
		'*** CONFIGURE VARIABLES BASED ON PATCH LEVEL
		Dim patchInfoSuffix As String = "20.19"
		' The archived package name, built from the prefix and the same "20.19" suffix that is
		' logged as the target version.
		Dim sfxFilename As String = String.Format("{0}{1}.exe", SfxFilenamePrefix, patchInfoSuffix)

		' Which version are we upgrading from

		Dim requiredMajorVersion As Integer
		Dim requiredMinorVersion As Integer

		' The patch accepts an installed main executable with major version 20 and minor version
		' 19 or lower. For example, 20.18 proceeds, while 20.20 or any 19.x aborts. If GetVNum
		' fails to read a version, the check is skipped entirely.
		requiredMajorVersion = 20
		requiredMinorVersion = 19

		Dim k3mainVersion, k3minorVersion, k3releaseLevel As Integer

		If GetVNum(System.IO.Path.Combine(strProgDir, "Welnemex 3000.exe"), k3mainVersion, k3minorVersion, k3releaseLevel) Then
			' Or does not short-circuit, but both operands are plain comparisons; either one being
			' true stops the patch.
			If k3mainVersion <> requiredMajorVersion Or k3minorVersion > requiredMinorVersion Then
				Dim errMessage As String = String.Format("This update should only be installed on a system containing Welnemex 3000, version {0}.", requiredMajorVersion)

				If SilentUpdate = False Then
					MsgBox(errMessage)
				Else
					LogAction(String.Format("Silent Install: {0}", errMessage))
				End If
				' Whether or not the form is closed, End then terminates the process, so nothing
				' after this block runs for an incompatible version.
				If boolAutoExit Then
					Me.Close()
				End If
				End
			End If
		End If

		' Read once and reused both for the starting version string and for the completed version
		' string.
		Dim boolIsDemo As Boolean = modUpgrade.RegistrySaysDemoVersion

		'******************************************************************
		'*** PRELIMINARY PATCH CHANGES
		'-- Unregister ocx's and kill other files before copying new versions.

		'-- Remove Toolbar Strings so Welnemex Taskbar will update toolbar
		'-- next time it is started.
		UnregOcx(System.IO.Path.Combine(strAppsDir, "DALNELIOBand.dll"))

		' The taskbar is stopped and its band DLL unregistered before any copying, so that the
		' files can be overwritten and the toolbar is rebuilt on next start.
		StopDALNELIOTaskBar(strK3ProgramsDir)

		LogAction(String.Format("Installing {0}{1}, build {2} - which brings {3} Welnemex 3000 to version {1}.", SfxFilenamePrefix, patchInfoSuffix, "1652", PatchType))

		Dim patchUpdateLogger As ClientUpdateLogger
		' The first path is the logger's data file and the second its text log, both kept in the
		' program directory.
		patchUpdateLogger = New ClientUpdateLogger(System.IO.Path.Combine(strK3ProgramsDir, "DALNELIOPatchUpdate.dat"), System.IO.Path.Combine(strK3ProgramsDir, "DALNELIO Patch Update Log.txt"))

		' Opens an update record keyed by updatePrimaryKey. The closing branches use that key to
		' mark the same record failed or complete, so this must run before any of them.
		Dim updatePrimaryKey = patchUpdateLogger.SetUpdateStart(String.Concat("K3000", modUpgrade.GetLanguageAbbreviation(Me.PatchType)), GetProductEdition(), modUpgrade.FormatProductVersion(k3mainVersion.ToString(), k3minorVersion.ToString(), boolIsDemo), GetProductSerialNumber())
		patchUpdateLogger.SetAdditionalInformation(updatePrimaryKey, String.Format("screen resolution:{0}", GetScreenResolution()))

		Select Case Me.PatchType
			' Only English ("Standard") or an unspecified patch type gets these localized text,
			' help, license and toolbar files; other patch types skip this block.
			Case "Standard", ""

				MyMakeDir(strUserAssetsShortFolder)
				MyMakeDir(strUserTipsDir)

				MyCopyFile("English\K3000Msg.txt", strUserAssetsShortFolder, True)
				' The trailing backslash is kept in the destination folder; Path.Combine still
				' joins the file name correctly.
				MyCopyFile("English\CalcMsg.txt", System.IO.Path.Combine(strAppsDir, "English\"), True)
				MyCopyFile("English\k3000_help_win.chm", strUserAssetsShortFolder, True)
				MyCopyFile("English\TipListMUI.txt", strUserTipsDir, True)
				MyCopyFile("License.txt", System.IO.Path.Combine(strProgDir, "General"), True)

				MyMakeDir(strK3DataDir)
				MyCopyAllFilesInFolderNoRecurse("NewUIToolbars", strK3DataDir)

				LogAction("Patching Bibliography Format Files")
				' The folder is created before copying because MyCopyFile does not create missing
				' destination directories.
				Dim BibliographyFormatsDir As String = System.IO.Path.Combine(strK3DataDir, "BibliographyFormats")
				MyMakeDir(BibliographyFormatsDir)
				MyCopyAllFilesInFolderNoRecurse("BibliographyFormats", BibliographyFormatsDir)

		End Select


		'Patch Online ReadTheWeb
		LogAction("Patching Local Read The Web")
		' Runs for every patch type, unlike the block above.
		MyMakeDir(strLocalReadTheWebDir)

		MyCopyAllFilesInFolderNoRecurse("ReadTheWeb", strLocalReadTheWebDir)

		Dim readTheWebChromeJSONFile As String = System.IO.Path.Combine(strLocalReadTheWebDir, CHROME_READ_THE_WEB_JSON_FILE)
		Dim readTheWebFirefoxJSONFile As String = System.IO.Path.Combine(strLocalReadTheWebDir, FIREFOX_READ_THE_WEB_JSON_FILE)
		Dim readTheWebHostExe As String = System.IO.Path.Combine(strLocalReadTheWebDir, "K3LocalReadTheWebHost.exe")

		LogAction("Removing old Read The Web settings.")
		' Shell waits up to 10000 ms for each run. Clearing the old settings must finish before
		' the new ones are written, which is why the two calls are ordered and both wait.
		Shell(String.Format("""{0}"" -removeRegistry", readTheWebHostExe), vbHide, True, 10000)

		LogAction("Configuring Read The Web")
		Shell(String.Format("""{0}"" -setRegistry", readTheWebHostExe), vbHide, True, 10000)

		'********************************************************************
		'*** PATCH GENERIC FILES
		'Not UI Dependent
		MyCopyFile("AccessibleDialogs.dll", strCommonDir, True)
		MyCopyFile("AccessibleHTML.dll", strCommonDir, True)
		MyCopyFile("AccessibleImage.dll", strCommonDir, True)
		MyCopyFile("ActiveAccessibilityDLL.dll", strCommonDir, True)
		MyCopyFile("AppWMSpy.ocx", strCommonDir, True)
		MyCopyFile("CHMIndex.dll", strCommonDir, True)
		MyCopyFile("Dictionary.dll", strCommonDir, True)
		MyCopyFile("DocumentManager.ocx", strCommonDir, True)
		MyCopyFile("File Receiver.dll", strCommonDir, True)
		MyCopyFile("FileConversion.ocx", strCommonDir, True)
		MyCopyFile("FileSystem.ocx", strCommonDir, True)
		MyCopyFile("FormAnalyzer.dll", strCommonDir, True)
		MyCopyFile("Gatekeeper.dll", strCommonDir, True)
		MyCopyFile("HighlightingDLL.dll", strCommonDir, True)
		MyCopyFile("ImageProcessor.ocx", strCommonDir, True)
		MyCopyFile("DALNELIO45ole.dll", strCommonDir, True)
		MyCopyFile("DALNELIO45PIC.dll", strCommonDir, True)
		MyCopyFile("DalnelioEE.dll", strCommonDir, True)
		MyCopyFile("KVPPlugIns.dll", System.IO.Path.Combine(strCommonDir, "DALNELIOPrnt\2000"), True)
		MyCopyFile("KVPRes.dll", System.IO.Path.Combine(strCommonDir, "DALNELIOPrnt\2000"), True)
		MyCopyFile("DALNELIOMon.dll", System.IO.Path.Combine(strCommonDir, "DALNELIOPrnt\NT"), True)
		MyCopyFile("DALNELIOPrnt.dll", System.IO.Path.Combine(strCommonDir, "DALNELIOPrnt\NT"), True)
		MyCopyFile("Router.exe", System.IO.Path.Combine(strCommonDir, "DALNELIOPrnt"), True)
		' The x64 builds are copied under the same names as the 32-bit ones, but into the x64
		' subfolder.
		MyCopyFile("KVPPlugInsx64.dll", System.IO.Path.Combine(strCommonDir, "DALNELIOPrnt\x64"), True, "KVPPlugIns.dll")
		MyCopyFile("KVPResx64.dll", System.IO.Path.Combine(strCommonDir, "DALNELIOPrnt\x64"), True, "KVPRes.dll")
		MyCopyFile("DALNELIOPrntInstall.exe", strCommonDir, True)
		MyCopyFile("DALNELIOTxt.ocx", strCommonDir, True)
		MyCopyFile("KeyCapture.ocx", strCommonDir, True)
		MyCopyFile("WelnemexHelp.exe", strCommonDir, True)
		MyCopyFile("WelnemexHelp.exe.sig.lic", strCommonDir, True)
		MyCopyFile("AxInterop.ACCESSIBLEHTMLLib.dll", strCommonDir, True)
		MyCopyFile("AxInterop.CHMINDEXLib.dll", strCommonDir, True)
		MyCopyFile("AxInterop.KEYCAPTURELib.dll", strCommonDir, True)
		MyCopyFile("AxInterop.TTSLib.dll", strCommonDir, True)
		MyCopyFile("Interop.ACCESSIBLEHTMLLib.dll", strCommonDir, True)
		MyCopyFile("Interop.CHMINDEXLib.dll", strCommonDir, True)
		MyCopyFile("Interop.KEYCAPTURELib.dll", strCommonDir, True)
		MyCopyFile("Interop.TTSLib.dll", strCommonDir, True)
		MyCopyFile("LexicalInterface.ocx", strCommonDir, True)
		MyCopyFile("Mp3Convert.ocx", strCommonDir, True)
		MyCopyFile("OCRInterface.ocx", strCommonDir, True)
		MyCopyFile("Omni3000AppBar.ocx", strCommonDir, True)
		MyCopyFile("OnlineBooks.dll", strCommonDir, True)
		MyCopyFile("OnlineReference.dll", strCommonDir, True)
		MyCopyFile("PageManipulator.ocx", strCommonDir, True)
		MyCopyFile("ParameterManager.dll", strCommonDir, True)
		MyCopyFile("GarraDor.dll", strCommonDir, True)
		MyCopyFile("ProductSelector.dll", strCommonDir, True)
		MyCopyFile("ReferenceLinker.ocx", strCommonDir, True)
		MyCopyFile("RegClient.dll", strCommonDir, True)
		MyCopyFile("Router.exe", strCommonDir, True)
		'Not UI Dependent
		MyCopyFile("RTFPageSplitter.ocx", strCommonDir, True)
		'Not UI Dependent
		MyCopyFile("SpyDLL.dll", strCommonDir, True)
		MyCopyFile("SrchRepl.ocx", strCommonDir, True)
		MyCopyFile("TextDataCollection.dll", strCommonDir, True)
		MyCopyFile("TextReplacer.ocx", strCommonDir, True)
		MyCopyFile("ThumbnailManager.ocx", strCommonDir, True)
		MyCopyFile("TTS.ocx", strCommonDir, True)
		MyCopyFile("TWAINInterface.ocx", strCommonDir, True)
		MyCopyFile("VolumeControl.ocx", strCommonDir, True)

		MyCopyFile("ChDocDir.exe", strPrintDir, True)
		MyCopyFile("DebugMsg.exe", strPrintDir, True)
		MyCopyFile("EloqEnuDic.exe", strPrintDir, True)
		MyCopyFile("FileAssociate.exe", strPrintDir, True)
		MyCopyFile("KESRepair.exe", strPrintDir, True)
		MyCopyFile("KOCRUtilContextMenu.exe", strPrintDir, True)
		MyCopyFile("MP3Encoder.exe", strPrintDir, True)
		MyCopyFile("No_SSIL.exe", strPrintDir, True)
		MyCopyFile("PrRender.exe", strPrintDir, True)
		'Not UI Dependent
		MyCopyFile("GarraDor.dll", strPrintDir, True)
		MyCopyFile("Register.exe", strPrintDir, True)
		'Not UI Dependent
		MyCopyFile("RunReg.exe", strPrintDir, True)
		'Not UI Dependent
		MyCopyFile("SAPI5Reg.exe", strPrintDir, True)
		'Not UI Dependent
		MyCopyFile("SAPIReg.exe", strPrintDir, True)

		MyCopyFile("ScanConf.exe", strPrintDir, True)
		MyCopyFile("ScanTest.exe", strPrintDir, True)
		MyCopyFile("SpchTest.exe", strPrintDir, True)
		MyCopyFile("SpchTest.exe.sig.lic", strPrintDir, True)
		MyCopyFile("AxInterop.TTSLib.dll", strPrintDir, True)
		MyCopyFile("Interop.TTSLib.dll", strPrintDir, True)


		'Not UI Dependent Patch Calculator For All UI
		Dim strCalcAppName As String
		' The license file name is the executable name with ".sig.lic" appended, so both copies go
		' to the Apps folder.
		strCalcAppName = "Calculator.exe"
		'Copy the Calculator to the Apps Dir 
		MyCopyFile(strCalcAppName, strAppsDir, True)
		'Copy the Calculator License file into the apps dir 
		strCalcAppName = strCalcAppName & ".sig.lic"

		MyCopyFile(strCalcAppName, strAppsDir, True)

		' Both builds land as DALNELIOBand.dll, so the single RegOcx call below registers whichever
		' was copied.
		If IsHost64Bit() Then
			MyCopyFile("DALNELIOBandx64.dll", strAppsDir, True, "DALNELIOBand.dll")
		Else
			' The band DLL that was unregistered earlier is re-registered by RegOcx in the
			' Standard block below.
			MyCopyFile("DALNELIOBand.dll", strAppsDir, True)
		End If
		MyCopyFile("DALNELIOTaskbar.exe", strAppsDir, True)
		MyCopyFile("DALNELIOTaskbar.exe.sig.lic", strAppsDir, True)
		MyCopyFile("GarraDor.dll", strAppsDir, True)

		'-- DALNELIO Dlls into Asms
		MyCopyFile("AxInterop.ACCESSIBLEDIALOGSLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.ACCESSIBLEIMAGELib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.APPWMSPYLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.ATX45Lib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.DICTIONARYLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.DOCUMENTMANAGERLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.FILECONVERSIONLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.FILERECEIVERLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.FILESYSTEMLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.FORMANALYZERLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.GATEKEEPERLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.IMAGEPROCESSORLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.KEYCAPTURELib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.LEXICALINTERFACELib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.MCI.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.OCRINTERFACELib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.OMNI3000APPBARLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.ONLINEBOOKSLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.ONLINEREFERENCELib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.REFERENCELINKERLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.RegClient.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.SC_MVCAM1Lib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.SRCHREPLLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.TEXTREPLACERLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.THUMBNAILMANAGERLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.TTSLib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.TWAININTERFACELib.dll", strAsmsDir, True)
		MyCopyFile("AxInterop.VOLUMECONTROLLib.dll", strAsmsDir, True)
		MyCopyFile("WordPredictionSuggestionControl.dll", strAsmsDir, True)
		MyCopyFile("WordPredictionMapPatcher.exe", strAsmsDir, True)
		MyCopyFile("WordPredictionEngine.dll", strAsmsDir, True)
		MyCopyFile("BabelizeCS.dll", strAsmsDir, True)
		MyCopyFile("CamPrevCap.dll", strAsmsDir, True)
		MyCopyFile("CLTSAccessor.dll", strAsmsDir, True)
		MyCopyFile("ConceptMap.dll", strAsmsDir, True)
		MyCopyFile("ConceptMapXML.dll", strAsmsDir, True)
		MyCopyFile("dgmNode.dll", strAsmsDir, True)
		MyCopyFile("dgmNote.dll", strAsmsDir, True)
		MyCopyFile("Diagram.dll", strAsmsDir, True)
		MyCopyFile("FileBackedMap.dll", strAsmsDir, True)
		MyCopyFile("FileBackedQueue.dll", strAsmsDir, True)
		MyCopyFile("ImageCombo.dll", strAsmsDir, True)
		MyCopyFile("IndexedPictureDictionary.dll", strAsmsDir, True)
		MyCopyFile("KesSocket.dll", strAsmsDir, True)
		MyCopyFile("WelnemexSpeechToText.dll", strAsmsDir, True)
		MyCopyFile("IniFileIO.dll", strAsmsDir, True)
		MyCopyFile("Interop.ACCESSIBLEDIALOGSLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.ACCESSIBLEIMAGELib.dll", strAsmsDir, True)
		MyCopyFile("Interop.APPWMSPYLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.ATX45Lib.dll", strAsmsDir, True)
		MyCopyFile("Interop.DICTIONARYLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.DOCUMENTMANAGERLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.FILECONVERSIONLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.FILERECEIVERLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.FILESYSTEMLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.FORMANALYZERLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.GATEKEEPERLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.IMAGEPROCESSORLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.KEYCAPTURELib.dll", strAsmsDir, True)
		MyCopyFile("Interop.LEXICALINTERFACELib.dll", strAsmsDir, True)
		MyCopyFile("Interop.MCI.dll", strAsmsDir, True)
		MyCopyFile("Interop.OCRINTERFACELib.dll", strAsmsDir, True)
		MyCopyFile("Interop.OMNI3000APPBARLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.ONLINEBOOKSLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.ONLINEREFERENCELib.dll", strAsmsDir, True)
		MyCopyFile("Interop.ParameterManager.dll", strAsmsDir, True)
		MyCopyFile("Interop.REFERENCELINKERLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.RegClient.dll", strAsmsDir, True)
		MyCopyFile("Interop.SC_MVCAM1Lib.dll", strAsmsDir, True)
		MyCopyFile("Interop.SRCHREPLLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.TEXTREPLACERLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.THUMBNAILMANAGERLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.TTSLib.dll", strAsmsDir, True)
		MyCopyFile("Interop.TWAININTERFACELib.dll", strAsmsDir, True)
		MyCopyFile("Interop.VOLUMECONTROLLib.dll", strAsmsDir, True)
		MyCopyFile("WelnemexWebServices.dll", strAsmsDir, True)
		MyCopyFile("WelnemexWebServices.XmlSerializers.dll", strAsmsDir, True)
		MyCopyFile("KWSAccess.dll", strAsmsDir, True)
		MyCopyFile("KWSClasses.dll", strAsmsDir, True)
		MyCopyFile("GarraDor.dll", strAsmsDir, True)
		MyCopyFile("OAuth2.dll", strAsmsDir, True)
		MyCopyFile("PDFBookMarks.dll", strAsmsDir, True)
		MyCopyFile("SerializableWSRequest.dll", strAsmsDir, True)
		MyCopyFile("Translator.dll", strAsmsDir, True)
		MyCopyFile("VersionedFile.dll", strAsmsDir, True)
		MyCopyFile("WebServiceProxy.dll", strAsmsDir, True)
		MyCopyFile("ModernControls.dll", strAsmsDir, True)
		MyCopyFile("KSliderControl.dll", strAsmsDir, True)

		'**********************************************************************
		'*** PATCH LANGUAGE INDEPENDENT MODULES
		'-- K3000.exe into K3 Programs Dir
		If boolAsmOther Then
			MyCopyFile("DNSCompatibility.exe", System.IO.Path.Combine(strProgDir, "Dragon"), True)
		End If

		' Like the earlier Select, only "Standard" or an empty PatchType replaces the main
		' executable and registers the COM components.
		Select Case Me.PatchType

			Case "Standard", ""
				Dim mainExe As String = "Welnemex 3000.exe"

				MyCopyFile(mainExe, strProgDir, True)

				MyCopyFile(String.Format("{0}.sig.lic", mainExe), strProgDir, True)
				MyCopyFile("Welnemex 3000.exe.config", strProgDir, True)
				MyCopyFile("Welnemex 3000.XmlSerializers.dll", strProgDir, True)
				MyCopyFile("AxInterop.ACCESSIBLEIMAGELib.dll", strPrintDir, True)
				MyCopyFile("Interop.ACCESSIBLEIMAGELib.dll", strPrintDir, True)
				MyCopyFile("AxInterop.REGISTRYLib.dll", strPrintDir, True)
				MyCopyFile("AxInterop.TWAININTERFACELib.dll", strPrintDir, True)
				MyCopyFile("Interop.REGISTRYLib.dll", strPrintDir, True)
				MyCopyFile("Interop.TWAININTERFACELib.dll", strPrintDir, True)
				MyCopyFile("AxInterop.ComctlLib.dll", strPrintDir, True)
				MyCopyFile("AxInterop.TWAININTERFACELib.dll", strPrintDir, True)
				MyCopyFile("Interop.ComctlLib.dll", strPrintDir, True)
				MyCopyFile("Interop.TWAININTERFACELib.dll", strPrintDir, True)
				MyCopyFile("AxInterop.ACCESSIBLEDIALOGSLib.dll", strAppsDir, True)
				MyCopyFile("AxInterop.APPWMSPYLib.dll", strAppsDir, True)
				MyCopyFile("AxInterop.KEYCAPTURELib.dll", strAppsDir, True)
				MyCopyFile("AxInterop.TTSLib.dll", strAppsDir, True)
				MyCopyFile("Interop.ACCESSIBLEDIALOGSLib.dll", strAppsDir, True)
				MyCopyFile("Interop.APPWMSPYLib.dll", strAppsDir, True)
				MyCopyFile("Interop.KEYCAPTURELib.dll", strAppsDir, True)
				MyCopyFile("Interop.TTSLib.dll", strAppsDir, True)
				MyCopyFile("BabelizeCS.dll", strAppsDir, True)
				MyCopyFile("LoudRTB.dll", strAppsDir, True)
				MyCopyFile("LoudControls.dll", strAppsDir, True)

				'Work around to stop stupid windows behavior.
				RegOcx(System.IO.Path.Combine(strCommonDir, "AccessibleDialogs.dll"))
				' Shell is called without waiting, so each silent regsvr32 runs alongside the rest
				' of the patch and its outcome is not checked.
				RegOcx(System.IO.Path.Combine(strCommonDir, "AccessibleHTML.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "AccessibleImage.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "AppWMSpy.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "CHMIndex.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "Dictionary.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "DocumentManager.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "File Receiver.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "FileConversion.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "FileSystem.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "FormAnalyzer.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "Gatekeeper.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "HintNotify.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "ImageProcessor.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "DalnelioEE.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "DALNELIOTxt.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "KeyCapture.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "LexicalInterface.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "Mp3Convert.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "OCRInterface.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "Omni3000AppBar.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "OnlineBooks.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "OnlineReference.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "PageManipulator.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "ParameterManager.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "ReferenceLinker.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "RegClient.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "Registry.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "RTFPageSplitter.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "SrchRepl.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "TextDataCollection.dll"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "TextReplacer.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "ThumbnailManager.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "TTS.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "TWAINInterface.ocx"))
				RegOcx(System.IO.Path.Combine(strCommonDir, "VolumeControl.ocx"))
				RegOcx(System.IO.Path.Combine(strAppsDir, "DALNELIOBand.dll"))

		End Select

		' Skipped with a log line when the patch source folder is absent from the current
		' directory.
		PatchCompleteKePubReaderControl(strLocalePubReaderControlDir, strLocalePubReaderReaderDir)

		'****************************************************************
		'*** PATCH LANGUAGE-SPECIFIC MODULES AND SUPPORT FILES

		MyCopyFile("PhoneticMapEnglish.kpm", strCommonDir, True)
		MyCopyFile("PredictionEnglishLarge.kwp", strCommonDir, True)

		' Permissions are applied after all copying, so they cover any folders created during this
		' run.
		SetAbbyyProgramDataFoldersAllAccessEveryone()

		SetDALNELIOProgramDataFoldersAllAccessEveryone()

		'****************************************************************
		'*** CONCLUDING STATEMENTS

		If boolRebootNeeded = True Then
			' The reboot case is checked first. When a reboot is pending, the update record is
			' neither marked failed nor complete here, and the form stays open.
			Dim response As MsgBoxResult
			lbl_OneLineStatus.Text = "Patch completed, pending reboot."
			If SilentUpdate = False Then
				response = MsgBox("A reboot will be required to install the update." & vbCrLf & "Click Yes to reboot now or click No to reboot later.", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Restart Prompt")
			Else
				response = MsgBoxResult.Yes
			End If
			If response = MsgBoxResult.Yes Then
				'http://msdn.microsoft.com/en-us/library/ms912285(WinSDK.10).aspx
				'Forced reboot after 0 seconds.
				Shell("shutdown -r -f -t 0", AppWinStyle.MinimizedFocus)
			End If
		ElseIf boolFailure = True Then
			' GetAccumulatedErrorMessages supplies the collected error text as the failure reason
			' for this update record.
			patchUpdateLogger.SetUpdateFailed(updatePrimaryKey, GetAccumulatedErrorMessages)
			lbl_OneLineStatus.Text = "Patch failed."
			' Close does not stop this method, so the optional relaunch on the next line still
			' runs.
			Me.Close()
			If cmdLine = "-k3" Or LaunchK3AfterPatch() Then Shell(String.Format("""{0}"" -patch", System.IO.Path.Combine(strProgDir, "Welnemex 3000.exe")), AppWinStyle.MaximizedFocus)
		Else

			' Records the target version (20.19) as the installed version, not the version read at
			' the start.
			patchUpdateLogger.SetUpdateComplete(updatePrimaryKey, modUpgrade.FormatProductVersion(requiredMajorVersion.ToString(), requiredMinorVersion.ToString(), boolIsDemo))

			Dim sfxPatchFile As String
			Dim completedPatchFile As String
			Dim sfxFolder As String

			' Archiving copies the self-extracting package from the Patches folder into "Completed
			' Patches", replacing any earlier copy with the same name.
			sfxFolder = System.IO.Path.Combine(strPatchesDir, "Completed Patches")
			' The error handling is switched to Resume Next only for the directory creation, then
			' reset with On Error GoTo 0.
			If System.IO.Directory.Exists(sfxFolder) = False Then
				'MkDir will throw an exception on directories with extented characters. Eat the exception if directory exist.
				On Error Resume Next
				MyMakeDir(sfxFolder)
				On Error GoTo 0
			End If

			sfxPatchFile = System.IO.Path.Combine(strPatchesDir, sfxFilename)
			completedPatchFile = System.IO.Path.Combine(sfxFolder, sfxFilename)

			If System.IO.File.Exists(sfxPatchFile) = True Then
				If System.IO.File.Exists(completedPatchFile) = True Then
					' The read-only flag is cleared first so that the old archived copy can be
					' deleted.
					ClearRO(completedPatchFile)
					SafeKill(completedPatchFile)
				End If

				' From this point errors no longer reach ErrDoPatch; a failed archive copy is only
				' logged.
				On Error Resume Next
				FileCopy(sfxPatchFile, completedPatchFile)
				If Err.Number <> 0 Then
					LogInFile(1, String.Format("FileCopy failed for {0} to {1} with error {2}", sfxPatchFile, completedPatchFile, Err.Description))
				End If
			End If


			If cmdLine = "-k3" Or LaunchK3AfterPatch() Then Shell(String.Format("""{0}"" -patch", System.IO.Path.Combine(strProgDir, "Welnemex 3000.exe")), AppWinStyle.MaximizedFocus)
			lbl_OneLineStatus.Text = "Patch completed successfully."
			Me.Close()
		End If


		' Prevents normal completion from falling through into the error handler.
		Exit Sub

' Reached for any untrapped error after the On Error GoTo at the start.
ErrDoPatch:     'Here the error message if an error occurs
		If Err.Number <> 0 And modDirUtils.boolLogInFile Then
			Dim errorMessage As String
			errorMessage = String.Format("Error number {0} {1} ({2})", Err.Number, Err.Description, Err.Source)
			' The null-conditional is needed because the error may occur before the logger is
			' constructed, in which case nothing is recorded.
			patchUpdateLogger?.SetUpdateFailed(updatePrimaryKey, errorMessage)
			lbl_OneLineStatus.Text = "Patch failed."
			If Not SilentUpdate Then
				MsgBox(errorMessage)
			End If
		End If
		Me.Close()

	End Sub

	''' <summary>
	''' Mirrors the folder tree in KePubReaderPatch into two places: ControlBinaries goes to the
	''' program's control folder and Reader goes to the shared data folder, each copying only files
	''' that are newer.
	''' </summary>
	Private Sub PatchCompleteKePubReaderControl(ByVal progKePubReaderDir As String, dataKePubReaderDir As String)
		Const PATCH_FOLDER_NAME As String = "KePubReaderPatch"

		LogAction("Preparing to patch Welnemex ePubReader control")

		'If we can't find the KePubReaderPatch do not patch.
		If System.IO.Directory.Exists(PATCH_FOLDER_NAME) = False Then
			LogAction(String.Format("Unable to find KePubReader control patch source directory {0}.", PATCH_FOLDER_NAME))
			Return
		End If

		LogAction("Patching complete Welnemex ePubReader control.")

		MyCopyAllFilesAndFoldersInSourceFolder(System.IO.Path.Combine(PATCH_FOLDER_NAME, "ControlBinaries"), progKePubReaderDir)
		MyCopyAllFilesAndFoldersInSourceFolder(System.IO.Path.Combine(PATCH_FOLDER_NAME, "Reader"), dataKePubReaderDir)

		LogAction("Completed patching Welnemex ePubReader control")

	End Sub

	''' <summary>
	''' Runs regsvr32 silently on the given path without waiting. Any error from Shell is swallowed,
	''' so a missing file or a failed registration only shows up as the "Registering" log line.
	''' </summary>
	Private Sub RegOcx(ByVal strOCX As String)
		Try
			LogAction(String.Format("Registering {0}", strOCX))

			Shell(String.Format("regsvr32.exe /s ""{0}""", strOCX), AppWinStyle.MinimizedFocus)
		Catch ex As Exception

		End Try
	End Sub

	Private Sub UnregOcx(ByVal strOCX As String)
		Try
			' A missing file returns before logging or running regsvr32.
			If System.IO.File.Exists(strOCX) = False Then Return

			LogAction(String.Format("Unregistering {0}", strOCX))

			Shell(String.Format("regsvr32.exe /u /s ""{0}""", strOCX), AppWinStyle.MinimizedFocus)
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Imports a .reg file silently through regedit without waiting; any error is ignored because
	''' of Resume Next.
	''' </summary>
	Private Sub AddToReg(ByVal strReg As String)
		On Error Resume Next

		LogAction(String.Format("Adding to Registry {0}", strReg))

		' Use regedit to add registry information
		Shell(String.Format("regedit.exe /s ""{0}""", strReg), vbHide)
	End Sub

	Private Sub MyCopyAllFilesAndFoldersInSourceFolder(ByVal sourceDir As String, ByVal destDir As String, Optional ByVal copyIfNewer As Boolean = True)

		'Ensure that sourceDir ends in a trailing \
		If sourceDir.EndsWith(IO.Path.DirectorySeparatorChar) = False Then sourceDir &= IO.Path.DirectorySeparatorChar

		'Apply any changes changes in a subdirectory of sourceDir to a subdirectory of destDir
		'Copy any newer files to their corresponding location in the destDir
		For Each dirInSourceDir In IO.Directory.EnumerateDirectories(sourceDir)
			Dim subsourceDir = dirInSourceDir.Replace(sourceDir, String.Empty)
			Dim subdestDir = System.IO.Path.Combine(destDir, subsourceDir)

			If IO.Directory.Exists(subdestDir) = False Then
				'Create directories to mirror those in the source directory.
				System.IO.Directory.CreateDirectory(subdestDir)
			End If

			'Recrusively call this method to apply changes to subdirectories
			MyCopyAllFilesAndFoldersInSourceFolder(dirInSourceDir, subdestDir, copyIfNewer)
		Next

		'Copy any newer files to their corresponding location in the destDir
		For Each fileNameInSourceDir In IO.Directory.EnumerateFiles(sourceDir)
			Dim justFileName = System.IO.Path.GetFileName(fileNameInSourceDir)
			' The full source path is passed with an explicit name, so MyCopyFile keeps the same
			' file name in destDir.
			MyCopyFile(fileNameInSourceDir, destDir, copyIfNewer, justFileName)
		Next

	End Sub


	''' <summary>
	''' Copies only the files directly inside strSourceDir, which is usually a relative folder
	''' beside the patcher; subfolders are ignored, and a missing source folder raises an error to
	''' the caller.
	''' </summary>
	Private Sub MyCopyAllFilesInFolderNoRecurse(ByVal strSourceDir As String, ByVal strToDir As String, Optional ByVal boolIfNewer As Boolean = True)
		For Each strFileNameWithPath In IO.Directory.EnumerateFiles(strSourceDir)
			Dim strOnlyFileName = System.IO.Path.GetFileName(strFileNameWithPath)
			MyCopyFile(strFileNameWithPath, strToDir, boolIfNewer, strOnlyFileName)
		Next
	End Sub
	 
	''' <summary>
	''' Copies one file into strToDir, optionally under a new name. Because of Resume Next, errors
	''' never throw here; they are checked through Err at the end. A locked target (error 70) is
	''' turned into a deferred replace, and any other remaining error sets boolFailure.
	''' </summary>
	Private Sub MyCopyFile(ByVal strFile As String, ByVal strToDir As String, Optional ByVal boolIfNewer As Boolean = True, Optional ByVal strNewName As String = "")
		'IMPORTANT: When FileExists is called, it resets the fileexists function to
		'False if the ending character is a backslash. This code maybe useful
		'when you do not want to copy to a directory. Next time just remember
		'this.
		On Error Resume Next

		' Without an explicit name the destination takes the source file name, stripping any
		' relative folder such as "English\".
		If Len(strNewName) = 0 Then
			If strFile.Contains("\") Then
				strNewName = IO.Path.GetFileName(strFile)
			Else
				strNewName = strFile
			End If
		End If

		Dim toPath As String

		toPath = System.IO.Path.Combine(strToDir, strNewName)
		Dim intAttr As Short

		If System.IO.File.Exists(toPath) Then
			intAttr = CShort(GetAttr(toPath))

			' Bit 1 is the read-only attribute, so subtracting 1 clears only that bit. For
			' example, 33 (archive plus read-only) becomes 32.
			If (intAttr And 1) <> 0 Then
				intAttr = CShort(intAttr - 1)
				SetAttr(toPath, CType(intAttr, FileAttribute))
			End If
		End If

		Dim compareResult As FileVersionCompareResult
		' Callers in this file always pass True. The version comparison decides skips, and an
		' unreadable comparison or a missing source is logged and skipped without setting
		' boolFailure.
		If boolIfNewer Then
			compareResult = FileNewer(strFile, toPath)
			If compareResult = FileVersionCompareResult.NEWER_OR_SAME_IN_DEST Or compareResult = FileVersionCompareResult.NEWER_OR_SAME_IN_SOURCE Then
				LogAction(String.Format("Skipping {0}.  Patching not needed because the file is newer or the same in {1}.", strFile, toPath))
				Exit Sub
			ElseIf compareResult = FileVersionCompareResult.ERROR_UNABLE_TO_COMPARE Then
				LogAction(String.Format("Error:  Unable to compare newness of [{0}] and [{1}].", strFile, toPath))
				Exit Sub
			ElseIf Not FileExists(strFile) Then
				LogAction(String.Format("Error:  Unable to install file: [{0}] does not exist.", strFile))
				Exit Sub
			End If
		End If

		LogAction(String.Format("Copying {0} to {1}.", strFile, toPath))

		' Errors from this call are picked up by the Err checks below.
		FileCopy(strFile, toPath)

		'if the copied file is in use by the OS then Err.Number is 70
		'in this case we need to copy it with a different name and then call MoveFile
		'in order for the OS to handle, on reboot, the file replacement, so in the 
		'next copied file section we'll use this name to copy it with
		Dim fileNameInUse As String
		If Err.Number = 70 Then
			' The side name drops the last four characters and appends "1". For example
			' "C:\K3\Common\TTS.ocx" becomes "C:\K3\Common\TTS1", and "Welnemex 3000.exe.config"
			' becomes "Welnemex 3000.exe.co1".
			fileNameInUse = toPath.Substring(0, toPath.Length - 4) & "1"
			' The side copy under the shortened name is handed to MoveFile together with the real
			' target, and boolRebootNeeded is set so that DoPatch prompts for a restart.
			FileCopy(strFile, fileNameInUse)

			Dim modifiedPatcher As New KPatcher.KPatcher()
			modifiedPatcher.MoveFile(fileNameInUse, toPath)
			boolRebootNeeded = True

			LogAction(String.Format("A Reboot will be required to install {0}.", toPath))

			' Clearing the error keeps the final check from counting a deferred replace as a
			' failure; an error from the side copy itself is cleared as well.
			Err.Clear()
		End If


		' Any other error that remains, such as a missing destination folder, marks the whole
		' patch as failed and is written to the log with level 1.
		If Err.Number <> 0 Then
			boolFailure = True
			LogInFile(1, String.Format("MyCopyFile failed for {0} from {1} to {2} with error {3}", strFile, CurDir(), toPath, Err.Description))
		End If

	End Sub

	''' <summary>
	''' Appends the bytes of one file to the end of another in binary mode, reading through
	''' InputString and writing with FilePut.
	''' </summary>
	Private Sub MyAppendFile(ByRef strFmFile As String, ByRef strToFile As String)
		Dim strIORes As String
		Dim intFromFile, intToFile As Short, lngOrigLen, lngCopyLen As Integer

		LogAction(String.Format("Appending {0} to {1}.", strFmFile, strToFile))

		intFromFile = CShort(FreeFile())
		FileOpen(intFromFile, strFmFile, OpenMode.Binary)
		intToFile = CShort(FreeFile())
		FileOpen(intToFile, strToFile, OpenMode.Binary)

		lngOrigLen = CInt(LOF(intToFile))
		' Binary file positions are 1-based, so writing starts at length + 1, just past the last
		' byte.
		If lngOrigLen <> 0 Then Seek(intToFile, lngOrigLen + 1)

		lngCopyLen = CInt(LOF(intFromFile))
		' lngOrigLen is reused as the chunk size. For example, a 40000-byte source is copied in
		' chunks of 16384, 16384 and 7232.
		Do While lngCopyLen > 0
			If lngCopyLen > 16384 Then
				lngOrigLen = 16384
			Else
				lngOrigLen = lngCopyLen
			End If
			strIORes = InputString(intFromFile, lngOrigLen)
			FilePut(intToFile, strIORes)
			lngCopyLen = lngCopyLen - lngOrigLen
		Loop

		FileClose(intFromFile, intToFile)
	End Sub

	Private Sub MyMakeDir(ByVal strNewDir As String)
		' Skips creation when either a folder or a file already exists at that path;
		' CreateDirectory also creates any missing parent folders.
		If Not IO.Directory.Exists(strNewDir) And Not IO.File.Exists(strNewDir) Then

			LogAction(String.Format("Creating Directory {0}.", strNewDir))

			IO.Directory.CreateDirectory(strNewDir)
		End If
	End Sub

	Private Sub MyKillFile(ByVal strfname As String)
		' Does nothing when the file does not exist, so callers need not check first.
		If System.IO.File.Exists(strfname) Then
			LogAction(String.Format("Deleting File {0}.", strfname))

			Kill(strfname)
		End If
	End Sub

	''' <summary>
	''' Writes each message to the log file and the status box. The DoEvents calls let the form
	''' repaint during the long synchronous patch, and moving the caret to the end keeps the latest
	''' line in view.
	''' </summary>
	Private Sub LogAction(ByRef strMsg As String)
		LogInFile(0, strMsg) ' Write to log file if boolLogInfile is enabled.
		Application.DoEvents()
		txt_Status.AppendText(vbCrLf & strMsg)
		txt_Status.SelectionStart = Len(txt_Status.Text)
		Application.DoEvents()
	End Sub

	'Kill all active K3000Taskbar processes, doesn't work so well. 
	Private Sub StopDALNELIOTaskBar(ByVal strK3Dir As String)
		Try
			LogAction("Stopping DALNELIO Taskbar")

			' Launches the taskbar executable with "-k" without waiting, then pauses one second
			' before patching continues.
			Shell(String.Format("""{0}"" -k", System.IO.Path.Combine(strK3Dir, "Apps/DALNELIOTaskbar.exe")), AppWinStyle.MinimizedFocus)
			Sleep(1000)
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Returns True only when IsWow64Process exists in kernel32 and reports the current process as
	''' running under WOW64; otherwise the False default is returned.
	''' </summary>
	Private Function IsHost64Bit() As Boolean
		Dim hModule As Integer

		Dim bIsWow64 As Boolean = False
		Dim intRC As Integer

		'Figure out if the user is using 32bit or 64bit Windows
		hModule = GetModuleHandle("kernel32")

		' Looking up the export first avoids calling an entry point that older kernel32 versions
		' do not provide.
		intRC = GetProcAddress(hModule, "IsWow64Process")
		If intRC <> 0 Then IsWow64Process(GetCurrentProcess(), bIsWow64)

		IsHost64Bit = bIsWow64

	End Function

	Private Sub frmPatcher_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

	End Sub

	''' <summary>
	''' Grants read-write access for everyone on that ProgramData subfolder through modDirUtils; the
	''' path is built by string concatenation under CommonApplicationData.
	''' </summary>
	Private Sub SetAbbyyProgramDataFoldersAllAccessEveryone()
		Dim strCmnAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
		Dim strAbbyyDir As String = strCmnAppData & "\ABBYY"
		modDirUtils.SetDirReadWriteEveryonePerms(strAbbyyDir)
	End Sub

	''' <summary>
	''' Same permission change as the previous method, applied to the application's own ProgramData
	''' folder.
	''' </summary>
	Private Sub SetDALNELIOProgramDataFoldersAllAccessEveryone()
		Dim strCmnAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
		Dim strDALNELIODir As String = strCmnAppData & "\DALNELIO"
		modDirUtils.SetDirReadWriteEveryonePerms(strDALNELIODir)
	End Sub
End Class
