Namespace Global.KClientUpdateLogger

    ''' <summary>
    ''' Records each update in the .dat file, one INI section per update keyed by the time it
    ''' started, and writes a line for each step to the update log.
    ''' </summary>
    Public Class ClientUpdateLogger
        ''' <summary>
        ''' The INI store kept in the .dat file. Each update's values go under a section named by
        ''' the key that SetUpdateStart returns, so several updates can sit side by side in one
        ''' file.
        ''' </summary>
        Private ReadOnly updateRecords As New GarraDor.KIniFileIO
        Private ReadOnly logPath As String

        Public Sub New(ByVal datPath As String, ByVal logPath As String)
            updateRecords.IniFileName = datPath
            Me.logPath = logPath
        End Sub

        ''' <summary>Opens the record of an update and returns its key.</summary>
        Public Function SetUpdateStart(ByVal product As String, ByVal edition As String, ByVal version As String, ByVal serial As String) As String
            ' The key is the local time down to the millisecond. A start at 14:05:09.123 gives a
            ' key ending in 140509123, and as strings these keys sort in start order.
            Dim key As String = DateTime.Now.ToString("yyyyMMddHHmmssfff")
            updateRecords.SetProfileItem(key, "Product", product)
            updateRecords.SetProfileItem(key, "Edition", edition)
            updateRecords.SetProfileItem(key, "Version", version)
            updateRecords.SetProfileItem(key, "Serial", serial)
            ' The "s" format is yyyy-MM-ddTHH:mm:ss, without fractions. Now is read again here, so
            ' this time can differ slightly from the key.
            updateRecords.SetProfileItem(key, "Started", DateTime.Now.ToString("s"))
            ' Status begins as Started. SetUpdateFailed or SetUpdateComplete later overwrites it,
            ' and they reach the same section only if the caller passes back the key returned
            ' here.
            updateRecords.SetProfileItem(key, "Status", "Started")
            WriteLog(key, String.Format("Update of {0} {1} {2} started.", product, edition, version))
            Return key
        End Function

        ''' <summary>
        ''' There is one Information value per update: a second call overwrites it in the .dat, but
        ''' each call still adds its own line to the log.
        ''' </summary>
        Public Sub SetAdditionalInformation(ByVal key As String, ByVal information As String)
            updateRecords.SetProfileItem(key, "Information", information)
            WriteLog(key, information)
        End Sub

        Public Sub SetUpdateFailed(ByVal key As String, ByVal errorMessage As String)
            updateRecords.SetProfileItem(key, "Status", "Failed")
            ' CR and LF each become a space so the error stays on one INI line. "Disk full" &
            ' vbCrLf & "Retry" is stored as "Disk full  Retry", with two spaces, while the log
            ' line keeps the raw text.
            updateRecords.SetProfileItem(key, "Error", errorMessage.Replace(vbCr, " ").Replace(vbLf, " ").Trim())
            updateRecords.SetProfileItem(key, "Ended", DateTime.Now.ToString("s"))
            WriteLog(key, "Update failed: " & errorMessage)
        End Sub

        Public Sub SetUpdateComplete(ByVal key As String, ByVal newVersion As String)
            updateRecords.SetProfileItem(key, "Status", "Complete")
            updateRecords.SetProfileItem(key, "NewVersion", newVersion)
            updateRecords.SetProfileItem(key, "Ended", DateTime.Now.ToString("s"))
            WriteLog(key, "Update complete: version " & newVersion)
        End Sub

        Private Sub WriteLog(ByVal key As String, ByVal message As String)
            ' Each log line holds the timestamp, a tab, the key, a tab, the message and CRLF, so
            ' the lines of one update can be picked out by key. AppendAllText creates the file if
            ' it is absent.
            IO.File.AppendAllText(logPath, String.Format("{0:yyyy-MM-dd HH:mm:ss}{1}{2}{1}{3}{4}", DateTime.Now, vbTab, key, message, vbCrLf))
        End Sub
    End Class

End Namespace
