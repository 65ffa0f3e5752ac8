' Runs the whole upload, moderation and install path of the Profile Library form against a
' ProfileServer started in this process on a free loopback port, with a new temporary data folder.
' The test points ProfileLibraryService.API_BASE_URL at that port before the library opens. Each
' button starts a server call, and WaitForServer pumps messages until the form's wait cursor goes
' off. The admin config written first sets MouseEyesApiKey to the admin key the server is started
' with, and the server refuses every call on pending profiles that lacks that key.
Imports System.Net
Imports System.Net.Sockets

''' <summary>The Profile Library against the stand-in profile server, started here on 127.0.0.1.</summary>
Public Class ProfileLibraryTests

    ''' <summary>Pumps messages while the form shows the wait cursor, i.e. until its call to the server ends.</summary>
    Private Shared Sub WaitForServer(library As ProfileLibraryForm)
        Do
            Application.DoEvents()
        Loop While library.UseWaitCursor
    End Sub

    Private Shared Function Names(list As ListView) As IEnumerable(Of String)
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToList()
    End Function

    <Fact>
    Public Sub AnUploadWaitsForTheModeratorThenInstallsFromTheLibrary()
        ' Binding port 0 lets the system pick a free port; the probe is stopped at once so the
        ' server can listen on it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim profilesRoot = ProfileRegistry.GetUserProfilesRoot()
        Dim appData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MouseEyes")
        Directory.CreateDirectory(profilesRoot)
        Directory.CreateDirectory(appData)
        ' A minimal profile with no controls, offered for upload under the name Wink.
        File.WriteAllText(Path.Combine(profilesRoot, "Wink.json"), "{""Controls"": []}")
        File.WriteAllText(Path.Combine(appData, "MouseEyes.Admin.config"), "{""ModeratorEnabled"": true, ""ModeratorKey"": ""me"", ""MouseEyesApiKey"": ""test-key""}")
        ' GetTempFileName creates an empty file, which is uploaded as the preview.
        Dim preview = Path.GetTempFileName()

        ' The GUID folder does not exist yet, so Start fills it from the seed folder, and the
        ' first listing shows only what the seed holds. Using closes the listener at the end.
        Using server = ProfileServer.ProfileServer.Start($"http://127.0.0.1:{port}/", "test-key", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")))
            ProfileLibraryService.API_BASE_URL = $"http://127.0.0.1:{port}"
            Program.Start()
            MouseEyesManager.Instance.ShowProfileLibrary()
            Dim library = Application.OpenForms.OfType(Of ProfileLibraryForm)().Single()
            WaitForServer(library)
            Assert.Equal({"Three Eyes"}, Names(library.lvProfiles))

            library.cboUploadProfile.SelectedItem = "Wink"
            library.txtUploadName.Text = "Wink"
            library.txtUploadEmail.Text = "wink@example.org"
            library.txtUploadPreview.Text = preview
            library.btnUpload.PerformClick()
            WaitForServer(library)
            ' An upload goes to pending only, so the approved list is unchanged until the
            ' moderator approves.
            Assert.Equal({"Three Eyes"}, Names(library.lvProfiles))
            Assert.Equal({"Wink"}, Names(library.lvPending))

            ' Approval moves the pending folder into approved, so Wink leaves the pending list and
            ' joins the library list.
            library.lvPending.Items(0).Selected = True
            library.btnApprove.PerformClick()
            WaitForServer(library)
            Assert.Empty(library.lvPending.Items)
            Assert.Contains("Wink", Names(library.lvProfiles))

            ' Deleting the local copy and refreshing makes the download below really install it
            ' again from the server.
            File.Delete(Path.Combine(profilesRoot, "Wink.json"))
            MouseEyesManager.Instance.RefreshInstalledProfiles()
            library.lvProfiles.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "Wink").Selected = True
            library.btnDownload.PerformClick()
            WaitForServer(library)
            Assert.True(File.Exists(Path.Combine(profilesRoot, "Wink.json")))
            Assert.NotNull(ProfileRegistry.GetProfileById("Wink"))

            Assert.Equal(MouseEyesManager.ShutdownRequestResult.ShutdownExecuted, library.RequestShutdown())
            Assert.True(library.IsDisposed)
        End Using
    End Sub

End Class
