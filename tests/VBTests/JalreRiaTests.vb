Imports Microsoft.Win32
Imports JalreRia

Public Class JalreRiaTests

    ''' <summary>
    ''' The trial and demo checks read their values under this HKLM key; each test writes its value
    ''' there and removes it afterwards.
    ''' </summary>
    Private Const ProductKey As String = "SOFTWARE\DALNELIO\20.0"

    <Fact>
    Public Sub StartLoadsSettingsAnnouncesLockKeysAndSavesCalculatorSettings()
        ' This is a scratch home folder. The files below are made relative to it, and the program
        ' runs with HOME pointing at it.
        Using t As New TestRun
            Dim docs As String = Path.Combine("DALNELIO", "Welnemex 3000")
            Dim settings As String = Path.Combine(".config", docs)
            t.MakeFile(Path.Combine(docs, "Messages.txt"), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Messages.txt")))
            Dim calc As String = t.MakeFile(Path.Combine(settings, "Calculator.ost"), "[Calculator]" & vbLf & "CalcView=1" & vbLf)
            t.MakeFile(Path.Combine(settings, "K3000Settings.k3s"), "[Speech]" & vbLf & "ReadingLanguage=1033" & vbLf)

            ' The assertions show that the announcement follows only the locked list. Caps appears
            ' only in the held list and is announced off.
            Dim output As String = t.Run("JalreRia.exe", "", "WINAPI_LOCKED_KEYS=NUM,SCROLL", "WINAPI_HELD_KEYS=NUM,CAPS")

            Assert.Contains("[voice] Num Lock on", output)
            Assert.Contains("[voice] Caps Lock off", output)
            Assert.Contains("[voice] Scroll Lock on", output)
            ' The run is expected to have created a Temp folder under the documents path.
            Assert.True(Directory.Exists(Path.Combine(t.Home, docs, "Temp")))
            Dim saved As String = File.ReadAllText(calc)
            ' The existing CalcView value survives the save. DontSpeak and InvertKeypad are
            ' written even though the file did not hold them before.
            Assert.Contains("CalcView=1", saved)
            Assert.Contains("DontSpeak=False", saved)
            Assert.Contains("InvertKeypad=False", saved)
        End Using
    End Sub

    <Fact>
    Public Sub ExpiredTrialValueIsRecognised()
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(ProductKey)
        Try
            ' With no value set, the trial is not expired. Only the exact value 536049353 counts
            ' as expired; one more does not.
            Assert.False(modVarApp.RegistrySaysK3Expired())
            key.SetValue("app", 536049353)
            Assert.True(modVarApp.RegistrySaysK3Expired())
            key.SetValue("app", 536049354)
            Assert.False(modVarApp.RegistrySaysK3Expired())
        Finally
            ' Passing False means no error if the value is already gone, so cleanup still works
            ' when an assertion failed before SetValue.
            key.DeleteValue("app", False)
        End Try
    End Sub

    <Fact>
    Public Sub DemoVersionNeedsTheEncryptedFullValue()
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(ProductKey)
        Try
            ' The result is demo unless EnvironUse holds the encrypted form of one particular
            ' value. A missing value, another encrypted value and non-numeric text all still count
            ' as demo.
            Assert.True(modVarApp.RegistrySaysDemoVersion())
            key.SetValue("EnvironUse", CStr(modVarApp.EncryptValue(13579135)))
            Assert.True(modVarApp.RegistrySaysDemoVersion())
            key.SetValue("EnvironUse", "not a number")
            Assert.True(modVarApp.RegistrySaysDemoVersion())
            key.SetValue("EnvironUse", CStr(modVarApp.EncryptValue(24680246)))
            Assert.False(modVarApp.RegistrySaysDemoVersion())
        Finally
            key.DeleteValue("EnvironUse", False)
        End Try
    End Sub

    <Fact>
    Public Sub EncryptValueUsesTheInstallDate()
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\DALNELIO")
        Try
            ' The expected result is the digits built from the install date, XORed with the input.
            ' The same result is expected before InstallDateTime is written as after it is set to
            ' 12/25 15:30:45.
            Assert.Equal(1225453015 Xor 7, modVarApp.EncryptValue(7))
            key.SetValue("InstallDateTime", "12/25 15:30:45")
            ' month & year & seconds & minute & hour
            Assert.Equal(1225453015 Xor 7, modVarApp.EncryptValue(7))
            key.SetValue("InstallDateTime", "3/9 1:2:3")
            ' Fields are not padded: 3/9 1:2:3 gives 3, 9, 3, 2 and 1, which join to 39321.
            Assert.Equal(39321 Xor 7, modVarApp.EncryptValue(7))
        Finally
            key.DeleteValue("InstallDateTime", False)
        End Try
    End Sub

    <Theory>
    <InlineData("a:b:c", ":", 2, "b")>
    <InlineData("a:b:c", ":", 1, "a")>
    <InlineData("a:b:c", ":", 3, "c")>
    <InlineData("a:b:c", ":", 4, "")>
    <InlineData("abc", ":", 1, "abc")>
    <InlineData("abc", ":", 2, "")>
    <InlineData("a:b", ":", 0, "")>
    Public Sub PieceReturnsTheNumberedField(ByVal text As String, ByVal delimiter As String, ByVal number As Integer, ByVal expected As String)
        ' Fields are numbered from 1. Field 0 and any number past the last field give "", and text
        ' without the delimiter is its own field 1.
        Assert.Equal(expected, modVarApp.Piece(text, delimiter, number))
    End Sub

    <Fact>
    Public Sub PrefFileReadsWriteMissingDefaults()
        Using t As New TestRun
            Dim ini As String = t.MakeFile("a.ini", "[S]" & vbLf & "K=1" & vbLf)
            ' The reader InitVars makes first.
            GetType(modVarApp).GetField("preferencesFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, New GarraDor.KIniFileIO)
            ' For an existing key the stored value comes back and the default is ignored.
            Assert.Equal("1", modVarApp.GetFromNamedPrefFile("S", "K", "9", ini))
            Assert.Equal("9", modVarApp.GetFromNamedPrefFile("S", "New", "9", ini))
            ' Reading a missing key writes the default into the file as well as returning it.
            Assert.Contains("New=9", File.ReadAllText(ini))
            modVarApp.SaveToNamedPrefFile("S", "K", "2", ini)
            ' After the save, the read returns the new value rather than the default.
            Assert.Equal("2", modVarApp.GetFromNamedPrefFile("S", "K", "9", ini))
        End Using
    End Sub
End Class
