''' <summary>Runs a built program under Mono in a scratch home folder.</summary>
Public NotInheritable Class TestRun
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder under the temp path, so runs never share files.
    ''' </summary>
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "vbt-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Home)
    End Sub

    Public Function MakeFile(ByVal relativePath As String, ByVal text As String) As String
        Dim fullPath As String = Path.Combine(Home, relativePath)
        ' Any missing parent folders are created first, so a path such as a/b/c.txt can be made in
        ' one call.
        Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
        File.WriteAllText(fullPath, text)
        Return fullPath
    End Function

    Public Function Run(ByVal exe As String, ByVal arguments As String, ParamArray environment() As String) As String
        ' The exe is found in the test binaries' folder and quoted, so names with spaces work; the
        ' arguments follow as given.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) & """ " & arguments)
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        ' HOME points at the scratch folder, so per-user files resolve inside it.
        start.EnvironmentVariables("HOME") = Home
        For Each pair As String In environment
            ' Each entry is split at its first "=", so a value may itself contain "=". For
            ' example, WINAPI_LOCKED_KEYS=NUM,SCROLL sets that variable to NUM,SCROLL.
            start.EnvironmentVariables(pair.Split("="c)(0)) = pair.Substring(pair.IndexOf("="c) + 1)
        Next
        Return OutputWithin(Process.Start(start), 60000)
    End Function

    ''' <summary>
    ''' What the program writes, once it has ended; a program still running after the limit (say,
    ''' stopped on a message box) is killed and the test fails.
    ''' </summary>
    Public Shared Function OutputWithin(ByVal p As Process, ByVal milliseconds As Integer) As String
        Using p
            ' Both streams are read asynchronously before the wait, so a child that fills one pipe
            ' cannot stall while the test is waiting.
            Dim output = p.StandardOutput.ReadToEndAsync()
            Dim errors = p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(milliseconds) Then
                p.Kill()
                ' The process is killed before the failure is raised, so a hung program does not
                ' outlive the test.
                Assert.Fail(String.Format("{0} {1} did not end within {2} ms", p.StartInfo.FileName, p.StartInfo.Arguments, milliseconds))
            End If
            ' Standard output comes first and then standard error, joined rather than interleaved.
            Return output.Result & errors.Result
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' An IOException during cleanup is swallowed, so a file still held open does not fail
            ' the test.
            Directory.Delete(Home, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
