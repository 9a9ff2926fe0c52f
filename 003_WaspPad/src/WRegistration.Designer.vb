<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WRegistration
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
      Dim Label2 As System.Windows.Forms.Label
      Dim PictureBox1 As System.Windows.Forms.PictureBox
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WRegistration))
      Me.Label1 = New System.Windows.Forms.Label()
      Me.c_btnSkipRegistration = New System.Windows.Forms.Button()
      Me.c_btnRegisterNow = New System.Windows.Forms.Button()
      Me.Panel2 = New System.Windows.Forms.Panel()
      Me.PictureBox2 = New System.Windows.Forms.PictureBox()
      Label2 = New System.Windows.Forms.Label()
      PictureBox1 = New System.Windows.Forms.PictureBox()
      CType(PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.Panel2.SuspendLayout()
      CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.SuspendLayout()
      '
      'Label2
      '
      Label2.BackColor = System.Drawing.Color.Transparent
      Label2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
      Label2.Location = New System.Drawing.Point(100, 54)
      Label2.Name = "Label2"
      Label2.Size = New System.Drawing.Size(347, 32)
      Label2.TabIndex = 3
      Label2.Text = "Registering lets us know how many people are downloading and installing WaspPad."
      '
      'PictureBox1
      '
      PictureBox1.Image = My.Resources.Resources.PictureLogoOnly
      PictureBox1.Location = New System.Drawing.Point(12, 7)
      PictureBox1.Name = "PictureBox1"
      PictureBox1.Size = New System.Drawing.Size(82, 88)
      PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
      PictureBox1.TabIndex = 6
      PictureBox1.TabStop = False
      '
      'Label1
      '
      Me.Label1.AutoSize = True
      Me.Label1.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label1.Location = New System.Drawing.Point(98, 18)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(173, 24)
      Me.Label1.TabIndex = 1
      Me.Label1.Text = "Free Registration"
      '
      'c_btnSkipRegistration
      '
      Me.c_btnSkipRegistration.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.c_btnSkipRegistration.Location = New System.Drawing.Point(351, 108)
      Me.c_btnSkipRegistration.Name = "c_btnSkipRegistration"
      Me.c_btnSkipRegistration.Size = New System.Drawing.Size(97, 23)
      Me.c_btnSkipRegistration.TabIndex = 0
      Me.c_btnSkipRegistration.Text = "Don't Register"
      Me.c_btnSkipRegistration.UseVisualStyleBackColor = True
      '
      'c_btnRegisterNow
      '
      Me.c_btnRegisterNow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.c_btnRegisterNow.Location = New System.Drawing.Point(248, 108)
      Me.c_btnRegisterNow.Name = "c_btnRegisterNow"
      Me.c_btnRegisterNow.Size = New System.Drawing.Size(97, 23)
      Me.c_btnRegisterNow.TabIndex = 0
      Me.c_btnRegisterNow.Text = "Register Now"
      Me.c_btnRegisterNow.UseVisualStyleBackColor = True
      '
      'Panel2
      '
      Me.Panel2.BackColor = System.Drawing.Color.White
      Me.Panel2.Controls.Add(Me.PictureBox2)
      Me.Panel2.Controls.Add(Label2)
      Me.Panel2.Controls.Add(PictureBox1)
      Me.Panel2.Controls.Add(Me.c_btnRegisterNow)
      Me.Panel2.Controls.Add(Me.c_btnSkipRegistration)
      Me.Panel2.Controls.Add(Me.Label1)
      Me.Panel2.Location = New System.Drawing.Point(12, 12)
      Me.Panel2.Name = "Panel2"
      Me.Panel2.Size = New System.Drawing.Size(454, 136)
      Me.Panel2.TabIndex = 0
      '
      'PictureBox2
      '
      Me.PictureBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
      Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
      Me.PictureBox2.Location = New System.Drawing.Point(3, 108)
      Me.PictureBox2.Name = "PictureBox2"
      Me.PictureBox2.Size = New System.Drawing.Size(200, 19)
      Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
      Me.PictureBox2.TabIndex = 5
      Me.PictureBox2.TabStop = False
      '
      'WRegistration
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(68, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(203, Byte), Integer))
      Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
      Me.ClientSize = New System.Drawing.Size(478, 161)
      Me.ControlBox = False
      Me.Controls.Add(Me.Panel2)
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "WRegistration"
      Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
      Me.TopMost = True
      CType(PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
      Me.Panel2.ResumeLayout(False)
      Me.Panel2.PerformLayout()
      CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
      Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents c_btnSkipRegistration As System.Windows.Forms.Button
    Friend WithEvents c_btnRegisterNow As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
End Class
