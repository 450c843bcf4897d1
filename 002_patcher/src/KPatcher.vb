Namespace Global.KPatcher

    Public Class KPatcher
        Private Shared patchControlMutex As System.Threading.Mutex

        ''' <summary>
        ''' Waits until no other patcher runs, then holds the patch control mutex for the rest of
        ''' this process.
        ''' </summary>
        Public Sub GetPatchControlMutex()
            If patchControlMutex IsNot Nothing Then Exit Sub
            patchControlMutex = New System.Threading.Mutex(False, "Global\DALNELIOPatchControl")
            Try
                patchControlMutex.WaitOne()
            Catch ex As System.Threading.AbandonedMutexException
                ' The previous patcher ended without releasing it; the mutex is ours now.
            End Try
        End Sub

        ''' <summary>
        ''' Moves a file over one that is in use, replacing it.
        ''' </summary>
        Public Sub MoveFile(ByVal sourceFile As String, ByVal destFile As String)
            If IO.File.Exists(destFile) Then IO.File.Delete(destFile)
            IO.File.Move(sourceFile, destFile)
        End Sub
    End Class

End Namespace
