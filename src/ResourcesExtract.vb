'Writes a resource embedded in the installer out to a file.
Public Class ResourcesExtract

    ''' <summary>
    ''' Copies the named manifest resource of the running assembly into fileName, replacing any file
    ''' already there.
    ''' </summary>
    Public Shared Sub SaveToDisk(ByVal resourceName As String, ByVal fileName As String)
        Using resource As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            ' A missing resource name yields Nothing, so it is reported before any destination
            ' file is created.
            If resource Is Nothing Then
                Throw New System.IO.FileNotFoundException("The installer holds no resource " + resourceName + ".", resourceName)
            End If
            Using file As New System.IO.FileStream(fileName, System.IO.FileMode.Create)
                resource.CopyTo(file)
            End Using
        End Using
    End Sub

End Class
