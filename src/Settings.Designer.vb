<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Settings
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
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(Settings))
        btnOK = New Button()
        btnCancel = New Button()
        GroupBox1 = New GroupBox()
        lblInstructions = New Label()
        txtHeightInput = New TextBox()
        GroupBox2 = New GroupBox()
        lblTrackPointer = New Label()
        lblTrackTopMost = New Label()
        chkAlwaysOnTop = New CheckBox()
        chkAllowedOnTaskbar = New CheckBox()
        trackTopMostRefresh = New TrackBar()
        trackPointerRefresh = New TrackBar()
        lblRefreshOnTraskbar = New Label()
        Label1 = New Label()
        chkShowBorder = New CheckBox()
        chkShowDots = New CheckBox()
        pnlCenterMouse = New GroupBox()
        rdoCenterMouseOff = New RadioButton()
        rdoCtrlWinHome = New RadioButton()
        rdoCtrlAltShiftHome = New RadioButton()
        ToolTip1 = New ToolTip(components)
        chkShowSplashAtStartup = New CheckBox()
        chkRunAtStartup = New CheckBox()
        GroupBox3 = New GroupBox()
        rdoFlashMouseOff = New RadioButton()
        rdoFlashCtrlWinEnd = New RadioButton()
        rdoFlashCtrlAltShiftEnd = New RadioButton()
        GroupBox1.SuspendLayout()
        GroupBox2.SuspendLayout()
        CType(trackTopMostRefresh, ComponentModel.ISupportInitialize).BeginInit()
        CType(trackPointerRefresh, ComponentModel.ISupportInitialize).BeginInit()
        pnlCenterMouse.SuspendLayout()
        GroupBox3.SuspendLayout()
        SuspendLayout()
        ' 
        ' btnOK
        ' 
        btnOK.DialogResult = DialogResult.OK
        btnOK.Location = New Point(104, 575)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 7
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(185, 575)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 8
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(lblInstructions)
        GroupBox1.Controls.Add(txtHeightInput)
        GroupBox1.Location = New Point(6, 3)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(353, 162)
        GroupBox1.TabIndex = 0
        GroupBox1.TabStop = False
        GroupBox1.Text = "Window Size"
        ' 
        ' lblInstructions
        ' 
        lblInstructions.Location = New Point(14, 19)
        lblInstructions.Name = "lblInstructions"
        lblInstructions.Size = New Size(329, 100)
        lblInstructions.TabIndex = 0
        lblInstructions.Text = "You can resize the MouseEyes window in two ways:"
        ' 
        ' txtHeightInput
        ' 
        txtHeightInput.Location = New Point(92, 127)
        txtHeightInput.Name = "txtHeightInput"
        txtHeightInput.Size = New Size(100, 23)
        txtHeightInput.TabIndex = 1
        ' 
        ' GroupBox2
        ' 
        GroupBox2.Controls.Add(lblTrackPointer)
        GroupBox2.Controls.Add(lblTrackTopMost)
        GroupBox2.Controls.Add(chkAlwaysOnTop)
        GroupBox2.Controls.Add(chkAllowedOnTaskbar)
        GroupBox2.Controls.Add(trackTopMostRefresh)
        GroupBox2.Controls.Add(trackPointerRefresh)
        GroupBox2.Controls.Add(lblRefreshOnTraskbar)
        GroupBox2.Controls.Add(Label1)
        GroupBox2.Location = New Point(6, 275)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Size = New Size(353, 184)
        GroupBox2.TabIndex = 5
        GroupBox2.TabStop = False
        GroupBox2.Text = "Settings for all Mice"
        ' 
        ' lblTrackPointer
        ' 
        lblTrackPointer.AutoSize = True
        lblTrackPointer.Location = New Point(197, 46)
        lblTrackPointer.Name = "lblTrackPointer"
        lblTrackPointer.Size = New Size(25, 15)
        lblTrackPointer.TabIndex = 2
        lblTrackPointer.Text = "500"
        ' 
        ' lblTrackTopMost
        ' 
        lblTrackTopMost.AutoSize = True
        lblTrackTopMost.Location = New Point(204, 159)
        lblTrackTopMost.Name = "lblTrackTopMost"
        lblTrackTopMost.Size = New Size(25, 15)
        lblTrackTopMost.TabIndex = 7
        lblTrackTopMost.Text = "500"
        ' 
        ' chkAlwaysOnTop
        ' 
        chkAlwaysOnTop.AutoSize = True
        chkAlwaysOnTop.Location = New Point(13, 79)
        chkAlwaysOnTop.Name = "chkAlwaysOnTop"
        chkAlwaysOnTop.Size = New Size(103, 19)
        chkAlwaysOnTop.TabIndex = 3
        chkAlwaysOnTop.Text = "Always on Top"
        chkAlwaysOnTop.UseVisualStyleBackColor = True
        ' 
        ' chkAllowedOnTaskbar
        ' 
        chkAllowedOnTaskbar.AutoSize = True
        chkAllowedOnTaskbar.Checked = True
        chkAllowedOnTaskbar.CheckState = CheckState.Checked
        chkAllowedOnTaskbar.Location = New Point(42, 104)
        chkAllowedOnTaskbar.Name = "chkAllowedOnTaskbar"
        chkAllowedOnTaskbar.Size = New Size(116, 19)
        chkAllowedOnTaskbar.TabIndex = 4
        chkAllowedOnTaskbar.Text = "Allow on Taskbar"
        chkAllowedOnTaskbar.UseVisualStyleBackColor = True
        ' 
        ' trackTopMostRefresh
        ' 
        trackTopMostRefresh.LargeChange = 500
        trackTopMostRefresh.Location = New Point(154, 129)
        trackTopMostRefresh.Maximum = 10000
        trackTopMostRefresh.Minimum = 500
        trackTopMostRefresh.Name = "trackTopMostRefresh"
        trackTopMostRefresh.Size = New Size(137, 45)
        trackTopMostRefresh.SmallChange = 100
        trackTopMostRefresh.TabIndex = 6
        trackTopMostRefresh.Value = 500
        ' 
        ' trackPointerRefresh
        ' 
        trackPointerRefresh.LargeChange = 50
        trackPointerRefresh.Location = New Point(133, 16)
        trackPointerRefresh.Maximum = 1000
        trackPointerRefresh.Minimum = 30
        trackPointerRefresh.Name = "trackPointerRefresh"
        trackPointerRefresh.Size = New Size(158, 45)
        trackPointerRefresh.SmallChange = 10
        trackPointerRefresh.TabIndex = 1
        trackPointerRefresh.Value = 30
        ' 
        ' lblRefreshOnTraskbar
        ' 
        lblRefreshOnTraskbar.AutoSize = True
        lblRefreshOnTraskbar.Location = New Point(42, 138)
        lblRefreshOnTraskbar.Name = "lblRefreshOnTraskbar"
        lblRefreshOnTraskbar.Size = New Size(109, 15)
        lblRefreshOnTraskbar.TabIndex = 5
        lblRefreshOnTraskbar.Text = " Refresh on Taskbar"
        ' 
        ' Label1
        ' 
        Label1.Location = New Point(13, 23)
        Label1.Name = "Label1"
        Label1.Size = New Size(103, 31)
        Label1.TabIndex = 0
        Label1.Text = "Pointer/Pupil Refresh Rate"
        Label1.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' chkShowBorder
        ' 
        chkShowBorder.AutoSize = True
        chkShowBorder.Location = New Point(12, 223)
        chkShowBorder.Name = "chkShowBorder"
        chkShowBorder.Size = New Size(93, 19)
        chkShowBorder.TabIndex = 3
        chkShowBorder.Text = "Show Border"
        chkShowBorder.UseVisualStyleBackColor = True
        ' 
        ' chkShowDots
        ' 
        chkShowDots.AutoSize = True
        chkShowDots.Location = New Point(12, 248)
        chkShowDots.Name = "chkShowDots"
        chkShowDots.Size = New Size(210, 19)
        chkShowDots.TabIndex = 4
        chkShowDots.Text = "Show Debugging Dots on Graphics"
        chkShowDots.UseVisualStyleBackColor = True
        ' 
        ' pnlCenterMouse
        ' 
        pnlCenterMouse.Controls.Add(rdoCenterMouseOff)
        pnlCenterMouse.Controls.Add(rdoCtrlWinHome)
        pnlCenterMouse.Controls.Add(rdoCtrlAltShiftHome)
        pnlCenterMouse.Location = New Point(6, 465)
        pnlCenterMouse.Name = "pnlCenterMouse"
        pnlCenterMouse.Size = New Size(181, 103)
        pnlCenterMouse.TabIndex = 6
        pnlCenterMouse.TabStop = False
        pnlCenterMouse.Text = "Move Mouse Center"
        ' 
        ' rdoCenterMouseOff
        ' 
        rdoCenterMouseOff.AutoSize = True
        rdoCenterMouseOff.Location = New Point(9, 74)
        rdoCenterMouseOff.Name = "rdoCenterMouseOff"
        rdoCenterMouseOff.Size = New Size(132, 19)
        rdoCenterMouseOff.TabIndex = 2
        rdoCenterMouseOff.TabStop = True
        rdoCenterMouseOff.Text = "Off - Disable Hotkey"
        rdoCenterMouseOff.UseVisualStyleBackColor = True
        ' 
        ' rdoCtrlWinHome
        ' 
        rdoCtrlWinHome.AutoSize = True
        rdoCtrlWinHome.Location = New Point(9, 24)
        rdoCtrlWinHome.Name = "rdoCtrlWinHome"
        rdoCtrlWinHome.Size = New Size(138, 19)
        rdoCtrlWinHome.TabIndex = 0
        rdoCtrlWinHome.TabStop = True
        rdoCtrlWinHome.Text = """Ctrl""-""Win""-""Home"""
        rdoCtrlWinHome.UseVisualStyleBackColor = True
        ' 
        ' rdoCtrlAltShiftHome
        ' 
        rdoCtrlAltShiftHome.AutoSize = True
        rdoCtrlAltShiftHome.Location = New Point(9, 49)
        rdoCtrlAltShiftHome.Name = "rdoCtrlAltShiftHome"
        rdoCtrlAltShiftHome.Size = New Size(171, 19)
        rdoCtrlAltShiftHome.TabIndex = 1
        rdoCtrlAltShiftHome.TabStop = True
        rdoCtrlAltShiftHome.Text = """Ctrl""-""Alt""-""Shift""-""Home"""
        rdoCtrlAltShiftHome.UseVisualStyleBackColor = True
        ' 
        ' chkShowSplashAtStartup
        ' 
        chkShowSplashAtStartup.AutoSize = True
        chkShowSplashAtStartup.Location = New Point(12, 198)
        chkShowSplashAtStartup.Name = "chkShowSplashAtStartup"
        chkShowSplashAtStartup.Size = New Size(182, 19)
        chkShowSplashAtStartup.TabIndex = 2
        chkShowSplashAtStartup.Text = "Show Splash screen at startup"
        chkShowSplashAtStartup.UseVisualStyleBackColor = True
        ' 
        ' chkRunAtStartup
        ' 
        chkRunAtStartup.AutoSize = True
        chkRunAtStartup.Location = New Point(12, 171)
        chkRunAtStartup.Name = "chkRunAtStartup"
        chkRunAtStartup.Size = New Size(172, 19)
        chkRunAtStartup.TabIndex = 1
        chkRunAtStartup.Text = "Execute at Windows Startup"
        chkRunAtStartup.UseVisualStyleBackColor = True
        ' 
        ' GroupBox3
        ' 
        GroupBox3.Controls.Add(rdoFlashMouseOff)
        GroupBox3.Controls.Add(rdoFlashCtrlWinEnd)
        GroupBox3.Controls.Add(rdoFlashCtrlAltShiftEnd)
        GroupBox3.Location = New Point(189, 465)
        GroupBox3.Name = "GroupBox3"
        GroupBox3.Size = New Size(170, 103)
        GroupBox3.TabIndex = 6
        GroupBox3.TabStop = False
        GroupBox3.Text = "Flash Mouse"
        ' 
        ' rdoFlashMouseOff
        ' 
        rdoFlashMouseOff.AutoSize = True
        rdoFlashMouseOff.Location = New Point(12, 74)
        rdoFlashMouseOff.Name = "rdoFlashMouseOff"
        rdoFlashMouseOff.Size = New Size(132, 19)
        rdoFlashMouseOff.TabIndex = 2
        rdoFlashMouseOff.TabStop = True
        rdoFlashMouseOff.Text = "Off - Disable Hotkey"
        rdoFlashMouseOff.UseVisualStyleBackColor = True
        ' 
        ' rdoFlashCtrlWinEnd
        ' 
        rdoFlashCtrlWinEnd.AutoSize = True
        rdoFlashCtrlWinEnd.Location = New Point(12, 24)
        rdoFlashCtrlWinEnd.Name = "rdoFlashCtrlWinEnd"
        rdoFlashCtrlWinEnd.Size = New Size(125, 19)
        rdoFlashCtrlWinEnd.TabIndex = 0
        rdoFlashCtrlWinEnd.TabStop = True
        rdoFlashCtrlWinEnd.Text = """Ctrl""-""Win""-""End"""
        rdoFlashCtrlWinEnd.UseVisualStyleBackColor = True
        ' 
        ' rdoFlashCtrlAltShiftEnd
        ' 
        rdoFlashCtrlAltShiftEnd.AutoSize = True
        rdoFlashCtrlAltShiftEnd.Location = New Point(12, 49)
        rdoFlashCtrlAltShiftEnd.Name = "rdoFlashCtrlAltShiftEnd"
        rdoFlashCtrlAltShiftEnd.Size = New Size(158, 19)
        rdoFlashCtrlAltShiftEnd.TabIndex = 1
        rdoFlashCtrlAltShiftEnd.TabStop = True
        rdoFlashCtrlAltShiftEnd.Text = """Ctrl""-""Alt""-""Shift""-""End"""
        rdoFlashCtrlAltShiftEnd.UseVisualStyleBackColor = True
        ' 
        ' Settings
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(367, 613)
        Controls.Add(chkRunAtStartup)
        Controls.Add(chkShowSplashAtStartup)
        Controls.Add(GroupBox3)
        Controls.Add(pnlCenterMouse)
        Controls.Add(chkShowDots)
        Controls.Add(chkShowBorder)
        Controls.Add(GroupBox2)
        Controls.Add(GroupBox1)
        Controls.Add(btnCancel)
        Controls.Add(btnOK)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "Settings"
        SizeGripStyle = SizeGripStyle.Hide
        Text = "Settings"
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        GroupBox2.ResumeLayout(False)
        GroupBox2.PerformLayout()
        CType(trackTopMostRefresh, ComponentModel.ISupportInitialize).EndInit()
        CType(trackPointerRefresh, ComponentModel.ISupportInitialize).EndInit()
        pnlCenterMouse.ResumeLayout(False)
        pnlCenterMouse.PerformLayout()
        GroupBox3.ResumeLayout(False)
        GroupBox3.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents txtHeightInput As TextBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents trackTopMostRefresh As TrackBar
    Friend WithEvents trackPointerRefresh As TrackBar
    Friend WithEvents lblRefreshOnTraskbar As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents chkAllowedOnTaskbar As CheckBox
    Friend WithEvents lblTrackTopMost As Label
    Friend WithEvents lblTrackPointer As Label
    Friend WithEvents chkAlwaysOnTop As CheckBox
    Friend WithEvents chkShowBorder As CheckBox
    Friend WithEvents chkShowDots As CheckBox
    Friend WithEvents lblInstructions As Label
    Friend WithEvents pnlCenterMouse As GroupBox
    Friend WithEvents rdoCtrlWinHome As RadioButton
    Friend WithEvents rdoCtrlAltShiftHome As RadioButton
    Friend WithEvents rdoCenterMouseOff As RadioButton
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents chkShowSplashAtStartup As CheckBox
    Friend WithEvents chkRunAtStartup As CheckBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents rdoFlashMouseOff As RadioButton
    Friend WithEvents rdoFlashCtrlWinEnd As RadioButton
    Friend WithEvents rdoFlashCtrlAltShiftEnd As RadioButton
End Class
