<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks start-up: the served version reaches Label4 and the version file, and a missing jar
''' closes the form after one message.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub ShowsAndRecordsTheServedModVersion()
        Using host As New Host()
            host.Show()
            Assert.Equal("FieldViewer 1.3 for Minecraft 1.2.5", host.Form.Label4.Text)
            ' Show waits until Button1 is enabled, so the version file is already written.
            Assert.Equal("1.3", File.ReadAllText(host.ModTemp + ".txt"))
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ClosesWhenMinecraftJarIsMissing()
        Using host As New Host(withJar:=False)
            host.Show(waitForInfo:=False)
            host.WaitFor(Function() host.Form.IsDisposed OrElse Not host.Form.Visible)
            Assert.StartsWith("Minecraft.jar file could not be found!", host.Messages.Single())
        End Using
    End Sub

End Class
