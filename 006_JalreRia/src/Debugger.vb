''' <summary>
''' Mono does not implement System.Diagnostics.Debugger.Launch (it throws), so there the launch
''' request only reports whether a debugger is attached.
''' </summary>
Friend NotInheritable Class Debugger
    Public Shared Function Launch() As Boolean
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Return System.Diagnostics.Debugger.IsAttached
        Return System.Diagnostics.Debugger.Launch()
    End Function
End Class
