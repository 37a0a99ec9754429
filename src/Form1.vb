Imports System.ComponentModel
Imports System.Net
Imports System.IO
Public Class Form1

    'Declare the file locations.
    Dim appdata As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) 'dont need to change this one.
    ''' <summary>
    ''' Path of the live game archive. Form1_Load refuses to continue without it, Installer unpacks
    ''' it into savePath, and at the end Installer overwrites it with the rebuilt copy from
    ''' jarNewPath.
    ''' </summary>
    Dim jarPath As String = appdata + "\.minecraft\bin\minecraft.jar"
    ''' <summary>
    ''' Working folder that holds the unpacked game archive. The mod's class files are merged into
    ''' it, it is zipped back into jarNewPath, and then it is deleted, both by Installer and by
    ''' tempclear.
    ''' </summary>
    Dim savePath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_jar\"
    ''' <summary>
    ''' Rebuilt archive. Installer copies it over jarPath and then deletes it, and tempclear removes
    ''' a leftover copy from an earlier run.
    ''' </summary>
    Dim jarNewPath As String = appdata + "\.minecraft\bin\backups\temp\minecraft.jar"
    ''' <summary>
    ''' The unpacked archive's META-INF folder. Installer deletes it before repacking so that the
    ''' rebuilt archive carries no signature entries for the class files it has changed.
    ''' </summary>
    Dim Metainf As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_jar\META-INF"
    ''' <summary>
    ''' Folder into which both the prerequisite zip and the mod zip are extracted. Its four
    ''' subfolders below are each merged into a different destination.
    ''' </summary>
    Dim modPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\"
    ''' <summary>
    ''' Files under the class subfolder are copied into class1Path, which is the unpacked archive,
    ''' so they end up inside the rebuilt game archive.
    ''' </summary>
    Dim classPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\class\"
    ''' <summary>
    ''' Files under the mods subfolder are copied into mods1Path.
    ''' </summary>
    Dim modsPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\mods\"
    ''' <summary>
    ''' Files under the resources subfolder are copied into res1Path.
    ''' </summary>
    Dim resPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\resources\"
    ''' <summary>
    ''' Files under the minecraft subfolder are copied straight into the root of the game data
    ''' folder, minecraft1Path.
    ''' </summary>
    Dim minecraftPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\minecraft\"
    ''' <summary>
    ''' Holds the same string as savePath, so class files copied here land in the unpacked archive
    ''' before it is zipped again.
    ''' </summary>
    Dim class1Path As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_jar\"
    Dim res1Path As String = appdata + "\.minecraft\resources\"
    Dim mods1Path As String = appdata + "\.minecraft\mods\"
    ''' <summary>
    ''' Root of the game data folder. backup zips all of it, Button2 extracts a backup over it, and
    ''' Button5 opens it.
    ''' </summary>
    Dim minecraft1Path As String = appdata + "\.minecraft\"
    Dim configPath As String = appdata + "\.minecraft\config\"
    ''' <summary>
    ''' Used only by the backup tab's label and the Label5 click. backup and Button4 write the same
    ''' folder as a literal path that has a trailing backslash.
    ''' </summary>
    Dim minecraftBackup As String = "C:\Minecraft_Backup"
    ''' <summary>
    ''' Set to True when a backup or install starts, and set back to False when it finishes or
    ''' fails. FormClosing reads it to decide whether to hold the window open. It is written from
    ''' both the UI thread and worker threads without a lock.
    ''' </summary>
    Dim threadwork As Boolean
    ''' <summary>
    ''' Whitespace-split fields of the downloaded info text. Index 0 is the installer version
    ''' compared with version, 1 is the update page, 2 is the mod version, and an optional 3 is the
    ''' prerequisite file name.
    ''' </summary>
    Dim versionInfoFields() As String
    ''' <summary>
    ''' Filled in by BackgroundWorker1_ProgressChanged and polled by Timer1_Tick. It stays Nothing
    ''' while the info download has not succeeded.
    ''' </summary>
    Dim version_info As String
    ''' <summary>
    ''' Mod version read back from the marker file modtemp + ".txt", which is the version the cached
    ''' zip belongs to.
    ''' </summary>
    Dim modVersion_Installed As String
    Dim modVersion_new As String
    Dim webpage As String = "http://forum.minecraftuser.jp/viewtopic.php?f=13&t=4959"
    Dim modIs As String = "FieldViewer" 'the name of the mods package.
    Dim aboutdownload As String = "https://downloads.example/FieldViewer1.2.5.txt" ''has mod info as updater info.
    Dim mod_download As String = "https://downloads.example/FieldViewer1.2.5.zip" 'the mod file.
    ''' <summary>
    ''' Cached copy of the mod zip, reused by Installer across runs. The sibling file modtemp +
    ''' ".txt" records the mod version of that cache, and Timer1_Tick deletes the cache when the
    ''' version changes.
    ''' </summary>
    Dim modtemp As String = appdata + "\brivanor\mod_temp\FieldViewer1.2.5.zip"
    ''' <summary>
    ''' Installer version. When it differs from field 0 of the info text, Timer1_Tick offers the
    ''' update page.
    ''' </summary>
    Dim version As String = "v1"
    Dim msgboxname As String = modIs + " Mod Installed"
    Dim minecraftversion As String = " for Minecraft 1.2.5"
    Dim backupname As String = "Before Installing " + modIs

    'leave next pre requisites part out of edit. just change url and file name at the bottom
    Dim forgetouse As String = appdata + "\brivanor\mod_prerequisites\"
    ''' <summary>
    ''' Stays Nothing unless the info text has a fourth field that passes IsPlainFileName. It is
    ''' appended to forgetouse to form the local path and to forgetodownload to form the download
    ''' address. While it is Nothing, the combined local path names the folder itself, which
    ''' FileExists does not report as a file.
    ''' </summary>
    Dim forgeversion As String
    Dim forgetodownload As String = "https://prereq.example/"

#Region "exit"
    ''' <summary>
    ''' While threadwork is True, choosing OK cancels the close and the work carries on. Choosing
    ''' Cancel clears the flag and calls Close again, which re-enters this handler with the flag off
    ''' so the close goes through. Clearing the flag does not stop a running backup or install
    ''' thread.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing 'handles closing
        If threadwork = True Then 'checks for work in progress
            Dim result As MsgBoxResult = MsgBox("Please wait until installation finishes.", MsgBoxStyle.OkCancel) 'ok cancel messagebox
            If result = MsgBoxResult.Cancel Then 'checks message
                threadwork = False
                Me.Close()
            ElseIf result = MsgBoxResult.Ok Then 'checks message
                e.Cancel = True
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Runs three independent steps: the archive check, the background fetch of the info text, and
    ''' a thread that clears temporary leftovers.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If Not My.Computer.FileSystem.FileExists(jarPath) Then 'Check file does not exist
            'If file does not exist display following message.
            MsgBox("Minecraft.jar file could not be found! Please run minecraft, log in and then use the installer.")
            Me.Close()
        End If

        ' The fetch runs off the UI thread. Its result comes back through ProgressChanged, which
        ' enables Timer1, and Timer1_Tick parses it and enables Button1.
        If BackgroundWorker1.IsBusy <> True Then
            ' Start the asynchronous operation.
            BackgroundWorker1.RunWorkerAsync()
        End If

        ' tempclear removes savePath, modPath and jarNewPath left by an interrupted run, so the
        ' next extraction starts from folders that do not yet exist.
        Dim clearThread As New Threading.Thread(AddressOf tempclear)
        clearThread.Start()
    End Sub

    'Pre req start - mod authour if you just want to extract put all this in there
    Dim WithEvents _Downloader As WebFileDownloader
    ''' <summary>
    ''' When the zip library is missing from the current directory, downloads it there and restarts
    ''' the application so the installer begins again with the library present. Any failure is shown
    ''' as a message that tells the user how to fetch the file by hand.
    ''' </summary>
    Public Sub SharpDownloadCheck()
        Try
            ' The empty Then branch means a library already present needs no action.
            If My.Computer.FileSystem.FileExists(System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") Then
            Else
                _Downloader = New WebFileDownloader()
                _Downloader.DownloadFileWithProgress("https://prereq.example/ICSharpCode.SharpZipLib.dll", System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll")
                Application.Restart()
            End If
        Catch ex As Exception
            MsgBox("Installer cannot download file for resource extracting. Please either restart the installer and try again or run the installer as administrator" +
                   " or download the file manually and place it next to the installer." + vbNewLine + " To download manually open this link in web browser " +
                   "https://prereq.example/ICSharpCode.SharpZipLib.dll")
        End Try
    End Sub
    'Pre req end - end of mod authour area


    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' First asks ResourcesExtract.SaveToDisk to write the library next to the executable. Any
        ' exception falls back to SharpDownloadCheck. InstallMod runs afterwards in either case.
        Try
            'extract the pre req sharpziplib - from here down is so everything can be extracted if needed.
            If My.Computer.FileSystem.FileExists(System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") Then
            Else
                ResourcesExtract.SaveToDisk("ICSharpCode.SharpZipLib.dll", System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll")
                Me.Refresh()
            End If
        Catch ex As Exception
            SharpDownloadCheck() 'if the file cant be extracted then mod author will provide a file to download.
        End Try

        '****** Start mod install
        InstallMod()
    End Sub

    ''' <summary>
    ''' On Yes, the backup runs on its own thread and calls callInstaller only when it completes, so
    ''' a failed backup never leads to an install. On No, the install starts at once.
    ''' </summary>
    Private Sub InstallMod()

        Try

            ' A YesNo box returns only Yes or No, so one of the two branches always runs.
            Dim msg As MsgBoxResult = MsgBox("Backup Minecraft before installing?", MsgBoxStyle.YesNo)
            If msg = MsgBoxResult.Yes Then
                Label2.Visible = True
                Label2.Text = "Backing Up Minecraft.." 'Status

                threadwork = True
                Dim backupThread As New Threading.Thread(AddressOf backup) 'creates another thread
                backupThread.Start()

            ElseIf msg = MsgBoxResult.No Then
                Label2.Visible = True
                Label2.Text = "Installing Mod.." 'Status
                callInstaller()
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Touches ProgressBar1, so it must run on the UI thread; backup reaches it through Invoke for
    ''' that reason. The install itself then runs on a new thread.
    ''' </summary>
    Sub callInstaller()
        Try
            threadwork = True 'work has begined
            ProgressBar1.Visible = True 'show the progress bar

            Dim installThread As New Threading.Thread(AddressOf Installer) 'creates another thread
            installThread.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. It deletes screenshot .tga files and then zips the whole game data
    ''' folder into a timestamped file under the backup folder. SyncLock on a string literal uses
    ''' the interned string as the lock, which serialises any code that locks the same literal.
    ''' </summary>
    Public Sub backup()
        SyncLock "runner" 'lock
            Try
                ' A message box shown from this thread blocks it until dismissed, so compression
                ' starts only after the user clicks OK.
                MsgBox("Depending on how many world saves you have and how big they are the backup might take a while. Please be Patient!")

                If Not Directory.Exists("C:\Minecraft_Backup\") Then
                    Directory.CreateDirectory("C:\Minecraft_Backup\")
                End If

                ' Label2 belongs to the UI thread, so every update from here goes through Invoke.
                Me.Invoke(New MethodInvoker(Sub()
                                                Label2.Text = "packing backup files"
                                            End Sub))

                Dim dt As String = Format(Now, "dd-MM-yyyy") 'date
                ' The format "Hmm" gives the hour without a leading zero, so 9:07 gives "907" and
                ' 21:07 gives "2107". The resulting name reads like "...@907 (Before Installing
                ' FieldViewer).zip".
                Dim tm As String = Format(Now, "Hmm") 'time
                Dim filename As String = dt + "@" + tm 'time stamp

                'delete tga files
                Me.Invoke(New MethodInvoker(Sub()
                                                Label2.Text = "removing tga files"
                                            End Sub))
                ' Dir returns the first matching name, or an empty result when there is none. Kill
                ' with a wildcard raises an error when nothing matches, which is why it is only
                ' called after Dir finds a match.
                If Dir(appdata + "\.minecraft\screenshots\*.tga") <> "" Then
                    Kill(appdata + "\.minecraft\screenshots\*.tga")
                End If

                'Backup file with full path
                Dim filepath As String = "C:\Minecraft_Backup\" & filename & " (" & backupname & ").zip" 'has to be zip. zipping works as it compresses the backup.

                Me.Invoke(New MethodInvoker(Sub()
                                                Label2.Text = "compressing backup files"
                                            End Sub))
                Dim backup_File As ICSharpCode.SharpZipLib.Zip.FastZip
                backup_File = New ICSharpCode.SharpZipLib.Zip.FastZip
                ' Recursion is on, so every subfolder of the game data folder, such as the saves,
                ' goes into the zip.
                backup_File.CreateZip(filepath, minecraft1Path, True, "")

                MsgBox("A backup of your Minecraft has been created." + vbNewLine + vbNewLine + "It can be found by going to C:\Minecraft_Backup")
                ' Starting the install only here, and on the UI thread, makes the backup always
                ' finish before the archive is changed.
                Me.Invoke(New MethodInvoker(Sub()
                                                callInstaller()
                                            End Sub))
            Catch ex As Exception
                ' Clears the flag and hides the status label, and does not start the install. The
                ' inner Catch swallows any error raised by Invoke or MsgBox while the failure is
                ' being reported.
                Try
                    threadwork = False
                    Me.Invoke(New MethodInvoker(Sub()
                                                    Label2.Visible = False
                                                End Sub))
                    MsgBox(ex.Message)
                Catch exx As Exception

                End Try
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. It downloads anything not yet cached, unpacks the game archive,
    ''' removes META-INF, and unpacks the prerequisite zip and then the mod zip. It then merges the
    ''' four mod subfolders into their destinations, rezips and replaces the archive, and deletes
    ''' every temporary item. The progress values are fixed steps that have no link to file sizes.
    ''' </summary>
    Public Sub Installer()
        ' Uses a different literal from backup's lock, so backup and install do not exclude each
        ' other through locking. Their order comes only from backup calling callInstaller at its
        ' end.
        SyncLock "runner2" 'lock
            Try

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 2
                                                Label2.Text = "clearing check"
                                            End Sub)) 'This is Invokes your form thread and updates it.

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 6
                                                Label2.Text = "loading package"
                                            End Sub)) 'This is Invokes your form thread and updates it.

                ' Holds a value only when Timer1_Tick accepted a fourth info field, so without one
                ' no prerequisite is fetched.
                If forgeversion <> Nothing Then
                    If Not My.Computer.FileSystem.DirectoryExists(forgetouse) Then
                        My.Computer.FileSystem.CreateDirectory(forgetouse)
                    End If
                    ' A prerequisite file already present is reused. Button6 and the failure path
                    ' below delete it to force a new download.
                    If Not My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then
                        _Downloader = New WebFileDownloader()
                        _Downloader.DownloadFileWithProgress(forgetodownload & forgeversion, forgetouse & forgeversion)
                    End If
                End If


                If Not My.Computer.FileSystem.FileExists(modtemp) Then
                    ' The arguments mean: no credentials, show the progress dialog, a 2000 ms
                    ' connection timeout, and overwrite. The download runs only when no cache
                    ' exists, and Timer1_Tick deletes the cache when the version changes or the
                    ' file is 120 bytes or less.
                    My.Computer.Network.DownloadFile(mod_download, modtemp, Nothing, Nothing, True, 2000, True)
                End If

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 10
                                                Label2.Text = "extracting resources"
                                            End Sub)) 'This is Invokes your form thread and updates it.


                Dim extractfile As ICSharpCode.SharpZipLib.Zip.FastZip
                If My.Computer.FileSystem.FileExists(jarPath) Then
                    extractfile = New ICSharpCode.SharpZipLib.Zip.FastZip
                    ' ExtractZip creates savePath as needed. After the archive and the mod zips
                    ' are in place, the whole pipeline works only on the temporary folders until
                    ' the copy back over jarPath.
                    extractfile.ExtractZip(jarPath, savePath, "")
                Else
                    ' Returns with no message and no UI reset when the archive has disappeared
                    ' since Form1_Load checked it.
                    Return 'Stop
                End If

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 15
                                                Label2.Text = "check META-INF"
                                            End Sub)) 'This is Invokes your form thread and updates it.

                If My.Computer.FileSystem.DirectoryExists(Metainf) Then
                    ' Deleted before repacking so that no META-INF entries go into jarNewPath.
                    My.Computer.FileSystem.DeleteDirectory(Metainf, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 22
                                                Label2.Text = "adding resources"
                                            End Sub)) 'This is Invokes your form thread and updates it.

                'extract mod to temp mod location - from here down is so everything can be extracted if needed.
                If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then
                    ' The prerequisite is extracted before the mod into the same folder. Where
                    ' both contain the same path, the mod's copy is written last.
                    Dim extractfile4 As ICSharpCode.SharpZipLib.Zip.FastZip
                    extractfile4 = New ICSharpCode.SharpZipLib.Zip.FastZip
                    extractfile4.ExtractZip(forgetouse & forgeversion, modPath, "")
                End If
                If My.Computer.FileSystem.FileExists(modtemp) Then
                    Dim extractfile2 As ICSharpCode.SharpZipLib.Zip.FastZip
                    extractfile2 = New ICSharpCode.SharpZipLib.Zip.FastZip
                    extractfile2.ExtractZip(modtemp, modPath, "")
                End If

                ' Only top-level entries are listed. Files are copied with overwrite, and
                ' subfolders go through CopyDirectory with overwrite, which merges them into any
                ' existing folder of the same name instead of replacing it.
                If My.Computer.FileSystem.DirectoryExists(classPath) Then
                    Dim dir As DirectoryInfo
                    dir = New DirectoryInfo(classPath)
                    For Each entry In dir.GetFileSystemInfos()
                        Dim destFile As String = Path.Combine(class1Path, entry.Name)
                        If TypeOf entry Is FileInfo Then
                            File.Copy(entry.FullName, destFile, True) ' Copy file.
                        Else
                            My.Computer.FileSystem.CopyDirectory(entry.FullName, destFile, True) ' Copy directory.
                        End If
                    Next
                End If

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 29
                                                Label2.Text = "adding class files"
                                            End Sub)) 'This is Invokes your form thread and updates it.

                ' Makes sure the destination exists before any copying. The copy loop below needs
                ' it only when the mod contains a mods subfolder.
                If Not My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    My.Computer.FileSystem.CreateDirectory(mods1Path) 'creates mods folder in .minecraft if does not exist.
                End If
                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 33
                                            End Sub))

                'add mods to minecraft mods folder
                If My.Computer.FileSystem.DirectoryExists(modsPath) Then
                    ' Same top-level merge as for class files, here into the user's mods folder,
                    ' so existing mods with other names are left in place.
                    Dim dir As DirectoryInfo
                    dir = New DirectoryInfo(modsPath)
                    For Each entry In dir.GetFileSystemInfos()
                        Dim destFile As String = Path.Combine(mods1Path, entry.Name)
                        If TypeOf entry Is FileInfo Then
                            File.Copy(entry.FullName, destFile, True) ' Copy file.
                        Else
                            My.Computer.FileSystem.CopyDirectory(entry.FullName, destFile, True) ' Copy directory.
                        End If
                    Next
                End If

                'add resources to minecraft resources folder
                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 37
                                                Label2.Text = "adding resources"
                                            End Sub))
                ' Merges into the game's resources folder. Existing files with the same names are
                ' overwritten.
                If My.Computer.FileSystem.DirectoryExists(resPath) Then
                    Dim resdir As DirectoryInfo
                    resdir = New DirectoryInfo(resPath)
                    Me.Invoke(New MethodInvoker(Sub()
                                                    ProgressBar1.Value = 39
                                                End Sub))
                    For Each entry In resdir.GetFileSystemInfos()
                        Dim destFile As String = Path.Combine(res1Path, entry.Name)
                        If TypeOf entry Is FileInfo Then
                            File.Copy(entry.FullName, destFile, True) ' Copy file.
                        Else
                            My.Computer.FileSystem.CopyDirectory(entry.FullName, destFile, True) ' Copy directory.
                        End If
                    Next
                End If

                'add resources to minecraft minecraft folder
                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 45
                                                Label2.Text = "doing more stuff"
                                            End Sub))
                ' Merges into the root of the game data folder, so the mod can drop files anywhere
                ' under it.
                If My.Computer.FileSystem.DirectoryExists(minecraftPath) Then
                    Dim mindir As DirectoryInfo
                    mindir = New DirectoryInfo(minecraftPath)
                    Me.Invoke(New MethodInvoker(Sub()
                                                    ProgressBar1.Value = 50
                                                End Sub))
                    For Each entry In mindir.GetFileSystemInfos()
                        Dim destFile As String = Path.Combine(minecraft1Path, entry.Name)
                        If TypeOf entry Is FileInfo Then
                            File.Copy(entry.FullName, destFile, True) ' Copy file.
                        Else
                            My.Computer.FileSystem.CopyDirectory(entry.FullName, destFile, True) ' Copy directory.
                        End If
                    Next
                End If

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 56
                                                Label2.Text = "adding resources.."
                                            End Sub))
                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 60
                                            End Sub))
                Dim tempfile As ICSharpCode.SharpZipLib.Zip.FastZip
                tempfile = New ICSharpCode.SharpZipLib.Zip.FastZip
                ' Zips the unpacked archive, now with its merged classes and without META-INF,
                ' back into a single file. Recursion keeps the package folder structure.
                tempfile.CreateZip(jarNewPath, savePath, True, "")

                'end of extraction
                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 69
                                                Label2.Text = "finishing.."
                                            End Sub))
                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 72
                                            End Sub))

                ' The only step that writes the live game archive. A failure after this point
                ' leaves the new archive in place even though the error path runs.
                My.Computer.FileSystem.CopyFile(jarNewPath, jarPath, True)

                'remove temp
                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 78
                                                Label2.Text = "almost done.."
                                            End Sub))
                ' From here on, only temporary items are removed, in the same order tempclear
                ' uses.
                My.Computer.FileSystem.DeleteDirectory(savePath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 89
                                                Label2.Text = "removing temp files"
                                            End Sub))
                My.Computer.FileSystem.DeleteDirectory(modPath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 94
                                            End Sub))
                My.Computer.FileSystem.DeleteFile(jarNewPath)

                Me.Invoke(New MethodInvoker(Sub()
                                                ProgressBar1.Value = 100
                                                Label2.Text = "installed"
                                            End Sub))

                ' Shown from the worker thread. threadwork is cleared only after the user
                ' dismisses it, so trying to close the window before then still prompts.
                MsgBox(msgboxname)
                Me.Invoke(New MethodInvoker(Sub()
                                                Label2.Text = " "
                                                ProgressBar1.Visible = False
                                                Label2.Visible = False
                                                threadwork = False
                                            End Sub))
            Catch ex As Exception
                ' Clears the flag and hides the progress UI. It deletes the cached mod zip, the
                ' prerequisite and the version marker so the next run downloads fresh copies,
                ' re-checks the library, and starts tempclear to remove partly built folders. The
                ' inner Catch swallows errors raised during this cleanup.
                Try
                    threadwork = False
                    Me.Invoke(New MethodInvoker(Sub()
                                                    ProgressBar1.Visible = False
                                                    Label2.Visible = False
                                                End Sub))

                    'clean up the downloads in case of error
                    If My.Computer.FileSystem.FileExists(modtemp) Then
                        My.Computer.FileSystem.DeleteFile(modtemp)
                    End If
                    If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then
                        My.Computer.FileSystem.DeleteFile(forgetouse & forgeversion)
                    End If
                    ' Without the marker, the next Timer1_Tick writes a new one from the fetched
                    ' version instead of comparing against it.
                    If My.Computer.FileSystem.FileExists(modtemp + ".txt") Then
                        My.Computer.FileSystem.DeleteFile(modtemp + ".txt")
                    End If
                    ' When the library is missing, this downloads it and restarts the application
                    ' before the error message below is reached.
                    SharpDownloadCheck()
                    Dim clearThread As New Threading.Thread(AddressOf tempclear)
                    clearThread.Start()
                    MsgBox(ex.Message)
                Catch exx As Exception

                End Try
            End Try
        End SyncLock
    End Sub

    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click
        ' Passes the forum address to the shell, which opens it in the default browser.
        System.Diagnostics.Process.Start(webpage)
    End Sub

    ''' <summary>
    ''' Each deletion is guarded by an existence check, so it is harmless when nothing is left over.
    ''' It runs on its own thread both at load and after a failed install.
    ''' </summary>
    Private Sub tempclear()
        If My.Computer.FileSystem.DirectoryExists(savePath) Then
            My.Computer.FileSystem.DeleteDirectory(savePath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        If My.Computer.FileSystem.DirectoryExists(modPath) Then
            My.Computer.FileSystem.DeleteDirectory(modPath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        If My.Computer.FileSystem.FileExists(jarNewPath) Then
            My.Computer.FileSystem.DeleteFile(jarNewPath)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. After confirmation and a selected file, it empties the mods folder
    ''' and extracts the chosen zip over the game data folder. Files that are not in the zip are
    ''' left as they are, except for the mods, which are removed first.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Try
            Dim FilePath As String = ""

            Dim result As MsgBoxResult = MsgBox("Are you sure you wish to restore to earlier backup?", MsgBoxStyle.YesNo)

            If result = MsgBoxResult.Yes Then
                If TextBox1.Text = "" Then
                    MsgBox("Please select a backup before trying to restore.")
                    Exit Sub
                End If

                'Extract it to .minecraft folder
                If My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    ' Emptying and recreating the folder keeps mods added after the backup from
                    ' surviving the restore. The clearing happens only when the folder already
                    ' exists.
                    My.Computer.FileSystem.DeleteDirectory(mods1Path, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents) 'Clean minecraft mods folder before restoring back up
                    My.Computer.FileSystem.CreateDirectory(mods1Path) 'creates mods folder in .minecraft if does not exist.
                End If

                Label3.Text = "Please Wait... Restoring"
                ' Refresh paints the waiting text before the extraction below blocks the UI
                ' thread.
                Label3.Refresh()
                Label3.Text = "Please Wait... Restoring"

                ' Find the selected file
                FilePath = TextBox1.Text

                'Extract it to .minecraft folder - has to be zip. unzipping works as it an zip it back up.
                Dim extractfile As ICSharpCode.SharpZipLib.Zip.FastZip
                extractfile = New ICSharpCode.SharpZipLib.Zip.FastZip
                ' Existing files with the same paths are overwritten by the backup's copies. The
                ' window does not respond until extraction ends.
                extractfile.ExtractZip(FilePath, minecraft1Path, "")

                Beep()
                MsgBox("Your backup has been restored.")
                TextBox1.Text = "" 'reset the textbox back to blank
                Label3.Text = "" 'reset please wait label back to blank

            ElseIf result = MsgBoxResult.No Then
                MsgBox("Restore Aborted.")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub TabPage2_Enter(sender As System.Object, e As System.EventArgs) Handles TabPage2.Enter
        'I want to check to see if Backup folder exists
        If My.Computer.FileSystem.DirectoryExists(minecraftBackup) Then
            ' When the folder does not exist, the label keeps whatever text it already had.
            Label5.Text = minecraftBackup
        End If
    End Sub

    Private Sub Label5_Click(sender As System.Object, e As System.EventArgs) Handles Label5.Click
        'I want to check to see if Backup folder exists
        If My.Computer.FileSystem.DirectoryExists(minecraftBackup) Then
            ' Opens the folder in the shell only when it exists, so a click before any backup does
            ' nothing.
            System.Diagnostics.Process.Start(minecraftBackup)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the BackgroundWorker's thread and fetches the info text. ReportProgress carries the
    ''' text as UserState to ProgressChanged on the UI thread. ReportProgress raises
    ''' InvalidOperationException when WorkerReportsProgress is off, which would send control to the
    ''' Catch path.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Dim aboutdata As String
            Dim client = New WebClient()
            aboutdata = client.DownloadString(aboutdownload)
            'Set the report progress.
            BackgroundWorker1.ReportProgress(100, aboutdata)
            ' Only records a cancellation request; the work is already finished at this point.
            BackgroundWorker1.CancelAsync()
        Catch ex As Exception
            'Message the user.
            Timer1.Enabled = False 'Disable the file changed event handler now.
            Me.Invoke(New MethodInvoker(Sub()
                                            Label4.Text = modIs + " " + minecraftversion
                                        End Sub))
            ' Offline fallback. A cached mod zip of 2 bytes or more enables Install, so Installer
            ' runs from the cache. With no cache, the connection error is shown and Button1 keeps
            ' its current state.
            If My.Computer.FileSystem.FileExists(modtemp) Then
                Dim filesize As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(modtemp)
                If filesize.Length >= 2 Then
                    Me.Invoke(New MethodInvoker(Sub()
                                                    Button1.Enabled = True 'enable because if we have no datatemp file then we have no info. so just let it proceed to install - will handle downloads.
                                                End Sub))
                End If
            Else
                Me.Invoke(New MethodInvoker(Sub()
                                                Label2.Visible = True
                                                Label2.Text = "can't connect to download site"
                                            End Sub))
            End If

            BackgroundWorker1.CancelAsync()
        End Try
    End Sub

    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        ' Stores the text and enables Timer1, which parses it on the next tick.
        version_info = e.UserState.ToString.Trim()
        Timer1.Enabled = True 'handles the file changed event for the installer data receive.
    End Sub

    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        'select file to restore.
        Dim open As OpenFileDialog = New OpenFileDialog
        ' Starts in the folder backup writes to, and shows only zip files because backups are
        ' created as zips.
        open.InitialDirectory = "C:\Minecraft_Backup\"
        open.Filter = "Zip Files|*.zip" 'has to be zip. These are the only ones I chaeck for incase people downloaded the mod that has restore options.
        open.FilterIndex = 1
        open.RestoreDirectory = True

        If open.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBox1.Text = open.FileName
        End If

    End Sub

    ''' <summary>
    ''' Does nothing until version_info has arrived, then turns itself off so it parses only once.
    ''' Example: the text "v1 page 1.3" splits into three fields, giving mod version "1.3" and no
    ''' prerequisite, and because "v1" equals version no update prompt appears.
    ''' </summary>
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        Try
            If Not version_info = Nothing Then
                Timer1.Enabled = False 'disable the file changed event handler for the info as we already got it.
                ' A Nothing separator array splits on any whitespace, and RemoveEmptyEntries
                ' merges runs of spaces and line breaks. With fewer than three fields, index 2
                ' throws and the empty Catch ends the tick. The timer is already off, so Button1
                ' is never enabled this way.
                versionInfoFields = version_info.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
                modVersion_new = versionInfoFields(2).Trim 'mod version on metadata file
                If versionInfoFields.Count > 3 Then
                    Dim forgeName As String = versionInfoFields(3).Trim
                    ' The name is joined to both the local folder and the download address, so
                    ' only a bare file name is accepted.
                    If IsPlainFileName(forgeName) Then
                        forgeversion = forgeName
                    End If
                End If
                Label4.Text = modIs + " " + modVersion_new + minecraftversion
                If My.Computer.FileSystem.FileExists(modtemp) Then
                    ' A cached zip of 120 bytes or less is deleted so Installer downloads it
                    ' again.
                    If My.Computer.FileSystem.GetFileInfo(modtemp).Length <= 120 Then
                        My.Computer.FileSystem.DeleteFile(modtemp)
                    End If
                End If
                Button1.Enabled = True 'enable because we got our info. so just let it proceed to install - will handle downloads.
                ' CreateDirectory does nothing when the folder already exists, so the marker write
                ' below always has a target folder.
                My.Computer.FileSystem.CreateDirectory(appdata + "\brivanor\mod_temp\")
                ' On the first run the marker is written. Later runs compare it with the fetched
                ' version, and a change deletes the cached zip so Installer fetches the new
                ' release before the marker is updated.
                If Not My.Computer.FileSystem.FileExists(modtemp & ".txt") Then
                    My.Computer.FileSystem.WriteAllText(modtemp + ".txt", modVersion_new, False)
                Else
                    If My.Computer.FileSystem.FileExists(modtemp & ".txt") Then
                        modVersion_Installed = My.Computer.FileSystem.ReadAllText(modtemp + ".txt")
                        If modVersion_Installed = modVersion_new Then
                            'if you already have latest see nothing happens since they are the same version.
                        Else
                            If My.Computer.FileSystem.FileExists(modtemp) Then
                                My.Computer.FileSystem.DeleteFile(modtemp)
                            End If
                            My.Computer.FileSystem.WriteAllText(modtemp + ".txt", modVersion_new, False)
                        End If
                    End If
                End If


                If versionInfoFields(0) = "" Then
                    Return 'nothing in the file info so dont bother the user with update.
                End If

                ' A differing installer version triggers the prompt. Choosing Yes also deletes the
                ' cached mod zip.
                If versionInfoFields(0) = version Then
                Else
                    'new installer version so we can prompt to go to a download site.
                    Dim result As MsgBoxResult = MsgBox("There is an updated installer for this mod!" + vbNewLine + "Would you like to visit installer page for download?", MsgBoxStyle.YesNo)
                    If result = MsgBoxResult.Yes Then
                        Try
                            'if you have updated you dont wanna download an old mod do you?
                            Dim updatePage As String = versionInfoFields(1).Trim
                            ' Only http and https addresses are passed to Process.Start, so other
                            ' text in field 1 is never opened.
                            If updatePage.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse updatePage.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                                System.Diagnostics.Process.Start(updatePage)
                            End If
                        Catch ex As Exception

                        End Try
                        ' When no cached zip exists, DeleteFile throws and the outer empty Catch
                        ' ends the tick quietly.
                        My.Computer.FileSystem.DeleteFile(modtemp)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns False for null or empty names, for "." and "..", and for names containing invalid
    ''' file-name characters. The last check requires Path.GetFileName to return the name unchanged,
    ''' so "sub\x.zip" fails because it yields "x.zip".
    ''' </summary>
    Private Function IsPlainFileName(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) OrElse name = "." OrElse name = ".." Then
            Return False
        End If
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Return False
        End If
        Return String.Equals(Path.GetFileName(name), name, StringComparison.Ordinal)
    End Function

    Private Sub Button5_Click(sender As System.Object, e As System.EventArgs) Handles Button5.Click
        Try
            ' Opens the game data folder in the shell. An error, such as the folder not existing,
            ' is shown as a message.
            System.Diagnostics.Process.Start(minecraft1Path)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the cached mod zip, the prerequisite and the version marker, downloads the library
    ''' when it is absent, and restarts the application so the info fetch and version check run from
    ''' scratch.
    ''' </summary>
    Private Sub Button6_Click(sender As System.Object, e As System.EventArgs) Handles Button6.Click
        Try
            'clean up the downloads in case of need to reinstall again
            If My.Computer.FileSystem.FileExists(modtemp) Then
                My.Computer.FileSystem.DeleteFile(modtemp)
            End If
            If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then
                My.Computer.FileSystem.DeleteFile(forgetouse & forgeversion)
            End If
            If My.Computer.FileSystem.FileExists(modtemp + ".txt") Then
                My.Computer.FileSystem.DeleteFile(modtemp + ".txt")
            End If
            If Not My.Computer.FileSystem.FileExists(System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") Then
                ' The arguments mean: no credentials, show the progress dialog, a 2000 ms timeout,
                ' and overwrite.
                My.Computer.Network.DownloadFile("https://prereq.example/ICSharpCode.SharpZipLib.dll", System.Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll", Nothing, Nothing, True, 2000, True)
            End If
            MsgBox("Reset Complete - Restart Installer")
            Application.Restart() 'install starts over
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Button7_Click(sender As System.Object, e As System.EventArgs) Handles Button7.Click
        Try
            ' Deleting and recreating the folder leaves an empty mods folder whether or not one
            ' existed before.
            Dim result As DialogResult = MessageBox.Show("Clear all mods in the mods folder?", "Delete Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If (result = Windows.Forms.DialogResult.Yes) Then
                If Not My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                Else
                    My.Computer.FileSystem.DeleteDirectory(mods1Path, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                End If
                MsgBox("Mods Folder Cleared")
            Else
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Button8_Click(sender As System.Object, e As System.EventArgs) Handles Button8.Click
        Try
            ' Same delete-and-recreate pattern as Button7, applied to the config folder.
            Dim result As DialogResult = MessageBox.Show("Clear all config files in the config folder?", "Delete Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If (result = Windows.Forms.DialogResult.Yes) Then
                If Not My.Computer.FileSystem.DirectoryExists(configPath) Then
                    My.Computer.FileSystem.CreateDirectory(configPath)
                Else
                    My.Computer.FileSystem.DeleteDirectory(configPath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(configPath)
                End If
                MsgBox("Config Folder Cleared")
            Else
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
