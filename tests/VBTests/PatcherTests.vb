Imports Microsoft.Win32
Imports PatcherCommon

Public Class PatcherTests

    ''' <summary>
    ''' Five levels above the test binaries' folder is taken as the repository root; the sample-run
    ''' script and its output folder are found from there.
    ''' </summary>
    Private Shared ReadOnly Repository As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    ''' <summary>
    ''' This is the program folder the sample run patches. The tests below read the patched files,
    ''' the logs and the update record from it.
    ''' </summary>
    Private Shared ReadOnly Install As String = Path.Combine(Repository, "out", "patcher-run", "K3000", "Program")

    Private Shared Function SampleRun(ByVal arguments As String) As String
        ' The sample script runs through bash with the given arguments appended, and both output
        ' streams are captured.
        Dim start As New ProcessStartInfo("bash", Path.Combine(Repository, "002_patcher", "sample-run.sh") & " " & arguments)
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        ' Two minutes are allowed, twice the limit in TestRun.Run, because a whole patch runs
        ' here.
        Return TestRun.OutputWithin(Process.Start(start), 120000)
    End Function

    <Fact>
    Public Sub PatchCopiesFilesIntoTheInstallLogsAndRecordsTheUpdate()
        ' Following the patcher's command line, -k3 asks for the main program to be restarted
        ' after the patch and Standard picks the language.
        SampleRun("-k3 Standard")
        ' One file from each of several subfolders is checked as evidence that the package was
        ' copied in with its folder layout.
        Assert.True(File.Exists(Path.Combine(Install, "General", "License.txt")))
        Assert.True(File.Exists(Path.Combine(Install, "English", "K3000Msg.txt")))
        Assert.True(File.Exists(Path.Combine(Install, "ReadTheWeb", "K3LocalReadTheWebHost.exe")))
        Assert.True(File.Exists(Path.Combine(Install, "Asms", "WordPredictionMapPatcher.exe")))
        Dim patchLog As String = File.ReadAllText(Path.Combine(Install, "DALNELIO Patch Log.txt"))
        Assert.Contains("Configuring Read The Web", patchLog)
        ' The patch log must show both that Read The Web was configured and that the main exe was
        ' skipped.
        Assert.Contains("Skipping Welnemex 3000.exe", patchLog)
        ' The update record is the .dat that ClientUpdateLogger writes. Its section must have
        ' reached Status=Complete and must name the product.
        Dim record As String = File.ReadAllText(Path.Combine(Install, "DALNELIOPatchUpdate.dat"))
        Assert.Contains("Status=Complete", record)
        Assert.Contains("Product=K3000", record)
        ' The main program's own log must show that it was started with -patch after the patch.
        Assert.Contains("started with: -patch", File.ReadAllText(Path.Combine(Install, "Welnemex 3000.log")))
        ' The browser host registered itself: the keys name the install's manifests, which name the install's host.
        Dim readTheWeb As String = Path.Combine(Install, "ReadTheWeb")
        ' The default value of each browser native-messaging key must be the full path of the
        ' matching manifest in the install's ReadTheWeb folder.
        Assert.Equal(Path.Combine(readTheWeb, "com.welnemexedu.k3000.readtheweb.chrome.json"), Registry.LocalMachine.OpenSubKey("SOFTWARE\Google\Chrome\NativeMessagingHosts\com.welnemexedu.k3000.readtheweb").GetValue(""))
        Assert.Equal(Path.Combine(readTheWeb, "com.welnemexedu.k3000.readtheweb.firefox.json"), Registry.LocalMachine.OpenSubKey("SOFTWARE\Mozilla\NativeMessagingHosts\com.welnemexedu.k3000.readtheweb").GetValue(""))
        ' Inside the JSON manifest a backslash is escaped as two, which is why the expected path
        ' joins with \\.
        Assert.Contains(readTheWeb & "\\K3LocalReadTheWebHost.exe", File.ReadAllText(Path.Combine(readTheWeb, "com.welnemexedu.k3000.readtheweb.chrome.json")))
    End Sub

    <Fact>
    Public Sub WithNoInstallRegisteredThePatcherRefusesAndPatchesNothing()
        ' In --no-install mode the sample script saves the message box the patcher showed as an
        ' image at this path.
        Dim box As String = Path.Combine(Repository, "out", "patcher-run", "message-box.png")
        Assert.Contains("The patcher showed a message box: " & box, SampleRun("--no-install"))
        Assert.True(File.Exists(box))
        ' The patcher refuses before any patching, so no update record, no ReadTheWeb folder and
        ' no main-program log may appear.
        Assert.False(File.Exists(Path.Combine(Install, "DALNELIOPatchUpdate.dat")))
        Assert.False(Directory.Exists(Path.Combine(Install, "ReadTheWeb")))
        Assert.False(File.Exists(Path.Combine(Install, "Welnemex 3000.log")))
    End Sub

    <Fact>
    Public Sub FileNewerComparesVersionsThenTimes()
        Using t As New TestRun
            ' This built DLL carries a file version and is used for the same-version case below.
            Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PatcherCommon.dll")
            Dim older As String = t.MakeFile("old.txt", "a")
            Dim newer As String = t.MakeFile("new.txt", "b")
            ' These text files carry no version, so FileNewer falls back to their write times;
            ' old.txt is backdated by one day.
            File.SetLastWriteTimeUtc(older, DateTime.UtcNow.AddDays(-1))
            Assert.Equal(FileVersionCompareResult.NEWER_IN_SOURCE, FileNewer(newer, older))
            Assert.Equal(FileVersionCompareResult.NEWER_OR_SAME_IN_DEST, FileNewer(older, newer))
            ' A missing destination counts as NEWER_IN_SOURCE, so the copy goes ahead.
            Assert.Equal(FileVersionCompareResult.NEWER_IN_SOURCE, FileNewer(newer, Path.Combine(t.Home, "missing.txt")))
            ' The same path on both sides returns NEWER_OR_SAME_IN_SOURCE before any version or
            ' time is read.
            Assert.Equal(FileVersionCompareResult.NEWER_OR_SAME_IN_SOURCE, FileNewer(newer, newer))
            ' Same version: the destination's newer time does not matter.
            Dim copy As String = Path.Combine(t.Home, "copy.dll")
            File.Copy(exe, copy)
            ' The copy is a day older, so by time alone the source would win. Because both files
            ' have the same version, the versions decide instead and the result is
            ' NEWER_OR_SAME_IN_DEST.
            File.SetLastWriteTimeUtc(copy, DateTime.UtcNow.AddDays(-1))
            Assert.Equal(FileVersionCompareResult.NEWER_OR_SAME_IN_DEST, FileNewer(exe, copy))
        End Using
    End Sub

    <Fact>
    Public Sub GetVNumReadsTheFileVersion()
        Dim major, minor, release As Integer
        Assert.True(GetVNum(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Welnemex 3000.exe"), major, minor, release))
        ' Only major, minor and build come back; the private part of the file version is dropped.
        Assert.Equal((20, 19, 1652), (major, minor, release))
        ' For a missing file GetVNum returns False before assigning anything, so the ByRef values
        ' keep what they held.
        Assert.False(GetVNum(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "none.exe"), major, minor, release))
    End Sub

    <Fact>
    Public Sub LogKeepsErrorsForTheUpdateRecord()
        Using t As New TestRun
            Dim log As String = Path.Combine(t.Home, "patch.log")
            ' LogInFile writes to the file only when both this flag and a file name are set. Error
            ' messages are kept either way.
            modDirUtils.boolLogInFile = True
            SelectLogFileName(log)
            LogInFile(0, "step one")
            LogInFile(1, "copy failed")
            Assert.Contains("step one", File.ReadAllText(log))
            Assert.Contains("ERROR: copy failed", File.ReadAllText(log))
            Assert.Contains("copy failed", GetAccumulatedErrorMessages())
            ' Only level 1 messages are accumulated; level 0 messages go to the file alone.
            Assert.DoesNotContain("step one", GetAccumulatedErrorMessages())
        End Using
    End Sub

    <Fact>
    Public Sub EditionChecksNeedTheEncryptedPositiveValues()
        ' The edition values are written under this product key, and the whole key is deleted
        ' afterwards.
        Const productKey As String = "SOFTWARE\DALNELIO\1398"
        Try
            Assert.True(modUpgrade.RegistrySaysDemoVersion())
            Assert.False(modUpgrade.RegistrySaysWebClient())
            modUpgrade.SaveRegistrySettingQuiet(productKey, "EnvironUse", CStr(modUpgrade.EncryptValue(24680246)))
            modUpgrade.SaveRegistrySettingQuiet(productKey, "EnvironSet", CStr(modUpgrade.EncryptValue(42082086)))
            ' EnvironNode is stored as its encrypted value plus one, so it must not match and the
            ' network-client check is expected to be False.
            modUpgrade.SaveRegistrySettingQuiet(productKey, "EnvironNode", CStr(modUpgrade.EncryptValue(80246802) + 1))
            Assert.False(modUpgrade.RegistrySaysDemoVersion())
            Assert.True(modUpgrade.RegistrySaysWebClient())
            Assert.False(modUpgrade.RegistrySaysNetworkClient())
            ' When the third argument is True, the result is "Trial" followed by major.minor.
            Assert.Equal("Trial 20.19", modUpgrade.FormatProductVersion("20", "19", True))
            Assert.Equal("NL", modUpgrade.GetLanguageAbbreviation("Dutch"))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(productKey, False)
        End Try
    End Sub

    <Fact>
    Public Sub ReflectorReadsTheProductVersionOutOfAnExe()
        Using t As New TestRun
            ' An exe that declares the constant as the main app does and reads itself through the
            ' reflector, so that the reflector's temporary domain starts in the exe's own folder.
            Dim reflector As String = Path.Combine(t.Home, "PatcherCommon.dll")
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PatcherCommon.dll"), reflector)
            Dim exe As String = Path.Combine(t.Home, "Welnemex 1000.exe")
            Dim options As New CodeDom.Compiler.CompilerParameters({reflector}, exe) With {.GenerateExecutable = True}
            ' The C# source puts K1000_PRODUCT_VERSION in a ProductDefs class, in the namespace
            ' the reflector is expected to search. Its Main prints the reflector's result in
            ' brackets.
            Dim compiled = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(options,
                "namespace Welnemex1000.DALNELIO.Common.Defs.VB { public static class ProductDefs { public const string K1000_PRODUCT_VERSION = ""10.4""; } }" &
                "static class Program { static void Main(string[] args) { System.Console.Write(""[{0}]"", PatcherCommon.K1000Reflector.GetK1000VersionUsingTempAppDomain(args[0])); } }")
            Assert.False(compiled.Errors.HasErrors)
            ' The exe reads its own constant, so the output is exactly [10.4].
            Assert.Equal("[10.4]", t.Run(exe, """" & exe & """"))
            ' For a missing file the brackets are empty. EndsWith allows other output to come
            ' before them.
            Assert.EndsWith("[]", t.Run(exe, """" & Path.Combine(t.Home, "none.exe") & """"))
            ' A field name the type does not have gives an empty string.
            Assert.Equal("", K1000Reflector.GetFieldValueAsStringForFieldName(GetType(PatcherTests), "MISSING"))
        End Using
    End Sub
End Class
