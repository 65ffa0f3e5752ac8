<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TourForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TourForm))
        lblInstructions = New Label()
        btnCloseTour = New Button()
        SuspendLayout()
        ' 
        ' lblInstructions
        ' 
        lblInstructions.AutoSize = True
        lblInstructions.Location = New Point(21, 14)
        lblInstructions.Name = "lblInstructions"
        lblInstructions.Size = New Size(41, 15)
        lblInstructions.TabIndex = 0
        lblInstructions.Text = "Label1"
        ' 
        ' btnCloseTour
        ' 
        btnCloseTour.Location = New Point(662, 402)
        btnCloseTour.Name = "btnCloseTour"
        btnCloseTour.Size = New Size(124, 36)
        btnCloseTour.TabIndex = 1
        btnCloseTour.Text = "Close Tour"
        btnCloseTour.UseVisualStyleBackColor = True
        ' 
        ' TourForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Controls.Add(btnCloseTour)
        Controls.Add(lblInstructions)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MinimizeBox = False
        Name = "TourForm"
        Text = "MouseEyes Tour"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblInstructions As Label
    Friend WithEvents btnCloseTour As Button
End Class
