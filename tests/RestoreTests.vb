''' <summary>
''' Checks Restore: it asks for confirmation, aborts on No, needs a chosen backup, and on Yes
''' unpacks the zip named in TextBox1 into the game folder.
''' </summary>
Public Class RestoreTests

    <Fact>
    Public Sub AsksForABackupAndCanBeAborted()
        Using host As New Host()
            host.Show()
            host.Replies("Are you sure") = "No"
            host.Click(host.Form.Button2)
            host.Replies("Are you sure") = "Yes"
            host.Click(host.Form.Button2)
            ' Messages keeps every box in order, so this checks that Yes with an empty TextBox1
            ' gives the select-a-backup message instead of restoring.
            Assert.Equal({"Are you sure you wish to restore to earlier backup?", "Restore Aborted.",
                          "Are you sure you wish to restore to earlier backup?", "Please select a backup before trying to restore."}, host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub RestoresABackupIntoMinecraft()
        Using host As New Host()
            Dim saved As String = Path.Combine(host.Root, "saved")
            Directory.CreateDirectory(Path.Combine(saved, "mods"))
            File.WriteAllText(Path.Combine(saved, "mods", "Old.txt"), "old")
            File.WriteAllText(Path.Combine(saved, "options.txt"), "old")
            Dim backup As String = Path.Combine(host.Backups, "backup.zip")
            ' The backup zip holds mods/Old.txt and options.txt at its root.
            Call New ICSharpCode.SharpZipLib.Zip.FastZip().CreateZip(backup, saved, True, "")
            Directory.CreateDirectory(Path.Combine(host.Minecraft, "mods"))
            File.WriteAllText(Path.Combine(host.Minecraft, "mods", "New.txt"), "new")
            host.Show()
            host.Form.TextBox1.Text = backup
            host.Replies("Are you sure") = "Yes"
            host.Click(host.Form.Button2)
            Assert.Equal("Your backup has been restored.", host.Messages.Last())
            ' mods holds only Old.txt, so New.txt was removed rather than merged, while the jar,
            ' which is absent from the backup, still exists.
            Assert.Equal({"Old.txt"}, Directory.GetFiles(Path.Combine(host.Minecraft, "mods")).Select(AddressOf Path.GetFileName))
            Assert.Equal("old", File.ReadAllText(Path.Combine(host.Minecraft, "options.txt")))
            Assert.True(File.Exists(host.Jar))
            ' TextBox1 is cleared after a successful restore.
            Assert.Equal("", host.Form.TextBox1.Text)
        End Using
    End Sub

End Class
