' Backs a WPF page where the user turns exporting on or off, picks a target folder and sets up
' e-mail delivery of the export. The mail server, sender, subject and body are shared fields of
' mGlob. The additional-settings dialog is filled from those fields and writes them back only when
' it is closed with OK. The page's To-address box is passed through the dialog and back. Checkbox
' handlers enable or disable the export and e-mail controls, and a folder can be chosen either
' through the Windows Forms folder dialog or through a shell-API wrapper that returns a plain path
' string.
Imports System
Imports System.Windows.Controls
Imports System.Xaml
Imports System.Windows
Imports Pelvera.Hyper_V.Reporting
Imports Pelvera.Hyper_V.Common
Imports Hyper_V_Suite_Common

Partial Public Class pgExport
  ''' <summary>
  ''' One dialog instance is kept for the page's lifetime, so values typed into it stay in its boxes
  ''' between openings, which lets the Create-mode branch below test whether they are still empty.
  ''' </summary>
  Dim objScheduledTask As New ScheduledTask
  Dim objAdditionalMailSettings As New frmAdditionalMailSettings
  Dim objMailSettings As New frmAdditionalMailSettings

  Public Sub New()
    InitializeComponent()
    AddHandler btncheckname.Click, AddressOf btncheckname_Click
  End Sub

  ''' <summary>
  ''' Handles both Checked and Unchecked, so one method mirrors the checkbox state onto the panel;
  ''' the Nothing checks cover the event firing while the XAML is still being loaded, before
  ''' ExportPanel exists.
  ''' </summary>
  Private Sub chkExport_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkExport.Unchecked, chkExport.Checked
    Try
      If chkExport.IsChecked Then
        If Not IsNothing(ExportPanel) Then
          ExportPanel.IsEnabled = True
        End If
      Else
        If Not IsNothing(ExportPanel) Then
          ExportPanel.IsEnabled = False
        End If
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' configures the settings to send to the mail server
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Sub cmdAdditionalSettings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAdditionalSettings.Click
    Try
      Dim ret As System.Windows.Forms.DialogResult

      ' Outside Create mode the dialog is always refilled from the mGlob values, replacing
      ' whatever it held; the To address travels through the dialog's txtPort box and is copied
      ' back trimmed on OK.
      If objScheduledTask.Mode <> "Create" Then
        objAdditionalMailSettings.txtMailserver.Text = Hyper_V_Suite_Common.mGlob.strmailserver
        objAdditionalMailSettings.txtFromAddress.Text = Hyper_V_Suite_Common.mGlob.strfromaddress
        objAdditionalMailSettings.txtSubject.Text = Hyper_V_Suite_Common.mGlob.strmailsubject
        objAdditionalMailSettings.RichTextMailbody.Text = Hyper_V_Suite_Common.mGlob.strmailbody
        objAdditionalMailSettings.txtPort.Text = txtToAddress.Text.Trim
        ret = objAdditionalMailSettings.ShowDialog()
        If ret = System.Windows.Forms.DialogResult.OK Then
          Hyper_V_Suite_Common.mGlob.strmailbody = objAdditionalMailSettings.RichTextMailbody.Text
          Hyper_V_Suite_Common.mGlob.strmailsubject = objAdditionalMailSettings.txtSubject.Text
          Hyper_V_Suite_Common.mGlob.strfromaddress = objAdditionalMailSettings.txtFromAddress.Text
          Hyper_V_Suite_Common.mGlob.strmailserver = objAdditionalMailSettings.txtMailserver.Text
          txtToAddress.Text = objAdditionalMailSettings.txtPort.Text.Trim
        End If
      Else
        ' In Create mode, an empty server or sender first triggers GetPreviousSettings with those
        ' two boxes; only if one is still empty are all four fields reset from mGlob, otherwise
        ' the dialog keeps its own contents.
        If objAdditionalMailSettings.txtMailserver.Text = "" Or objAdditionalMailSettings.txtFromAddress.Text = "" Then
          mGlob.GetPreviousSettings(objAdditionalMailSettings.txtMailserver.Text, objAdditionalMailSettings.txtFromAddress.Text)
        End If

        If objAdditionalMailSettings.txtMailserver.Text = "" Or objAdditionalMailSettings.txtFromAddress.Text = "" Then
          objAdditionalMailSettings.RichTextMailbody.Text = Hyper_V_Suite_Common.mGlob.strmailbody
          objAdditionalMailSettings.txtSubject.Text = Hyper_V_Suite_Common.mGlob.strmailsubject
          objAdditionalMailSettings.txtFromAddress.Text = Hyper_V_Suite_Common.mGlob.strfromaddress
          objAdditionalMailSettings.txtMailserver.Text = Hyper_V_Suite_Common.mGlob.strmailserver
        End If
        objAdditionalMailSettings.txtPort.Text = txtToAddress.Text.Trim
        ret = objAdditionalMailSettings.ShowDialog()
        ' Cancel leaves the mGlob values and the To address unchanged.
        If ret = System.Windows.Forms.DialogResult.OK Then
          Hyper_V_Suite_Common.mGlob.strmailbody = objAdditionalMailSettings.RichTextMailbody.Text
          Hyper_V_Suite_Common.mGlob.strmailsubject = objAdditionalMailSettings.txtSubject.Text
          Hyper_V_Suite_Common.mGlob.strfromaddress = objAdditionalMailSettings.txtFromAddress.Text
          Hyper_V_Suite_Common.mGlob.strmailserver = objAdditionalMailSettings.txtMailserver.Text
          txtToAddress.Text = objAdditionalMailSettings.txtPort.Text.Trim
        End If
      End If
    Catch ex As Exception
      ' Err.Number and Err.Description reflect the caught exception, so the log receives its code
      ' and message under this page and method name.
      Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ScheduleExport", "cmdAdditionalSettings_Click")
    End Try

  End Sub


  Private Sub chkEmail_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkEmail.Checked
    stkEmail.IsEnabled = True
    chkcompress.IsEnabled = True
  End Sub


  Private Sub chkEmail_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkEmail.Unchecked
    stkEmail.IsEnabled = False
    chkcompress.IsEnabled = False
  End Sub

  Private Sub cmdBrowsePath_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBrowsePath.Click
    Try
      Dim objbrowser As New System.Windows.Forms.FolderBrowserDialog

      If objbrowser.ShowDialog = System.Windows.Forms.DialogResult.OK Then
        txtExportPath.Text = objbrowser.SelectedPath
      End If
      ' Dispose is reached only when ShowDialog returns without throwing; any exception is
      ' swallowed and the path box keeps its previous text.
      objbrowser.Dispose()
    Catch ex As Exception
    End Try
  End Sub

  '''<summary>
  ''' Function for getting the folder name
  '''</summary>
  Public Function ActivateDlg(ByRef hWindow As Integer)
    Dim bi As Hyper_V_Suite_Common.mGlob.BrowseInfo
    Dim pathid As Integer
    Dim path As String = ""
    Dim tmp As Short
    bi.hWndOwner = hWindow
    '' Set the flags to reflect the information to be displayed
    bi.ulFlags = Hyper_V_Suite_Common.mGlob.BIF_RETURNONLYFSDIRS
    ' SHBrowseForFolder returns an item ID list pointer, or 0 when the user cancels, in which case
    ' an empty string is returned.
    pathid = mGlob.SHBrowseForFolder(bi) ' Invoke the browser
    If pathid = 0 Then
      Return ""
    End If
    ' The 260-character null-filled buffer matches the shell's MAX_PATH limit for
    ' SHGetPathFromIDList to write into; the ID list is then freed with CoTaskMemFree and the text
    ' is cut at the first null, e.g. "C:\Exports" puts the null at position 11, so Left keeps 10
    ' characters.
    path = New String(Chr(0), 260)
    mGlob.SHGetPathFromIDList(pathid, path)
    mGlob.CoTaskMemFree(pathid)
    tmp = InStr(path, Chr(0))
    If tmp <> 0 Then path = Left(path, tmp - 1)
    ActivateDlg = path
  End Function

End Class
