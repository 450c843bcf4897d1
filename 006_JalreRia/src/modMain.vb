Module modMain

    ''' <summary>
    ''' Loads the settings, announces the lock keys' state and saves the calculator's settings.
    ''' </summary>
    Public Sub Main()
        InitVars()
        AnnounceKeyState(Keys.NumLock)
        AnnounceKeyState(Keys.CapsLock)
        AnnounceKeyState(Keys.Scroll)
        SaveCalcSettings()
    End Sub

End Module
