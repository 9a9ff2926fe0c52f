Namespace Questionaire
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WQuestionaire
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WQuestionaire))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.c_cbReasons = New System.Windows.Forms.ComboBox()
        Me.c_lblUninstalReason = New System.Windows.Forms.Label()
        Me.c_tbOtherReasons = New System.Windows.Forms.TextBox()
        Me.c_tbSuggestions = New System.Windows.Forms.TextBox()
        Me.c_cbSendUsageStats = New System.Windows.Forms.CheckBox()
        Me.c_gbOtherUninstallReason = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.c_gbOtherUninstallReason.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(319, 349)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(320, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(174, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(131, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Don't Send Answers"
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(13, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(133, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "Send Answers "
        '
        'c_cbReasons
        '
        Me.c_cbReasons.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbReasons.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_cbReasons.FormattingEnabled = True
        Me.c_cbReasons.Location = New System.Drawing.Point(180, 131)
        Me.c_cbReasons.Name = "c_cbReasons"
        Me.c_cbReasons.Size = New System.Drawing.Size(449, 23)
        Me.c_cbReasons.TabIndex = 1
        '
        'c_lblUninstalReason
        '
        Me.c_lblUninstalReason.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_lblUninstalReason.Location = New System.Drawing.Point(12, 122)
        Me.c_lblUninstalReason.Name = "c_lblUninstalReason"
        Me.c_lblUninstalReason.Size = New System.Drawing.Size(162, 39)
        Me.c_lblUninstalReason.TabIndex = 2
        Me.c_lblUninstalReason.Text = "Main reason you didn't want to keep Wasp Pad"
        Me.c_lblUninstalReason.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_tbOtherReasons
        '
        Me.c_tbOtherReasons.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_tbOtherReasons.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_tbOtherReasons.Location = New System.Drawing.Point(3, 17)
        Me.c_tbOtherReasons.Multiline = True
        Me.c_tbOtherReasons.Name = "c_tbOtherReasons"
        Me.c_tbOtherReasons.Size = New System.Drawing.Size(611, 58)
        Me.c_tbOtherReasons.TabIndex = 3
        '
        'c_tbSuggestions
        '
        Me.c_tbSuggestions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_tbSuggestions.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_tbSuggestions.Location = New System.Drawing.Point(3, 17)
        Me.c_tbSuggestions.Multiline = True
        Me.c_tbSuggestions.Name = "c_tbSuggestions"
        Me.c_tbSuggestions.Size = New System.Drawing.Size(611, 59)
        Me.c_tbSuggestions.TabIndex = 3
        '
        'c_cbSendUsageStats
        '
        Me.c_cbSendUsageStats.Checked = True
        Me.c_cbSendUsageStats.CheckState = System.Windows.Forms.CheckState.Checked
        Me.c_cbSendUsageStats.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_cbSendUsageStats.Location = New System.Drawing.Point(12, 327)
        Me.c_cbSendUsageStats.Name = "c_cbSendUsageStats"
        Me.c_cbSendUsageStats.Size = New System.Drawing.Size(320, 72)
        Me.c_cbSendUsageStats.TabIndex = 4
        Me.c_cbSendUsageStats.Text = "Keep this checked if you are willing to transmit usage statistics with your answe" & _
            "rs.   No content is sent, just stuff like how often you started the application e" & _
            "tc."
        Me.c_cbSendUsageStats.UseVisualStyleBackColor = True
        '
        'c_gbOtherUninstallReason
        '
        Me.c_gbOtherUninstallReason.Controls.Add(Me.c_tbOtherReasons)
        Me.c_gbOtherUninstallReason.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_gbOtherUninstallReason.ForeColor = System.Drawing.Color.Black
        Me.c_gbOtherUninstallReason.Location = New System.Drawing.Point(12, 168)
        Me.c_gbOtherUninstallReason.Name = "c_gbOtherUninstallReason"
        Me.c_gbOtherUninstallReason.Size = New System.Drawing.Size(617, 78)
        Me.c_gbOtherUninstallReason.TabIndex = 5
        Me.c_gbOtherUninstallReason.TabStop = False
        Me.c_gbOtherUninstallReason.Text = "Other reasons for not keeping Wasp Pad"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.c_tbSuggestions)
        Me.GroupBox2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.GroupBox2.ForeColor = System.Drawing.Color.Black
        Me.GroupBox2.Location = New System.Drawing.Point(12, 252)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(617, 79)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Any features you might have wanted, or advice you want to give."
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(20, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(614, 33)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Please, Please, Please help us improve our product."
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.White
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(26, 45)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(607, 74)
        Me.TextBox1.TabIndex = 7
        Me.TextBox1.Text = resources.GetString("TextBox1.Text")
        '
        'WQuestionaire
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(651, 390)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.c_gbOtherUninstallReason)
        Me.Controls.Add(Me.c_cbSendUsageStats)
        Me.Controls.Add(Me.c_lblUninstalReason)
        Me.Controls.Add(Me.c_cbReasons)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WQuestionaire"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Feedback"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.c_gbOtherUninstallReason.ResumeLayout(False)
        Me.c_gbOtherUninstallReason.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents c_cbReasons As System.Windows.Forms.ComboBox
    Friend WithEvents c_lblUninstalReason As System.Windows.Forms.Label
    Friend WithEvents c_tbOtherReasons As System.Windows.Forms.TextBox
    Friend WithEvents c_tbSuggestions As System.Windows.Forms.TextBox
    Friend WithEvents c_cbSendUsageStats As System.Windows.Forms.CheckBox
    Friend WithEvents c_gbOtherUninstallReason As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox

End Class
End Namespace
