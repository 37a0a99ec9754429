''' <summary>
''' Checks the clear-folder buttons and closing the form during an install, with Host answering the
''' message boxes. ClearsAFolderOnlyAfterYes runs once for each InlineData row, which gives the
''' button name, the start of its question, the folder under host.Minecraft and the last message
''' expected.
''' </summary>
Public Class OptionsTests

    <Theory>
    <InlineData("Button7", "Clear all mods", "mods", "Mods Folder Cleared")>
    <InlineData("Button8", "Clear all config", "config", "Config Folder Cleared")>
    Public Sub ClearsAFolderOnlyAfterYes(ByVal name As String, ByVal question As String, ByVal folder As String, ByVal done As String)
        Using host As New Host()
            Dim file As String = Path.Combine(host.Minecraft, folder, "x.txt")
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, "x")
            host.Show()
            ' Controls.Find with True searches nested controls, so a button on any tab is found by
            ' its name.
            Dim clear As Button = CType(host.Form.Controls.Find(name, True).Single(), Button)
            host.Replies(question) = "No"
            host.Click(clear)
            Assert.True(IO.File.Exists(file))
            host.Replies(question) = "Yes"
            host.Click(clear)
            Assert.Empty(Directory.GetFileSystemEntries(Path.GetDirectoryName(file)))
            Assert.Equal(done, host.Messages.Last())
        End Using
    End Sub

    <Fact>
    Public Sub StaysOpenWhenClosedDuringAnInstall()
        Using host As New Host()
            host.Show()
            host.Replies("Backup Minecraft") = "No"
            ' Holding the same interned string blocks the install thread, so the close happens
            ' while the install is known to be running.
            SyncLock "runner2" 'the lock that Installer takes: the install waits here, under way
                host.Click(host.Form.Button1)
                host.Form.Close()
                host.WaitForMessage("Please wait until installation finishes.")
                Assert.True(host.Form.Visible)
            End SyncLock
            host.WaitForMessage("FieldViewer Mod Installed")
        End Using
    End Sub

End Class
