Imports System.ComponentModel
Imports System.Net
Imports System.Windows

''' <summary>
''' Downloads one file as soon as the window has loaded, reading the source URL from
''' Variablen.myCopyPathA and the target file from Variablen.myCopyPathB, so both must be set before
''' the window is shown. WebClient raises its events on the UI thread, where the percentage drives
''' ProgressDownload. On completion the window closes, with a message box only when the download
''' failed.
''' </summary>
Public Class Window2

    ''' <summary>
    ''' Download starten, sobald das Fenster geladen ist
    ''' </summary>
    Private Sub Window_Loaded() Handles MyBase.Loaded

        Dim myWebClient As New WebClient()
        AddHandler myWebClient.DownloadProgressChanged, AddressOf DownloadProgressChanged
        AddHandler myWebClient.DownloadFileCompleted, AddressOf DownloadFileCompleted
        myWebClient.DownloadFileAsync(New Uri(Variablen.myCopyPathA), Variablen.myCopyPathB)

    End Sub

    Private Sub DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        ProgressDownload.Value = e.ProgressPercentage
    End Sub

    Private Sub DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs)

        If e.Error IsNot Nothing Then
            MessageBox.Show("ERROR: Could not download the song", "LBPMusicPlayer", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If

        Close()

    End Sub

End Class
