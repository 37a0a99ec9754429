'Downloads a file from the web to a file on disk; throws when it can't.
Public Class WebFileDownloader

    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
        Using client As New System.Net.WebClient()
            client.DownloadFile(URL, Location)
        End Using
    End Sub

End Class
