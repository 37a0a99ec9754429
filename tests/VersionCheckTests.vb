''' <summary>
''' Checks the start-up version check against a cached package left by CacheMod. A new served
''' version replaces the cache, a v2 info line leads to the updated-installer question, and offline
''' the cache alone lets install go ahead.
''' </summary>
Public Class VersionCheckTests

    <Fact>
    Public Sub DeletesTheCachedModWhenTheServedVersionIsNew()
        Using host As New Host()
            host.CacheMod("1.2")
            host.Show()
            host.WaitFor(Function() File.ReadAllText(host.ModTemp + ".txt") = "1.3")
            Assert.False(File.Exists(host.ModTemp))
        End Using
    End Sub

    <Fact>
    Public Sub OffersANewerInstallerAndKeepsTheCachedModOnNo()
        Using host As New Host()
            host.CacheMod("1.3")
            ' This v2 info line leads to the updated-installer question, and answering No keeps
            ' the cached package.
            host.Serve("FieldViewer1.2.5.txt", "v2 https://downloads.example/ 1.3 ModLoader.zip")
            host.Replies("There is an updated installer") = "No"
            host.Show()
            host.WaitForMessage("There is an updated installer for this mod!")
            Assert.True(File.Exists(host.ModTemp))
        End Using
    End Sub

    <Fact>
    Public Sub OfflineEnablesInstallWithACachedMod()
        Using host As New Host()
            host.CacheMod("1.3")
            host.Serve("FieldViewer1.2.5.txt", Nothing)
            host.Show()
            ' Offline the version is unknown, so Label4 has two spaces where the version would go.
            Assert.Equal("FieldViewer  for Minecraft 1.2.5", host.Form.Label4.Text)
            Assert.False(host.Form.Label2.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub OfflineWithoutACachedModSaysSo()
        Using host As New Host()
            host.Serve("FieldViewer1.2.5.txt", Nothing)
            host.Show(waitForInfo:=False)
            host.WaitFor(Function() host.Form.Label2.Visible)
            Assert.Equal("can't connect to download site", host.Form.Label2.Text)
            ' With neither a cache nor a connection, Button1 stays disabled.
            Assert.False(host.Form.Button1.Enabled)
        End Using
    End Sub

End Class
