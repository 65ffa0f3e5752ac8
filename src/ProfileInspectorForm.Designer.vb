<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProfileInspectorForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtCurrentProfile = New System.Windows.Forms.TextBox()
        Me.lblCurrentProfile = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.txtRedoProfile = New System.Windows.Forms.TextBox()
        Me.pnlRedo = New System.Windows.Forms.Panel()
        Me.numRedoIndex = New System.Windows.Forms.NumericUpDown()
        Me.lblRedo = New System.Windows.Forms.Label()
        Me.pnlUndo = New System.Windows.Forms.Panel()
        Me.numUndoIndex = New System.Windows.Forms.NumericUpDown()
        Me.lblUndo = New System.Windows.Forms.Label()
        Me.txtUndoProfile = New System.Windows.Forms.TextBox()
        Me.btnApplyProfile = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnlRedo.SuspendLayout()
        CType(Me.numRedoIndex, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlUndo.SuspendLayout()
        CType(Me.numUndoIndex, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtCurrentProfile
        '
        Me.txtCurrentProfile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtCurrentProfile.Location = New System.Drawing.Point(317, 28)
        Me.txtCurrentProfile.Multiline = True
        Me.txtCurrentProfile.Name = "txtCurrentProfile"
        Me.txtCurrentProfile.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtCurrentProfile.Size = New System.Drawing.Size(413, 423)
        Me.txtCurrentProfile.TabIndex = 3
        Me.txtCurrentProfile.WordWrap = False
        '
        'lblCurrentProfile
        '
        Me.lblCurrentProfile.AutoSize = True
        Me.lblCurrentProfile.Location = New System.Drawing.Point(317, 0)
        Me.lblCurrentProfile.Name = "lblCurrentProfile"
        Me.lblCurrentProfile.Size = New System.Drawing.Size(84, 15)
        Me.lblCurrentProfile.TabIndex = 2
        Me.lblCurrentProfile.Text = "Current Profile"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.txtRedoProfile, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.pnlRedo, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.pnlUndo, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.txtCurrentProfile, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.txtUndoProfile, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCurrentProfile, 1, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1048, 454)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'txtRedoProfile
        '
        Me.txtRedoProfile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtRedoProfile.Location = New System.Drawing.Point(736, 28)
        Me.txtRedoProfile.Multiline = True
        Me.txtRedoProfile.Name = "txtRedoProfile"
        Me.txtRedoProfile.ReadOnly = True
        Me.txtRedoProfile.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtRedoProfile.Size = New System.Drawing.Size(309, 423)
        Me.txtRedoProfile.TabIndex = 5
        Me.txtRedoProfile.WordWrap = False
        '
        'pnlRedo
        '
        Me.pnlRedo.Controls.Add(Me.numRedoIndex)
        Me.pnlRedo.Controls.Add(Me.lblRedo)
        Me.pnlRedo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRedo.Location = New System.Drawing.Point(736, 3)
        Me.pnlRedo.Name = "pnlRedo"
        Me.pnlRedo.Size = New System.Drawing.Size(309, 19)
        Me.pnlRedo.TabIndex = 4
        '
        'numRedoIndex
        '
        Me.numRedoIndex.Location = New System.Drawing.Point(77, -2)
        Me.numRedoIndex.Name = "numRedoIndex"
        Me.numRedoIndex.ReadOnly = True
        Me.numRedoIndex.Size = New System.Drawing.Size(58, 23)
        Me.numRedoIndex.TabIndex = 1
        '
        'lblRedo
        '
        Me.lblRedo.AutoSize = True
        Me.lblRedo.Location = New System.Drawing.Point(3, 0)
        Me.lblRedo.Name = "lblRedo"
        Me.lblRedo.Size = New System.Drawing.Size(59, 15)
        Me.lblRedo.TabIndex = 0
        Me.lblRedo.Text = "First Redo"
        '
        'pnlUndo
        '
        Me.pnlUndo.Controls.Add(Me.numUndoIndex)
        Me.pnlUndo.Controls.Add(Me.lblUndo)
        Me.pnlUndo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlUndo.Location = New System.Drawing.Point(3, 3)
        Me.pnlUndo.Name = "pnlUndo"
        Me.pnlUndo.Size = New System.Drawing.Size(308, 19)
        Me.pnlUndo.TabIndex = 0
        '
        'numUndoIndex
        '
        Me.numUndoIndex.Location = New System.Drawing.Point(131, -3)
        Me.numUndoIndex.Name = "numUndoIndex"
        Me.numUndoIndex.ReadOnly = True
        Me.numUndoIndex.Size = New System.Drawing.Size(58, 23)
        Me.numUndoIndex.TabIndex = 1
        '
        'lblUndo
        '
        Me.lblUndo.AutoSize = True
        Me.lblUndo.Location = New System.Drawing.Point(3, 0)
        Me.lblUndo.Name = "lblUndo"
        Me.lblUndo.Size = New System.Drawing.Size(61, 15)
        Me.lblUndo.TabIndex = 0
        Me.lblUndo.Text = "First Undo"
        '
        'txtUndoProfile
        '
        Me.txtUndoProfile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtUndoProfile.Location = New System.Drawing.Point(3, 28)
        Me.txtUndoProfile.Multiline = True
        Me.txtUndoProfile.Name = "txtUndoProfile"
        Me.txtUndoProfile.ReadOnly = True
        Me.txtUndoProfile.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtUndoProfile.Size = New System.Drawing.Size(308, 423)
        Me.txtUndoProfile.TabIndex = 1
        Me.txtUndoProfile.WordWrap = False
        '
        'btnApplyProfile
        '
        Me.btnApplyProfile.Location = New System.Drawing.Point(414, 0)
        Me.btnApplyProfile.Name = "btnApplyProfile"
        Me.btnApplyProfile.Size = New System.Drawing.Size(102, 25)
        Me.btnApplyProfile.TabIndex = 1
        Me.btnApplyProfile.Text = "Apply to Editor"
        Me.btnApplyProfile.UseVisualStyleBackColor = True
        '
        'ProfileInspectorForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1048, 454)
        Me.Controls.Add(Me.btnApplyProfile)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "ProfileInspectorForm"
        Me.Text = "Profile Inspector"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.pnlRedo.ResumeLayout(False)
        Me.pnlRedo.PerformLayout()
        CType(Me.numRedoIndex, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlUndo.ResumeLayout(False)
        Me.pnlUndo.PerformLayout()
        CType(Me.numUndoIndex, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents txtCurrentProfile As TextBox
    Friend WithEvents lblCurrentProfile As Label
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents txtUndoProfile As TextBox
    Friend WithEvents pnlRedo As Panel
    Friend WithEvents numRedoIndex As NumericUpDown
    Friend WithEvents lblRedo As Label
    Friend WithEvents pnlUndo As Panel
    Friend WithEvents numUndoIndex As NumericUpDown
    Friend WithEvents lblUndo As Label
    Friend WithEvents txtRedoProfile As TextBox
    Friend WithEvents btnApplyProfile As Button
End Class
