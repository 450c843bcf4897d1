''' <summary>Runs a built program under Mono in a scratch home folder.</summary>
Public NotInheritable Class TestRun
    Implements IDisposable

    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "vbt-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Home)
    End Sub

    Public Function MakeFile(ByVal relativePath As String, ByVal text As String) As String
        Dim fullPath As String = Path.Combine(Home, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
        File.WriteAllText(fullPath, text)
        Return fullPath
    End Function

    Public Function Run(ByVal exe As String, ByVal arguments As String, ParamArray environment() As String) As String
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) & """ " & arguments)
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        start.EnvironmentVariables("HOME") = Home
        For Each pair As String In environment
            start.EnvironmentVariables(pair.Split("="c)(0)) = pair.Substring(pair.IndexOf("="c) + 1)
        Next
        Using p As Process = Process.Start(start)
            Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            If Not p.WaitForExit(60000) Then p.Kill()
            Return output
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Home, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
