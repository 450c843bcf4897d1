Module modMain

    ''' <summary>
    ''' Loads the settings, announces the lock keys' state and saves the calculator's settings.
    ''' </summary>
    Public Sub Main()
        InitVars()
        AnnounceKeyState(144)
        AnnounceKeyState(20)
        AnnounceKeyState(145)
        SaveCalcSettings()
    End Sub

End Module
