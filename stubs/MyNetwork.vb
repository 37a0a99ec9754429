'Stand-in for one member of Visual Basic's run-time library, compiled into the installer: Mono's
'My.Computer.Network.DownloadFile fails when showUI is True and does not create the destination folder.
'This one downloads for real, creates the folder, honours overwrite and the connection timeout, and shows no dialog.
Namespace My
    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property Network As New MyNetwork
    End Class

    Friend Class MyNetwork
        Public Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, ByVal userName As String, ByVal password As String,
                                ByVal showUI As Boolean, ByVal connectionTimeout As Integer, ByVal overwrite As Boolean)
            Dim fileName As String = destinationFileName.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
            If Not overwrite AndAlso System.IO.File.Exists(fileName) Then
                Throw New System.IO.IOException("The file '" + fileName + "' already exists.")
            End If
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(address)
            request.Timeout = connectionTimeout
            Using response As System.Net.WebResponse = request.GetResponse()
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(fileName))
                Using body As System.IO.Stream = response.GetResponseStream(), file As New System.IO.FileStream(fileName, System.IO.FileMode.Create)
                    body.CopyTo(file)
                End Using
            End Using
        End Sub
    End Class
End Namespace
