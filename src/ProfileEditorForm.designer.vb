Partial Class ProfileEditorForm
    Inherits ProfileCanvasFormAbstract

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProfileEditorForm))
        MenuStrip1 = New MenuStrip()
        mnuFile = New ToolStripMenuItem()
        mnuNew = New ToolStripMenuItem()
        mnuLoad = New ToolStripMenuItem()
        mnuSave = New ToolStripMenuItem()
        mnuSaveAs = New ToolStripMenuItem()
        mnuDelete = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        mnuClose = New ToolStripMenuItem()
        mnuEdit = New ToolStripMenuItem()
        mnuUndo = New ToolStripMenuItem()
        mnuRedo = New ToolStripMenuItem()
        ToolStripSeparator3 = New ToolStripSeparator()
        mnuCut = New ToolStripMenuItem()
        mnuCopy = New ToolStripMenuItem()
        mnuPaste = New ToolStripMenuItem()
        ToolStripSeparator2 = New ToolStripSeparator()
        mnuSelectAll = New ToolStripMenuItem()
        StatusProfile = New StatusStrip()
        lblProfileInfo = New ToolStripStatusLabel()
        StatusControl = New StatusStrip()
        lblSelectionInfo = New ToolStripStatusLabel()
        chkShowBorders = New CheckBox()
        chkShowDots = New CheckBox()
        btnBringToFront = New Button()
        btnSelectNext = New Button()
        btnLoadImage = New Button()
        toolboxPanel = New FlowLayoutPanel()
        btnSetAnchor = New Button()
        btnDelete = New Button()
        btnSendToBack = New Button()
        lblWidthRatio = New Label()
        trkWidthRatio = New TrackBar()
        lblWidthRatioValue = New Label()
        btnResetSquare = New Button()
        pnlRightControls = New Panel()
        btnResetImage = New Button()
        chkPointerMode = New CheckBox()
        lblDisplayMode = New Label()
        cmbSmartDisplayMode = New ComboBox()
        chkShowOMonitorImage = New CheckBox()
        chkEyeBorder = New CheckBox()
        MenuStrip1.SuspendLayout()
        StatusProfile.SuspendLayout()
        StatusControl.SuspendLayout()
        CType(trkWidthRatio, ComponentModel.ISupportInitialize).BeginInit()
        pnlRightControls.SuspendLayout()
        SuspendLayout()
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.Items.AddRange(New ToolStripItem() {mnuFile, mnuEdit})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(488, 24)
        MenuStrip1.TabIndex = 1
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' mnuFile
        ' 
        mnuFile.DropDownItems.AddRange(New ToolStripItem() {mnuNew, mnuLoad, mnuSave, mnuSaveAs, mnuDelete, ToolStripSeparator1, mnuClose})
        mnuFile.Name = "mnuFile"
        mnuFile.Size = New Size(37, 20)
        mnuFile.Text = "File"
        ' 
        ' mnuNew
        ' 
        mnuNew.Name = "mnuNew"
        mnuNew.Size = New Size(114, 22)
        mnuNew.Text = "New"
        ' 
        ' mnuLoad
        ' 
        mnuLoad.Name = "mnuLoad"
        mnuLoad.Size = New Size(114, 22)
        mnuLoad.Text = "Load"
        ' 
        ' mnuSave
        ' 
        mnuSave.Name = "mnuSave"
        mnuSave.Size = New Size(114, 22)
        mnuSave.Text = "Save"
        ' 
        ' mnuSaveAs
        ' 
        mnuSaveAs.Name = "mnuSaveAs"
        mnuSaveAs.Size = New Size(114, 22)
        mnuSaveAs.Text = "Save As"
        ' 
        ' mnuDelete
        ' 
        mnuDelete.Name = "mnuDelete"
        mnuDelete.Size = New Size(114, 22)
        mnuDelete.Text = "Delete"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(111, 6)
        ' 
        ' mnuClose
        ' 
        mnuClose.Name = "mnuClose"
        mnuClose.Size = New Size(114, 22)
        mnuClose.Text = "Close"
        ' 
        ' mnuEdit
        ' 
        mnuEdit.DropDownItems.AddRange(New ToolStripItem() {mnuUndo, mnuRedo, ToolStripSeparator3, mnuCut, mnuCopy, mnuPaste, ToolStripSeparator2, mnuSelectAll})
        mnuEdit.Name = "mnuEdit"
        mnuEdit.Size = New Size(39, 20)
        mnuEdit.Text = "Edit"
        ' 
        ' mnuUndo
        ' 
        mnuUndo.Name = "mnuUndo"
        mnuUndo.ShortcutKeys = CType((Keys.Control Or Keys.Z), Keys)
        mnuUndo.Size = New Size(164, 22)
        mnuUndo.Text = "Undo"
        ' 
        ' mnuRedo
        ' 
        mnuRedo.Name = "mnuRedo"
        mnuRedo.ShortcutKeys = CType((Keys.Control Or Keys.Y), Keys)
        mnuRedo.Size = New Size(164, 22)
        mnuRedo.Text = "Redo"
        ' 
        ' ToolStripSeparator3
        ' 
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New Size(161, 6)
        ' 
        ' mnuCut
        ' 
        mnuCut.Enabled = False
        mnuCut.Name = "mnuCut"
        mnuCut.ShortcutKeys = CType((Keys.Control Or Keys.X), Keys)
        mnuCut.Size = New Size(164, 22)
        mnuCut.Text = "Cut"
        ' 
        ' mnuCopy
        ' 
        mnuCopy.Enabled = False
        mnuCopy.Name = "mnuCopy"
        mnuCopy.ShortcutKeys = CType((Keys.Control Or Keys.C), Keys)
        mnuCopy.Size = New Size(164, 22)
        mnuCopy.Text = "Copy"
        ' 
        ' mnuPaste
        ' 
        mnuPaste.Enabled = False
        mnuPaste.Name = "mnuPaste"
        mnuPaste.ShortcutKeys = CType((Keys.Control Or Keys.V), Keys)
        mnuPaste.Size = New Size(164, 22)
        mnuPaste.Text = "Paste"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(161, 6)
        ' 
        ' mnuSelectAll
        ' 
        mnuSelectAll.Enabled = False
        mnuSelectAll.Name = "mnuSelectAll"
        mnuSelectAll.ShortcutKeys = CType((Keys.Control Or Keys.A), Keys)
        mnuSelectAll.Size = New Size(164, 22)
        mnuSelectAll.Text = "Select All"
        ' 
        ' StatusProfile
        ' 
        StatusProfile.Items.AddRange(New ToolStripItem() {lblProfileInfo})
        StatusProfile.Location = New Point(0, 499)
        StatusProfile.Name = "StatusProfile"
        StatusProfile.Size = New Size(488, 22)
        StatusProfile.TabIndex = 3
        ' 
        ' lblProfileInfo
        ' 
        lblProfileInfo.ImageAlign = ContentAlignment.MiddleLeft
        lblProfileInfo.Name = "lblProfileInfo"
        lblProfileInfo.Size = New Size(84, 17)
        lblProfileInfo.Text = "Profile: (None)"
        lblProfileInfo.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' StatusControl
        ' 
        StatusControl.Items.AddRange(New ToolStripItem() {lblSelectionInfo})
        StatusControl.Location = New Point(0, 477)
        StatusControl.Name = "StatusControl"
        StatusControl.Size = New Size(488, 22)
        StatusControl.SizingGrip = False
        StatusControl.TabIndex = 2
        ' 
        ' lblSelectionInfo
        ' 
        lblSelectionInfo.Name = "lblSelectionInfo"
        lblSelectionInfo.Size = New Size(98, 17)
        lblSelectionInfo.Text = "Selection: (None)"
        ' 
        ' chkShowBorders
        ' 
        chkShowBorders.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        chkShowBorders.Location = New Point(8, 272)
        chkShowBorders.Name = "chkShowBorders"
        chkShowBorders.Size = New Size(98, 19)
        chkShowBorders.TabIndex = 9
        chkShowBorders.Text = "Show Borders"
        chkShowBorders.UseVisualStyleBackColor = True
        ' 
        ' chkShowDots
        ' 
        chkShowDots.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        chkShowDots.Location = New Point(8, 245)
        chkShowDots.Name = "chkShowDots"
        chkShowDots.Size = New Size(82, 19)
        chkShowDots.TabIndex = 8
        chkShowDots.Text = "Show Dots"
        chkShowDots.UseVisualStyleBackColor = True
        ' 
        ' btnBringToFront
        ' 
        btnBringToFront.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnBringToFront.Location = New Point(182, 176)
        btnBringToFront.Name = "btnBringToFront"
        btnBringToFront.Size = New Size(97, 27)
        btnBringToFront.TabIndex = 6
        btnBringToFront.Text = BringToFrontText
        btnBringToFront.UseVisualStyleBackColor = True
        ' 
        ' btnSelectNext
        ' 
        btnSelectNext.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnSelectNext.Location = New Point(182, 142)
        btnSelectNext.Name = "btnSelectNext"
        btnSelectNext.Size = New Size(97, 27)
        btnSelectNext.TabIndex = 5
        btnSelectNext.Text = "Select Next"
        btnSelectNext.UseVisualStyleBackColor = True
        ' 
        ' btnLoadImage
        ' 
        btnLoadImage.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnLoadImage.Enabled = False
        btnLoadImage.Location = New Point(182, 40)
        btnLoadImage.Name = "btnLoadImage"
        btnLoadImage.Size = New Size(97, 27)
        btnLoadImage.TabIndex = 2
        btnLoadImage.Text = "Load Image"
        btnLoadImage.UseVisualStyleBackColor = True
        ' 
        ' toolboxPanel
        ' 
        toolboxPanel.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        toolboxPanel.BorderStyle = BorderStyle.FixedSingle
        toolboxPanel.Location = New Point(8, 6)
        toolboxPanel.Name = "toolboxPanel"
        toolboxPanel.Size = New Size(156, 233)
        toolboxPanel.TabIndex = 0
        ' 
        ' btnSetAnchor
        ' 
        btnSetAnchor.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnSetAnchor.Enabled = False
        btnSetAnchor.Location = New Point(182, 6)
        btnSetAnchor.Name = "btnSetAnchor"
        btnSetAnchor.Size = New Size(97, 27)
        btnSetAnchor.TabIndex = 1
        btnSetAnchor.Text = "Set Anchor"
        btnSetAnchor.UseVisualStyleBackColor = True
        ' 
        ' btnDelete
        ' 
        btnDelete.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnDelete.Location = New Point(182, 108)
        btnDelete.Name = "btnDelete"
        btnDelete.Size = New Size(97, 27)
        btnDelete.TabIndex = 4
        btnDelete.Text = "Delete"
        btnDelete.UseVisualStyleBackColor = True
        ' 
        ' btnSendToBack
        ' 
        btnSendToBack.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnSendToBack.Location = New Point(182, 210)
        btnSendToBack.Name = "btnSendToBack"
        btnSendToBack.Size = New Size(97, 27)
        btnSendToBack.TabIndex = 7
        btnSendToBack.Text = SendToBackText
        btnSendToBack.UseVisualStyleBackColor = True
        ' 
        ' lblWidthRatio
        ' 
        lblWidthRatio.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        lblWidthRatio.Location = New Point(112, 249)
        lblWidthRatio.Name = "lblWidthRatio"
        lblWidthRatio.Size = New Size(160, 15)
        lblWidthRatio.TabIndex = 11
        lblWidthRatio.Text = "Width Ratio (Height Locked):"
        ' 
        ' trkWidthRatio
        ' 
        trkWidthRatio.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        trkWidthRatio.AutoSize = False
        trkWidthRatio.Enabled = False
        trkWidthRatio.LargeChange = 25
        trkWidthRatio.Location = New Point(112, 274)
        trkWidthRatio.Maximum = 300
        trkWidthRatio.Minimum = 50
        trkWidthRatio.Name = "trkWidthRatio"
        trkWidthRatio.Size = New Size(160, 45)
        trkWidthRatio.SmallChange = 5
        trkWidthRatio.TabIndex = 12
        trkWidthRatio.TickFrequency = 25
        trkWidthRatio.Value = 100
        ' 
        ' lblWidthRatioValue
        ' 
        lblWidthRatioValue.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        lblWidthRatioValue.Location = New Point(112, 322)
        lblWidthRatioValue.Name = "lblWidthRatioValue"
        lblWidthRatioValue.Size = New Size(33, 15)
        lblWidthRatioValue.TabIndex = 14
        lblWidthRatioValue.Text = "1.00x"
        ' 
        ' btnResetSquare
        ' 
        btnResetSquare.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnResetSquare.Enabled = False
        btnResetSquare.Location = New Point(182, 314)
        btnResetSquare.Name = "btnResetSquare"
        btnResetSquare.Size = New Size(97, 23)
        btnResetSquare.TabIndex = 13
        btnResetSquare.Text = "Reset to Square"
        btnResetSquare.UseVisualStyleBackColor = True
        ' 
        ' pnlRightControls
        ' 
        pnlRightControls.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        pnlRightControls.BackColor = Color.Transparent
        pnlRightControls.BorderStyle = BorderStyle.FixedSingle
        pnlRightControls.Controls.Add(chkEyeBorder)
        pnlRightControls.Controls.Add(btnResetImage)
        pnlRightControls.Controls.Add(chkPointerMode)
        pnlRightControls.Controls.Add(lblDisplayMode)
        pnlRightControls.Controls.Add(cmbSmartDisplayMode)
        pnlRightControls.Controls.Add(chkShowOMonitorImage)
        pnlRightControls.Controls.Add(btnSetAnchor)
        pnlRightControls.Controls.Add(btnDelete)
        pnlRightControls.Controls.Add(btnResetSquare)
        pnlRightControls.Controls.Add(chkShowDots)
        pnlRightControls.Controls.Add(chkShowBorders)
        pnlRightControls.Controls.Add(toolboxPanel)
        pnlRightControls.Controls.Add(btnSendToBack)
        pnlRightControls.Controls.Add(btnBringToFront)
        pnlRightControls.Controls.Add(lblWidthRatioValue)
        pnlRightControls.Controls.Add(lblWidthRatio)
        pnlRightControls.Controls.Add(btnSelectNext)
        pnlRightControls.Controls.Add(btnLoadImage)
        pnlRightControls.Controls.Add(trkWidthRatio)
        pnlRightControls.Location = New Point(204, 25)
        pnlRightControls.Name = "pnlRightControls"
        pnlRightControls.Size = New Size(284, 439)
        pnlRightControls.TabIndex = 0
        ' 
        ' btnResetImage
        ' 
        btnResetImage.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        btnResetImage.Enabled = False
        btnResetImage.Location = New Point(182, 74)
        btnResetImage.Name = "btnResetImage"
        btnResetImage.Size = New Size(97, 27)
        btnResetImage.TabIndex = 3
        btnResetImage.Text = "Reset Image"
        btnResetImage.UseVisualStyleBackColor = True
        ' 
        ' chkPointerMode
        ' 
        chkPointerMode.Location = New Point(74, 413)
        chkPointerMode.Name = "chkPointerMode"
        chkPointerMode.Size = New Size(113, 19)
        chkPointerMode.TabIndex = 17
        chkPointerMode.Text = "Pointer (Yes/No)"
        chkPointerMode.UseVisualStyleBackColor = True
        ' 
        ' lblDisplayMode
        ' 
        lblDisplayMode.Location = New Point(8, 382)
        lblDisplayMode.Name = "lblDisplayMode"
        lblDisplayMode.Size = New Size(79, 15)
        lblDisplayMode.TabIndex = 15
        lblDisplayMode.Text = "Display Mode"
        ' 
        ' cmbSmartDisplayMode
        ' 
        cmbSmartDisplayMode.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSmartDisplayMode.FormattingEnabled = True
        cmbSmartDisplayMode.Items.AddRange(New Object() {"Always On", "Mouse on Same Monitor", "Mouse on Other Monitor"})
        cmbSmartDisplayMode.Location = New Point(93, 379)
        cmbSmartDisplayMode.Name = "cmbSmartDisplayMode"
        cmbSmartDisplayMode.Size = New Size(179, 23)
        cmbSmartDisplayMode.TabIndex = 16
        ' 
        ' chkShowOMonitorImage
        ' 
        chkShowOMonitorImage.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        chkShowOMonitorImage.Location = New Point(8, 299)
        chkShowOMonitorImage.Name = "chkShowOMonitorImage"
        chkShowOMonitorImage.Size = New Size(108, 19)
        chkShowOMonitorImage.TabIndex = 10
        chkShowOMonitorImage.Text = "Show Mon Image"
        chkShowOMonitorImage.UseVisualStyleBackColor = True
        ' 
        ' chkEyeBorder
        ' 
        chkEyeBorder.AutoSize = True
        chkEyeBorder.Checked = True
        chkEyeBorder.CheckState = CheckState.Checked
        chkEyeBorder.Enabled = False
        chkEyeBorder.Location = New Point(112, 343)
        chkEyeBorder.Name = "chkEyeBorder"
        chkEyeBorder.Size = New Size(116, 19)
        chkEyeBorder.TabIndex = 18
        chkEyeBorder.Text = "Draw Eye Outline"
        chkEyeBorder.UseVisualStyleBackColor = True
        ' 
        ' ProfileEditorForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(488, 521)
        Controls.Add(pnlRightControls)
        Controls.Add(StatusControl)
        Controls.Add(StatusProfile)
        Controls.Add(MenuStrip1)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        KeyPreview = True
        MainMenuStrip = MenuStrip1
        MinimumSize = New Size(504, 560)
        Name = "ProfileEditorForm"
        Text = "Profile Editor"
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        StatusProfile.ResumeLayout(False)
        StatusProfile.PerformLayout()
        StatusControl.ResumeLayout(False)
        StatusControl.PerformLayout()
        CType(trkWidthRatio, ComponentModel.ISupportInitialize).EndInit()
        pnlRightControls.ResumeLayout(False)
        pnlRightControls.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents mnuFile As ToolStripMenuItem
End Class
