<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WPrintOptions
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
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WPrintOptions))
      Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
      Me.OK_Button = New System.Windows.Forms.Button()
      Me.Cancel_Button = New System.Windows.Forms.Button()
      Me.c_cbOnlyVisibleNodes = New System.Windows.Forms.CheckBox()
      Me.c_cbShowExtenders = New System.Windows.Forms.CheckBox()
      Me.c_btnPageSettings = New System.Windows.Forms.Button()
      Me.PictureBox1 = New System.Windows.Forms.PictureBox()
      Me.TableLayoutPanel1.SuspendLayout()
      CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
      Me.SuspendLayout()
      '
      'TableLayoutPanel1
      '
      Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.TableLayoutPanel1.ColumnCount = 2
      Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
      Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
      Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
      Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
      Me.TableLayoutPanel1.Location = New System.Drawing.Point(277, 108)
      Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
      Me.TableLayoutPanel1.RowCount = 1
      Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
      Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
      Me.TableLayoutPanel1.TabIndex = 0
      '
      'OK_Button
      '
      Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
      Me.OK_Button.Location = New System.Drawing.Point(3, 3)
      Me.OK_Button.Name = "OK_Button"
      Me.OK_Button.Size = New System.Drawing.Size(67, 23)
      Me.OK_Button.TabIndex = 0
      Me.OK_Button.Text = "OK"
      '
      'Cancel_Button
      '
      Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
      Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
      Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
      Me.Cancel_Button.Name = "Cancel_Button"
      Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
      Me.Cancel_Button.TabIndex = 1
      Me.Cancel_Button.Text = "Cancel"
      '
      'c_cbOnlyVisibleNodes
      '
      Me.c_cbOnlyVisibleNodes.AutoSize = True
      Me.c_cbOnlyVisibleNodes.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbOnlyVisibleNodes.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_cbOnlyVisibleNodes.Location = New System.Drawing.Point(75, 48)
      Me.c_cbOnlyVisibleNodes.Name = "c_cbOnlyVisibleNodes"
      Me.c_cbOnlyVisibleNodes.Size = New System.Drawing.Size(192, 20)
      Me.c_cbOnlyVisibleNodes.TabIndex = 1
      Me.c_cbOnlyVisibleNodes.Text = "Print Only the Visible Nodes"
      Me.c_cbOnlyVisibleNodes.UseVisualStyleBackColor = True
      '
      'c_cbShowExtenders
      '
      Me.c_cbShowExtenders.AutoSize = True
      Me.c_cbShowExtenders.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbShowExtenders.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_cbShowExtenders.Location = New System.Drawing.Point(139, 74)
      Me.c_cbShowExtenders.Name = "c_cbShowExtenders"
      Me.c_cbShowExtenders.Size = New System.Drawing.Size(128, 20)
      Me.c_cbShowExtenders.TabIndex = 1
      Me.c_cbShowExtenders.Text = "Show Expanders"
      Me.c_cbShowExtenders.UseVisualStyleBackColor = True
      '
      'c_btnPageSettings
      '
      Me.c_btnPageSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_btnPageSettings.Location = New System.Drawing.Point(144, 12)
      Me.c_btnPageSettings.Name = "c_btnPageSettings"
      Me.c_btnPageSettings.Size = New System.Drawing.Size(123, 30)
      Me.c_btnPageSettings.TabIndex = 2
      Me.c_btnPageSettings.Text = "Page Settings"
      Me.c_btnPageSettings.UseVisualStyleBackColor = True
      '
      'PictureBox1
      '
      Me.PictureBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
      Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
      Me.PictureBox1.Location = New System.Drawing.Point(4, 118)
      Me.PictureBox1.Name = "PictureBox1"
      Me.PictureBox1.Size = New System.Drawing.Size(200, 19)
      Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
      Me.PictureBox1.TabIndex = 5
      Me.PictureBox1.TabStop = False
      '
      'WPrintOptions
      '
      Me.AcceptButton = Me.OK_Button
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackColor = System.Drawing.Color.White
      Me.CancelButton = Me.Cancel_Button
      Me.ClientSize = New System.Drawing.Size(426, 140)
      Me.Controls.Add(Me.PictureBox1)
      Me.Controls.Add(Me.c_btnPageSettings)
      Me.Controls.Add(Me.c_cbShowExtenders)
      Me.Controls.Add(Me.c_cbOnlyVisibleNodes)
      Me.Controls.Add(Me.TableLayoutPanel1)
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "WPrintOptions"
      Me.ShowInTaskbar = False
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
      Me.Text = "Print Options"
      Me.TableLayoutPanel1.ResumeLayout(False)
      CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
      Me.ResumeLayout(False)
      Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents c_cbOnlyVisibleNodes As System.Windows.Forms.CheckBox
    Friend WithEvents c_cbShowExtenders As System.Windows.Forms.CheckBox
    Friend WithEvents c_btnPageSettings As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox

End Class
