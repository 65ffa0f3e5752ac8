''' <summary>
''' The online profile library: lists the server's profiles and installs one, uploads one of the
''' user's custom profiles, and for a moderator tries, approves or rejects the pending uploads.
''' </summary>
Public Class ProfileLibraryForm

    ''' <summary>
    ''' Read once in the constructor; it sets the moderation panel's visibility and whether
    ''' LoadListsAsync also fetches pending uploads.
    ''' </summary>
    Private ReadOnly _moderator As Boolean

    Public Sub New()
        InitializeComponent()
        ' Each list has its own sorter, so List_ColumnClick sorts them independently.
        lvProfiles.ListViewItemSorter = New ListViewColumnSorter()
        lvPending.ListViewItemSorter = New ListViewColumnSorter()
        ' The combo lists profile ids; the upload packs cboUploadProfile.Text, so typed text is
        ' used as it stands.
        cboUploadProfile.Items.AddRange(ProfileRegistry.ProfileMetadataList.Select(Function(p) p.Id).ToArray())
        ' The moderation panel is the bottom of the form; without it the form ends above it.
        _moderator = MouseEyesManager.Instance.IsModeratorEnabled
        grpModeration.Visible = _moderator
        ' Cuts the client height at the moderation group's top; a group at y 400 leaves a client
        ' area 400 px high.
        If Not _moderator Then ClientSize = New Size(ClientSize.Width, grpModeration.Top)
    End Sub

    ''' <summary>
    ''' Callers must stop shutting down on Cancelled, which happens only when the user keeps a
    ''' transfer that is still running. ShutdownExecuted means this form has been closed.
    ''' </summary>
    Public Function RequestShutdown() As MouseEyesManager.ShutdownRequestResult
        ' UseWaitCursor is the running-transfer flag RunAsync sets; when idle, the form closes
        ' without asking.
        If UseWaitCursor AndAlso MessageBox.Show(Me, "A transfer with the Profile Library is still running. Close the Profile Library anyway?",
                                                 "Profile Library", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
            Return MouseEyesManager.ShutdownRequestResult.Cancelled
        End If

        ' Reached when idle and when the user answers Yes.
        Close()
        Return MouseEyesManager.ShutdownRequestResult.ShutdownExecuted
    End Function

    ''' <summary>
    ''' Runs one exchange with the profile server under the wait cursor, which also tells
    ''' RequestShutdown that a transfer is running. A failure is shown, never thrown.
    ''' </summary>
    Private Async Function RunAsync(work As Func(Of Task)) As Task
        ' Set before the await, so a shutdown request during the transfer sees it.
        UseWaitCursor = True
        Try
            Await work()
        Catch ex As Exception
            ' Any exception from the work lands here; GetBaseException shows the innermost
            ' message, and the status line reports the failure.
            lblStatus.Text = "The Profile Library call failed."
            MessageBox.Show(Me, "The Profile Library call failed." & vbCrLf & vbCrLf & ex.GetBaseException().Message,
                            "Profile Library", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Cleared in Finally, so the cursor and flag reset on failure too.
            UseWaitCursor = False
        End Try
    End Function

    Private Async Function LoadListsAsync() As Task
        ' The public list is filled before the pending one; if its fetch throws, the pending list
        ' keeps its old items.
        FillList(lvProfiles, Await ProfileLibraryService.GetProfilesAsync())
        If _moderator Then FillList(lvPending, Await ProfileLibraryService.GetPendingProfilesAsync())
        ' The count covers the public list only, not pending uploads.
        lblStatus.Text = $"{lvProfiles.Items.Count} profile(s) in the library."
    End Function

    Private Shared Sub FillList(list As ListView, items As IEnumerable(Of ProfileLibraryItem))
        list.Items.Clear()
        For Each item In items
            ' The fifth column is the uploader's e-mail; for ordinary items TryCast gives Nothing
            ' and the column is empty. Tag keeps the item for SelectedItem.
            list.Items.Add(New ListViewItem({item.Name, item.Author, item.Created, item.Description,
                                             TryCast(item, PendingProfileLibraryItem)?.EmailAddress}) With {.Tag = item})
        Next
    End Sub

    Private Function SelectedItem(list As ListView) As ProfileLibraryItem
        ' With no selection the status line says so and Nothing is returned, which makes every
        ' caller stop.
        If list.SelectedItems.Count = 0 Then
            lblStatus.Text = "Select a profile in the list first."
            Return Nothing
        End If
        ' Only the first selected row is used.
        Return CType(list.SelectedItems(0).Tag, ProfileLibraryItem)
    End Function

    ''' <summary>Shows the licence prompt with blockedMessage when the licence does not allow it.</summary>
    Private Shared Function Allowed(canUse As Boolean, blockedMessage As String) As Boolean
        ' When blocked, the licence prompt is shown modally and False is returned whatever the
        ' user does in it.
        If Not canUse Then
            Using aboutForm As New AboutForm()
                aboutForm.ConfigureAsLicensePrompt(vbCrLf & vbCrLf & blockedMessage)
                aboutForm.ShowDialog()
            End Using
        End If
        Return canUse
    End Function

    ''' <summary>
    ''' One handler serves the first Shown and every Refresh click.
    ''' </summary>
    Private Async Sub LoadLists(sender As Object, e As EventArgs) Handles Me.Shown, btnRefresh.Click
        Await RunAsync(AddressOf LoadListsAsync)
    End Sub

    Private Sub List_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvProfiles.ColumnClick, lvPending.ColumnClick
        Dim list = CType(sender, ListView)
        ' The sorter is told which column was clicked, then Sort applies it.
        CType(list.ListViewItemSorter, ListViewColumnSorter).ClickColumn(e.Column)
        list.Sort()
    End Sub

    Private Async Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        Dim item = SelectedItem(lvProfiles)
        ' The selection is checked before the licence, so no prompt appears without a selection.
        If item Is Nothing OrElse Not Allowed(LicensePolicy.CanDownloadProfiles(LicenseManager.Instance.EffectiveState),
                                              LicensePolicy.DownloadProfilesBlockedMessage()) Then Return

        Await RunAsync(Async Function()
                           Await New ProfileInstaller().InstallProfileAsync(item.DownloadUrl)
                           MouseEyesManager.Instance.RefreshInstalledProfiles()
                           ' The installed profiles are refreshed before the status names the new
                           ' one.
                           lblStatus.Text = $"Installed ""{item.Name}""; choose it in the eyes window's menu."
                       End Function)
    End Sub

    Private Sub btnBrowsePreview_Click(sender As Object, e As EventArgs) Handles btnBrowsePreview.Click
        Using dialog As New OpenFileDialog With {.Filter = "Images|*.png;*.jpg;*.jpeg;*.gif;*.bmp"}
            ' Only fills the text box; its path is passed to the upload as it stands.
            If dialog.ShowDialog(Me) = DialogResult.OK Then txtUploadPreview.Text = dialog.FileName
        End Using
    End Sub

    Private Async Sub btnUpload_Click(sender As Object, e As EventArgs) Handles btnUpload.Click
        ' The licence, then the e-mail, are checked before any zip is built.
        If Not Allowed(LicensePolicy.CanUploadProfiles(LicenseManager.Instance.EffectiveState),
                       LicensePolicy.UploadProfilesBlockedMessage()) Then Return
        If Not IsValidEmailAddress(txtUploadEmail.Text) Then
            MessageBox.Show(Me, "Please enter a valid e-mail address, so that a moderator can reach you about the upload.",
                            "Profile Library", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Await RunAsync(Async Function()
                           ' The zip is deleted in Finally whether the upload succeeds or throws;
                           ' the lists reload only after success.
                           Dim zipPath = ProfilePackageBuilder.BuildProfileZip(cboUploadProfile.Text)
                           Try
                               Await ProfileLibraryService.UploadProfileAsync(zipPath, txtUploadPreview.Text, txtUploadName.Text,
                                                                              txtUploadDescription.Text, txtUploadAuthor.Text, txtUploadEmail.Text)
                           Finally
                               File.Delete(zipPath)
                           End Try
                           Await LoadListsAsync()
                           lblStatus.Text = $"Uploaded ""{txtUploadName.Text}""; it is listed once a moderator approves it."
                       End Function)
    End Sub

    Private Async Sub btnTryPending_Click(sender As Object, e As EventArgs) Handles btnTryPending.Click
        Dim item = SelectedItem(lvPending)
        If item Is Nothing Then Return

        Await RunAsync(Async Function()
                           ' GetTempFileName creates an empty temp file, which WriteAllBytes then
                           ' overwrites with the downloaded package.
                           Dim zipPath = Path.GetTempFileName()
                           File.WriteAllBytes(zipPath, Await ProfileLibraryService.DownloadPendingProfileAsync(item.Id))
                           ' The status changes only when InstallProfileZip returns True; the file
                           ' is deleted either way.
                           If ProfileLibraryService.InstallProfileZip(zipPath) Then lblStatus.Text = $"Installed ""{item.Name}"" to try it."
                           File.Delete(zipPath)
                       End Function)
    End Sub

    Private Async Sub btnApproveOrReject_Click(sender As Object, e As EventArgs) Handles btnApprove.Click, btnReject.Click
        Dim item = SelectedItem(lvPending)
        If item Is Nothing Then Return

        Await RunAsync(Async Function()
                           ' One handler serves both buttons; comparing sender picks approve or
                           ' reject.
                           If sender Is btnApprove Then
                               Await ProfileLibraryService.ApprovePendingProfileAsync(item.Id)
                           Else
                               Await ProfileLibraryService.RejectPendingProfileAsync(item.Id)
                           End If
                           ' Both lists reload after the decision so they show the server's
                           ' current state.
                           Await LoadListsAsync()
                       End Function)
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        MouseEyesManager.Instance.ShowHelpForm(Me, MouseEyesManager.HELP_TOPIC_PROFILE_LIBRARY)
    End Sub

End Class
