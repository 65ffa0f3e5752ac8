<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ProfileLibraryForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lvProfiles = New ListView()
        btnRefresh = New Button()
        btnDownload = New Button()
        lblStatus = New Label()
        btnHelp = New Button()
        grpUpload = New GroupBox()
        lblUploadProfile = New Label()
        cboUploadProfile = New ComboBox()
        lblUploadName = New Label()
        txtUploadName = New TextBox()
        lblUploadAuthor = New Label()
        txtUploadAuthor = New TextBox()
        lblUploadEmail = New Label()
        txtUploadEmail = New TextBox()
        lblUploadDescription = New Label()
        txtUploadDescription = New TextBox()
        lblUploadPreview = New Label()
        txtUploadPreview = New TextBox()
        btnBrowsePreview = New Button()
        btnUpload = New Button()
        grpModeration = New GroupBox()
        lvPending = New ListView()
        btnTryPending = New Button()
        btnApprove = New Button()
        btnReject = New Button()
        grpUpload.SuspendLayout()
        grpModeration.SuspendLayout()
        SuspendLayout()
        ' 
        ' lvProfiles
        ' 
        lvProfiles.Columns.Add("Name", 160)
        lvProfiles.Columns.Add("Author", 130)
        lvProfiles.Columns.Add("Created", 120)
        lvProfiles.Columns.Add("Description", 320)
        lvProfiles.FullRowSelect = True
        lvProfiles.HideSelection = False
        lvProfiles.MultiSelect = False
        lvProfiles.View = View.Details
        lvProfiles.Location = New Point(12, 12)
        lvProfiles.Name = "lvProfiles"
        lvProfiles.Size = New Size(736, 200)
        lvProfiles.TabIndex = 0
        ' 
        ' btnRefresh
        ' 
        btnRefresh.Location = New Point(12, 220)
        btnRefresh.Name = "btnRefresh"
        btnRefresh.Size = New Size(90, 25)
        btnRefresh.TabIndex = 1
        btnRefresh.Text = "Refresh"
        btnRefresh.UseVisualStyleBackColor = True
        ' 
        ' btnDownload
        ' 
        btnDownload.Location = New Point(108, 220)
        btnDownload.Name = "btnDownload"
        btnDownload.Size = New Size(140, 25)
        btnDownload.TabIndex = 2
        btnDownload.Text = "Download && Install"
        btnDownload.UseVisualStyleBackColor = True
        ' 
        ' lblStatus
        ' 
        lblStatus.Location = New Point(256, 225)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(410, 20)
        lblStatus.TabIndex = 3
        lblStatus.Text = ""
        ' 
        ' btnHelp
        ' 
        btnHelp.Location = New Point(673, 220)
        btnHelp.Name = "btnHelp"
        btnHelp.Size = New Size(75, 25)
        btnHelp.TabIndex = 4
        btnHelp.Text = "Help"
        btnHelp.UseVisualStyleBackColor = True
        ' 
        ' grpUpload
        ' 
        grpUpload.Controls.Add(lblUploadProfile)
        grpUpload.Controls.Add(cboUploadProfile)
        grpUpload.Controls.Add(lblUploadName)
        grpUpload.Controls.Add(txtUploadName)
        grpUpload.Controls.Add(lblUploadAuthor)
        grpUpload.Controls.Add(txtUploadAuthor)
        grpUpload.Controls.Add(lblUploadEmail)
        grpUpload.Controls.Add(txtUploadEmail)
        grpUpload.Controls.Add(lblUploadDescription)
        grpUpload.Controls.Add(txtUploadDescription)
        grpUpload.Controls.Add(lblUploadPreview)
        grpUpload.Controls.Add(txtUploadPreview)
        grpUpload.Controls.Add(btnBrowsePreview)
        grpUpload.Controls.Add(btnUpload)
        grpUpload.Location = New Point(12, 255)
        grpUpload.Name = "grpUpload"
        grpUpload.Size = New Size(736, 150)
        grpUpload.TabIndex = 5
        grpUpload.Text = "Upload one of your profiles"
        ' 
        ' lblUploadProfile
        ' 
        lblUploadProfile.Location = New Point(10, 25)
        lblUploadProfile.Name = "lblUploadProfile"
        lblUploadProfile.Size = New Size(80, 20)
        lblUploadProfile.TabIndex = 0
        lblUploadProfile.Text = "Profile:"
        ' 
        ' cboUploadProfile
        ' 
        cboUploadProfile.DropDownStyle = ComboBoxStyle.DropDownList
        cboUploadProfile.Location = New Point(100, 22)
        cboUploadProfile.Name = "cboUploadProfile"
        cboUploadProfile.Size = New Size(240, 23)
        cboUploadProfile.TabIndex = 1
        ' 
        ' lblUploadName
        ' 
        lblUploadName.Location = New Point(360, 25)
        lblUploadName.Name = "lblUploadName"
        lblUploadName.Size = New Size(80, 20)
        lblUploadName.TabIndex = 2
        lblUploadName.Text = "Name:"
        ' 
        ' txtUploadName
        ' 
        txtUploadName.Location = New Point(450, 22)
        txtUploadName.Name = "txtUploadName"
        txtUploadName.Size = New Size(270, 23)
        txtUploadName.TabIndex = 3
        ' 
        ' lblUploadAuthor
        ' 
        lblUploadAuthor.Location = New Point(10, 55)
        lblUploadAuthor.Name = "lblUploadAuthor"
        lblUploadAuthor.Size = New Size(80, 20)
        lblUploadAuthor.TabIndex = 4
        lblUploadAuthor.Text = "Author:"
        ' 
        ' txtUploadAuthor
        ' 
        txtUploadAuthor.Location = New Point(100, 52)
        txtUploadAuthor.Name = "txtUploadAuthor"
        txtUploadAuthor.Size = New Size(240, 23)
        txtUploadAuthor.TabIndex = 5
        ' 
        ' lblUploadEmail
        ' 
        lblUploadEmail.Location = New Point(360, 55)
        lblUploadEmail.Name = "lblUploadEmail"
        lblUploadEmail.Size = New Size(80, 20)
        lblUploadEmail.TabIndex = 6
        lblUploadEmail.Text = "E-mail:"
        ' 
        ' txtUploadEmail
        ' 
        txtUploadEmail.Location = New Point(450, 52)
        txtUploadEmail.Name = "txtUploadEmail"
        txtUploadEmail.Size = New Size(270, 23)
        txtUploadEmail.TabIndex = 7
        ' 
        ' lblUploadDescription
        ' 
        lblUploadDescription.Location = New Point(10, 85)
        lblUploadDescription.Name = "lblUploadDescription"
        lblUploadDescription.Size = New Size(85, 20)
        lblUploadDescription.TabIndex = 8
        lblUploadDescription.Text = "Description:"
        ' 
        ' txtUploadDescription
        ' 
        txtUploadDescription.Location = New Point(100, 82)
        txtUploadDescription.Name = "txtUploadDescription"
        txtUploadDescription.Size = New Size(620, 23)
        txtUploadDescription.TabIndex = 9
        ' 
        ' lblUploadPreview
        ' 
        lblUploadPreview.Location = New Point(10, 115)
        lblUploadPreview.Name = "lblUploadPreview"
        lblUploadPreview.Size = New Size(85, 20)
        lblUploadPreview.TabIndex = 10
        lblUploadPreview.Text = "Preview:"
        ' 
        ' txtUploadPreview
        ' 
        txtUploadPreview.Location = New Point(100, 112)
        txtUploadPreview.Name = "txtUploadPreview"
        txtUploadPreview.Size = New Size(420, 23)
        txtUploadPreview.TabIndex = 11
        ' 
        ' btnBrowsePreview
        ' 
        btnBrowsePreview.Location = New Point(525, 110)
        btnBrowsePreview.Name = "btnBrowsePreview"
        btnBrowsePreview.Size = New Size(90, 25)
        btnBrowsePreview.TabIndex = 12
        btnBrowsePreview.Text = "Browse..."
        btnBrowsePreview.UseVisualStyleBackColor = True
        ' 
        ' btnUpload
        ' 
        btnUpload.Location = New Point(630, 110)
        btnUpload.Name = "btnUpload"
        btnUpload.Size = New Size(90, 25)
        btnUpload.TabIndex = 13
        btnUpload.Text = "Upload"
        btnUpload.UseVisualStyleBackColor = True
        ' 
        ' grpModeration
        ' 
        grpModeration.Controls.Add(lvPending)
        grpModeration.Controls.Add(btnTryPending)
        grpModeration.Controls.Add(btnApprove)
        grpModeration.Controls.Add(btnReject)
        grpModeration.Location = New Point(12, 415)
        grpModeration.Name = "grpModeration"
        grpModeration.Size = New Size(736, 175)
        grpModeration.TabIndex = 6
        grpModeration.Text = "Moderation: uploads waiting for approval"
        ' 
        ' lvPending
        ' 
        lvPending.Columns.Add("Name", 140)
        lvPending.Columns.Add("Author", 110)
        lvPending.Columns.Add("Created", 110)
        lvPending.Columns.Add("Description", 200)
        lvPending.Columns.Add("E-mail", 150)
        lvPending.FullRowSelect = True
        lvPending.HideSelection = False
        lvPending.MultiSelect = False
        lvPending.View = View.Details
        lvPending.Location = New Point(10, 22)
        lvPending.Name = "lvPending"
        lvPending.Size = New Size(716, 110)
        lvPending.TabIndex = 0
        ' 
        ' btnTryPending
        ' 
        btnTryPending.Location = New Point(10, 140)
        btnTryPending.Name = "btnTryPending"
        btnTryPending.Size = New Size(140, 25)
        btnTryPending.TabIndex = 1
        btnTryPending.Text = "Download && Install"
        btnTryPending.UseVisualStyleBackColor = True
        ' 
        ' btnApprove
        ' 
        btnApprove.Location = New Point(156, 140)
        btnApprove.Name = "btnApprove"
        btnApprove.Size = New Size(90, 25)
        btnApprove.TabIndex = 2
        btnApprove.Text = "Approve"
        btnApprove.UseVisualStyleBackColor = True
        ' 
        ' btnReject
        ' 
        btnReject.Location = New Point(252, 140)
        btnReject.Name = "btnReject"
        btnReject.Size = New Size(90, 25)
        btnReject.TabIndex = 3
        btnReject.Text = "Reject"
        btnReject.UseVisualStyleBackColor = True
        ' 
        ' ProfileLibraryForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(760, 600)
        Controls.Add(lvProfiles)
        Controls.Add(btnRefresh)
        Controls.Add(btnDownload)
        Controls.Add(lblStatus)
        Controls.Add(btnHelp)
        Controls.Add(grpUpload)
        Controls.Add(grpModeration)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        Name = "ProfileLibraryForm"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Profile Library"
        grpUpload.ResumeLayout(False)
        grpUpload.PerformLayout()
        grpModeration.ResumeLayout(False)
        grpModeration.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents lvProfiles As ListView
    Friend WithEvents btnRefresh As Button
    Friend WithEvents btnDownload As Button
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnHelp As Button
    Friend WithEvents grpUpload As GroupBox
    Friend WithEvents lblUploadProfile As Label
    Friend WithEvents cboUploadProfile As ComboBox
    Friend WithEvents lblUploadName As Label
    Friend WithEvents txtUploadName As TextBox
    Friend WithEvents lblUploadAuthor As Label
    Friend WithEvents txtUploadAuthor As TextBox
    Friend WithEvents lblUploadEmail As Label
    Friend WithEvents txtUploadEmail As TextBox
    Friend WithEvents lblUploadDescription As Label
    Friend WithEvents txtUploadDescription As TextBox
    Friend WithEvents lblUploadPreview As Label
    Friend WithEvents txtUploadPreview As TextBox
    Friend WithEvents btnBrowsePreview As Button
    Friend WithEvents btnUpload As Button
    Friend WithEvents grpModeration As GroupBox
    Friend WithEvents lvPending As ListView
    Friend WithEvents btnTryPending As Button
    Friend WithEvents btnApprove As Button
    Friend WithEvents btnReject As Button
End Class
