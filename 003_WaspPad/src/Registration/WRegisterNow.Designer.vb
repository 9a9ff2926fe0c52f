Namespace Registration
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WRegisterNow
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
		Me.Label3 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.c_lblWhereHear = New System.Windows.Forms.Label
		Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
		Me.OK_Button = New System.Windows.Forms.Button
		Me.Cancel_Button = New System.Windows.Forms.Button
		Me.c_tbEmail = New System.Windows.Forms.TextBox
		Me.c_cbReferredFrom = New System.Windows.Forms.ComboBox
		Me.PictureBox2 = New System.Windows.Forms.PictureBox
		Me.c_tbPurpose = New System.Windows.Forms.TextBox
		Me.Label1 = New System.Windows.Forms.Label
		Me.c_cbDownloadReasons = New System.Windows.Forms.ComboBox
		Me.c_lblDownloadReason = New System.Windows.Forms.Label
		Me.TableLayoutPanel1.SuspendLayout()
		CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'Label3
		'
		Me.Label3.BackColor = System.Drawing.Color.Transparent
		Me.Label3.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
		Me.Label3.Location = New System.Drawing.Point(12, 188)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(319, 33)
		Me.Label3.TabIndex = 8
		Me.Label3.Text = "Email address. (If you want to receive the occasional email about our products.)"
		Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'Label2
		'
		Me.Label2.BackColor = System.Drawing.Color.Transparent
		Me.Label2.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
		Me.Label2.Location = New System.Drawing.Point(12, 9)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(457, 23)
		Me.Label2.TabIndex = 8
		Me.Label2.Text = "Please help us by answering these few questions."
		'
		'c_lblWhereHear
		'
		Me.c_lblWhereHear.BackColor = System.Drawing.Color.Transparent
		Me.c_lblWhereHear.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
		Me.c_lblWhereHear.Location = New System.Drawing.Point(12, 45)
		Me.c_lblWhereHear.Name = "c_lblWhereHear"
		Me.c_lblWhereHear.Size = New System.Drawing.Size(319, 23)
		Me.c_lblWhereHear.TabIndex = 8
		Me.c_lblWhereHear.Text = "Where did you hear about WaspPad?"
		Me.c_lblWhereHear.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'TableLayoutPanel1
		'
		Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TableLayoutPanel1.ColumnCount = 2
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
		Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
		Me.TableLayoutPanel1.Location = New System.Drawing.Point(358, 239)
		Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
		Me.TableLayoutPanel1.RowCount = 1
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.TableLayoutPanel1.Size = New System.Drawing.Size(208, 29)
		Me.TableLayoutPanel1.TabIndex = 0
		'
		'OK_Button
		'
		Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
		Me.OK_Button.Location = New System.Drawing.Point(3, 3)
		Me.OK_Button.Name = "OK_Button"
		Me.OK_Button.Size = New System.Drawing.Size(98, 23)
		Me.OK_Button.TabIndex = 0
		Me.OK_Button.Text = "Register Now"
		'
		'Cancel_Button
		'
		Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
		Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Cancel_Button.Location = New System.Drawing.Point(107, 3)
		Me.Cancel_Button.Name = "Cancel_Button"
		Me.Cancel_Button.Size = New System.Drawing.Size(98, 23)
		Me.Cancel_Button.TabIndex = 1
		Me.Cancel_Button.Text = "Cancel"
		'
		'c_tbEmail
		'
		Me.c_tbEmail.Location = New System.Drawing.Point(340, 195)
		Me.c_tbEmail.Name = "c_tbEmail"
		Me.c_tbEmail.Size = New System.Drawing.Size(223, 20)
		Me.c_tbEmail.TabIndex = 6
		'
		'c_cbReferredFrom
		'
		Me.c_cbReferredFrom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.c_cbReferredFrom.FormattingEnabled = True
		Me.c_cbReferredFrom.Location = New System.Drawing.Point(340, 47)
		Me.c_cbReferredFrom.Name = "c_cbReferredFrom"
		Me.c_cbReferredFrom.Size = New System.Drawing.Size(223, 21)
		Me.c_cbReferredFrom.TabIndex = 11
		'
		'PictureBox2
		'
		Me.PictureBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.PictureBox2.Image = My.Resources.Resources.FullSponsorLogo
		Me.PictureBox2.Location = New System.Drawing.Point(3, 255)
		Me.PictureBox2.Name = "PictureBox2"
		Me.PictureBox2.Size = New System.Drawing.Size(200, 19)
		Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
		Me.PictureBox2.TabIndex = 7
		Me.PictureBox2.TabStop = False
		'
		'c_tbPurpose
		'
		Me.c_tbPurpose.Location = New System.Drawing.Point(340, 96)
		Me.c_tbPurpose.Name = "c_tbPurpose"
		Me.c_tbPurpose.Size = New System.Drawing.Size(223, 20)
		Me.c_tbPurpose.TabIndex = 12
		'
		'Label1
		'
		Me.Label1.BackColor = System.Drawing.Color.Transparent
		Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(14, 87)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(317, 36)
		Me.Label1.TabIndex = 8
		Me.Label1.Text = "For what purpose do you need a database for? (personal management, notest etc.) "
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'c_cbDownloadReasons
		'
		Me.c_cbDownloadReasons.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.c_cbDownloadReasons.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
		Me.c_cbDownloadReasons.FormattingEnabled = True
		Me.c_cbDownloadReasons.Location = New System.Drawing.Point(340, 144)
		Me.c_cbDownloadReasons.Name = "c_cbDownloadReasons"
		Me.c_cbDownloadReasons.Size = New System.Drawing.Size(223, 23)
		Me.c_cbDownloadReasons.TabIndex = 13
		'
		'c_lblDownloadReason
		'
		Me.c_lblDownloadReason.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
		Me.c_lblDownloadReason.Location = New System.Drawing.Point(9, 132)
		Me.c_lblDownloadReason.Name = "c_lblDownloadReason"
		Me.c_lblDownloadReason.Size = New System.Drawing.Size(322, 45)
		Me.c_lblDownloadReason.TabIndex = 14
		Me.c_lblDownloadReason.Text = "What - if anything - is your main dissatisfaction with contemporary note pads."
		Me.c_lblDownloadReason.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'WRegisterNow
		'
		Me.AcceptButton = Me.OK_Button
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.Color.White
		Me.CancelButton = Me.Cancel_Button
		Me.ClientSize = New System.Drawing.Size(578, 280)
		Me.Controls.Add(Me.c_cbDownloadReasons)
		Me.Controls.Add(Me.c_lblDownloadReason)
		Me.Controls.Add(Me.c_tbPurpose)
		Me.Controls.Add(Me.c_cbReferredFrom)
		Me.Controls.Add(Me.PictureBox2)
		Me.Controls.Add(Me.c_lblWhereHear)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.c_tbEmail)
		Me.Controls.Add(Me.TableLayoutPanel1)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "WRegisterNow"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Instant Online Registeration"
		Me.TableLayoutPanel1.ResumeLayout(False)
		CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
	Friend WithEvents OK_Button As System.Windows.Forms.Button
	Friend WithEvents Cancel_Button As System.Windows.Forms.Button
	Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
	Friend WithEvents c_tbEmail As System.Windows.Forms.TextBox
	Friend WithEvents c_cbReferredFrom As System.Windows.Forms.ComboBox
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents c_lblWhereHear As System.Windows.Forms.Label
	Friend WithEvents c_tbPurpose As System.Windows.Forms.TextBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents c_cbDownloadReasons As System.Windows.Forms.ComboBox
	Friend WithEvents c_lblDownloadReason As System.Windows.Forms.Label

End Class
End Namespace
