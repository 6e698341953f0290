<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TextureForm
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkShowFloor = New System.Windows.Forms.CheckBox()
        Me.chkShowTexture = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkShowFloor)
        Me.GroupBox1.Controls.Add(Me.chkShowTexture)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(200, 74)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Texture"
        '
        'chkShowFloor
        '
        Me.chkShowFloor.AutoSize = True
        Me.chkShowFloor.Location = New System.Drawing.Point(12, 20)
        Me.chkShowFloor.Name = "chkShowFloor"
        Me.chkShowFloor.Size = New System.Drawing.Size(78, 17)
        Me.chkShowFloor.TabIndex = 0
        Me.chkShowFloor.Text = "Show floor"
        Me.chkShowFloor.UseVisualStyleBackColor = True
        '
        'chkShowTexture
        '
        Me.chkShowTexture.AutoSize = True
        Me.chkShowTexture.Location = New System.Drawing.Point(12, 44)
        Me.chkShowTexture.Name = "chkShowTexture"
        Me.chkShowTexture.Size = New System.Drawing.Size(142, 17)
        Me.chkShowTexture.TabIndex = 1
        Me.chkShowTexture.Text = "Show reflection texture"
        Me.chkShowTexture.UseVisualStyleBackColor = True
        '
        'TextureForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(218, 90)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Name = "TextureForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "TextureForm"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkShowFloor As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowTexture As System.Windows.Forms.CheckBox
End Class
