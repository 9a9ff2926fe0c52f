''' <summary>
''' A dialog form that shows two print checkboxes as Boolean properties and lets the user edit the
''' page setup held by the Main instance passed to its constructor. The OK and Cancel buttons set
''' DialogResult and close the form, so a caller of ShowDialog reads the properties after it returns
''' OK. Page setup works on Main's own settings object and, on OK, asks Main to save them.
''' </summary>
Friend Class WPrintOptions

  ''' <summary>
  ''' Must not be Nothing when ShowPageSettingDialog runs, since that method reads m_PageSettings
  ''' through it before any check.
  ''' </summary>
  Dim m_main As Main


  '-----------------------------------------------------------------------------------------------
  Public Sub New(ByVal main As Main)
    m_main = main
    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  '-----------------------------------------------------------------------------------------------
  Public Sub ShowPageSettingDialog()
    Dim PGSetupDlg As New PageSetupDialog
    PGSetupDlg.EnableMetric = True
    ' On OK the dialog writes into Main's own PageSettings object, so the new values apply to
    ' later printing and saving only stores them.
    PGSetupDlg.PageSettings = m_main.m_PageSettings
    PGSetupDlg.PrinterSettings = m_main.m_PageSettings.PrinterSettings

    ' Passing the containing form as owner keeps the dialog modal over it.
    If PGSetupDlg.ShowDialog(Me.FindForm()) = Windows.Forms.DialogResult.OK Then
      If Not m_main Is Nothing Then
        m_main.SavePageAndPrintSettingsToRegistry()
      End If

    End If
  End Sub

  '-----------------------------------------------------------------------------------------------
  Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
    ' Setting DialogResult lets a ShowDialog caller tell OK from Cancel before reading the
    ' properties.
    Me.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.Close()
  End Sub

  '-----------------------------------------------------------------------------------------------
  Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
    Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

  Private Sub WPrintOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

  End Sub

  '-----------------------------------------------------------------------------------------------
  Property p_bOnlyVisibleNodes() As Boolean
    Get
      ' The value lives only in the checkbox, so it lasts only as long as this form instance.
      Return c_cbOnlyVisibleNodes.Checked
    End Get
    Set(ByVal Value As Boolean)
      c_cbOnlyVisibleNodes.Checked = Value
    End Set
  End Property

  '-----------------------------------------------------------------------------------------------
  Property p_bShowExpanders() As Boolean
    Get
      Return c_cbShowExtenders.Checked
    End Get
    Set(ByVal Value As Boolean)
      c_cbShowExtenders.Checked = Value
    End Set
  End Property

  '-----------------------------------------------------------------------------------------------
  Private Sub c_btnPageSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnPageSettings.Click
    ' Reuses the public method, so the button and outside callers get the same dialog and saving
    ' step.
    ShowPageSettingDialog()
  End Sub
End Class
