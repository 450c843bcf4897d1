Module modMain

    ''' <summary>
    ''' patcher [-k3] [-silent] [Standard|Dutch|French|German] [sfx file prefix]: -k3 restarts
    ''' Welnemex 3000 after the patch, -silent asks no questions, the patch type picks the language
    ''' (Standard when none is given) and any other word is the prefix of the patch package's name.
    ''' </summary>
    <STAThread>
    Public Sub Main(ByVal args() As String)
        Dim form As New frmPatcher
        form.PatcherPath = AppDomain.CurrentDomain.BaseDirectory
        form.cmdLine = ""
        form.PatchType = "Standard"
        form.SfxFilenamePrefix = ""
        For Each arg As String In args
            Select Case arg.ToLowerInvariant()
                Case "-k3"
                    form.cmdLine = "-k3"
                Case "-silent"
                    form.SilentUpdate = True
                Case "standard", "dutch", "french", "german"
                    form.PatchType = StrConv(arg, VbStrConv.ProperCase)
                Case Else
                    form.SfxFilenamePrefix = arg
            End Select
        Next
        Application.Run(form)
    End Sub

End Module
