''' <summary>
''' At startup, unless the base folder ends in Debug\, asks the update checker whether any listed
''' file differs from the server copy; if so, it replaces Updater.exe with a fresh download, starts
''' it with the update URL as its argument and ends this process. Web errors and other errors show a
''' message box, and startup then continues.
''' </summary>
Class Application
    Sub New()
        Dim path As String = AppDomain.CurrentDomain.BaseDirectory
        Dim parentURL As String = "https://updates.example/Updates/LstV/"
        Try
            If path.EndsWith("Debug\") Then Exit Try
            If Updater.Checking.UpdateAvailable(path, parentURL) Then
                If IO.File.Exists(IO.Path.Combine(path, "Updater.exe")) Then IO.File.Delete(IO.Path.Combine(path, "Updater.exe"))
                My.Computer.Network.DownloadFile(parentURL + "Updater.exe", IO.Path.Combine(path, "Updater.exe"))
                Diagnostics.Process.Start(IO.Path.Combine(path, "Updater.exe"), parentURL)
                End
            End If
        Catch ex As Net.WebException
            MsgBox("Fehler beim Überprüfen auf Updates. Ist eine Internetverbindung vorhanden?" + vbNewLine + ex.Message + vbNewLine + ex.StackTrace)
        Catch ex As Exception
            MsgBox("Fehler beim Überprüfen auf Updates. Sind möglicherweise Admin-Rechte erforderlich?" + vbNewLine + ex.Message + vbNewLine + ex.StackTrace)

        End Try
    End Sub
End Class
