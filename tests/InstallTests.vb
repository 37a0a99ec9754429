''' <summary>
''' Drives Install Mod through Host against the served site and checks what ends up on disk: the
''' jar's file entries, the mod's extra files, the backup zip and the temporary download. Each test
''' builds its own Host, so its folders and any files it serves are undone on Dispose. Install
''' answers the backup question, then waits for the completion message and for the progress bar to
''' hide. The failure tests click Button1 themselves and wait on messages and labels instead.
''' </summary>
Public Class InstallTests

    <Fact>
    Public Sub InstallsWithoutBackup()
        Using host As New Host()
            host.Show()
            host.Install("No")
            ' JarEntries lists only files, sorted ordinally, so META-INF/MANIFEST.MF no longer
            ' appearing shows the install dropped it. ModLoader.class appears only when the mod
            ' info names a prerequisite; compare InstallsWhenTheModInfoNamesNoPrerequisite.
            Assert.Equal({"FieldViewer.class", "Minecraft.class", "ModLoader.class", "a.class", "fieldviewer/Overlay.class"}, host.JarEntries())
            Assert.True(File.Exists(Path.Combine(host.Minecraft, "mods", "FieldViewerMaps.txt")))
            Assert.True(File.Exists(Path.Combine(host.Minecraft, "resources", "fieldviewer", "grid.txt")))
            Assert.True(File.Exists(Path.Combine(host.Minecraft, "fieldviewer.txt")))
            ' With the answer No, the temp folder under bin/backups exists but stays empty, and no
            ' zip is written to the backup folder.
            Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(host.Minecraft, "bin", "backups", "temp")))
            Assert.Empty(Directory.GetFiles(host.Backups))
            'The working directory had no ICSharpCode.SharpZipLib.dll: Install Mod wrote the one the installer carries.
            Assert.Equal(File.ReadAllBytes(GetType(ICSharpCode.SharpZipLib.Zip.FastZip).Assembly.Location), File.ReadAllBytes(Path.Combine(host.WorkDir, "ICSharpCode.SharpZipLib.dll")))
        End Using
    End Sub

    <Fact>
    Public Sub BacksUpMinecraftBeforeInstalling()
        Using host As New Host()
            Dim jarBefore As Byte() = File.ReadAllBytes(host.Jar)
            host.Show()
            host.Install("Yes")
            Dim backup As String = Directory.GetFiles(host.Backups).Single()
            ' The name is two digits, two digits and four digits joined by dashes, then '@' and
            ' three or four digits, so a time without a leading zero still matches.
            Assert.Matches("^\d\d-\d\d-\d{4}@\d{3,4} \(Before Installing FieldViewer\)\.zip$", Path.GetFileName(backup))
            ' The backup holds the jar as it was before the install, compared byte for byte with
            ' jarBefore.
            Using zip As New ICSharpCode.SharpZipLib.Zip.ZipFile(backup), jar As New MemoryStream()
                zip.GetInputStream(zip.GetEntry("bin/minecraft.jar")).CopyTo(jar)
                Assert.Equal(jarBefore, jar.ToArray())
            End Using
            Assert.Contains("FieldViewer.class", host.JarEntries())
        End Using
    End Sub

    <Fact>
    Public Sub ReportsABackupThatFailsAndInstallsNothing()
        Using host As New Host()
            Directory.Delete(host.Backups) 'the backup's zip cannot be written
            host.Show()
            host.Replies("Backup Minecraft") = "Yes"
            host.Click(host.Form.Button1)
            ' The backup failure arrives as the third message box, and Label2 must also be hidden
            ' again before the jar is read.
            host.WaitFor(Function() host.Messages.Count = 3 AndAlso Not host.Form.Label2.Visible)
            Assert.Contains("Minecraft_Backup", host.Messages.Last())
            ' The jar keeps its original entries, manifest included, so nothing was installed
            ' after the failed backup.
            Assert.Equal({"META-INF/MANIFEST.MF", "Minecraft.class", "a.class"}, host.JarEntries())
            ' Closing works here because the failed run has already ended; compare
            ' StaysOpenWhenClosedDuringAnInstall.
            host.Form.Close()
            Assert.True(host.Form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub InstallsWhenTheModInfoNamesNoPrerequisite()
        Using host As New Host()
            ' Mod info with only three fields names no prerequisite, so ModLoader.class is absent
            ' and the mod_prerequisites folder is never created.
            host.Serve("FieldViewer1.2.5.txt", "v1 https://downloads.example/ 1.3")
            host.Show()
            host.Install("No")
            Assert.Equal({"FieldViewer.class", "Minecraft.class", "a.class", "fieldviewer/Overlay.class"}, host.JarEntries())
            Assert.False(Directory.Exists(Path.Combine(host.AppData, "brivanor", "mod_prerequisites")))
        End Using
    End Sub

    <Fact>
    Public Sub CleansUpWhenTheModCannotBeDownloaded()
        Using host As New Host()
            ' Deleting the served zip makes the download fail with a 404, whose message the test
            ' waits for.
            host.Serve("FieldViewer1.2.5.zip", Nothing)
            host.Show()
            host.Replies("Backup Minecraft") = "No"
            host.Click(host.Form.Button1)
            host.WaitFor(Function() host.Messages.Any(Function(m) m.Contains("404")))
            host.WaitFor(Function() Not host.Form.ProgressBar1.Visible AndAlso Not host.Form.Label2.Visible)
            ' After the failure, the package, its version file and the prerequisite zip are all
            ' removed, and the jar is untouched.
            Assert.False(File.Exists(host.ModTemp))
            Assert.False(File.Exists(host.ModTemp + ".txt"))
            Assert.False(File.Exists(Path.Combine(host.AppData, "brivanor", "mod_prerequisites", "ModLoader.zip")))
            Assert.Equal({"META-INF/MANIFEST.MF", "Minecraft.class", "a.class"}, host.JarEntries())
        End Using
    End Sub

End Class
