Imports VB = Microsoft.VisualBasic

Namespace ReportSelection
Partial Class AboutForm
    Inherits System.Windows.Forms.Form

    Const DIALOG_BUTTON_CLOSE As String = "&Close"
    Const DIALOG_BUTTON_START As String = "&Start"
    ''' <summary>
    ''' Read only in frmAbout_Load, so a value assigned after the form has loaded has no visible
    ''' effect.
    ''' </summary>
    Private dialogType As AppConstants.DialogButton

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdLicAgreement_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLicAgreement.Click
        My.Forms.frmLicense.ShowDialog()
    End Sub

    Private Sub cmdActivate_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdActivate.Click
        ' The license text is rebuilt after the check so the box reflects any global license
        ' fields that CheckEval updates.
        mGlob.CheckEval(True)
        ShowLicenseInfo()
    End Sub

    Private Sub cmdPurchase_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPurchase.Click
        ' Opens whatever address the button's Tag holds at click time; Load sets a default, and
        ' ShowLicenseInfo may replace it depending on the license type.
        System.Diagnostics.Process.Start("iexplore.exe", cmdPurchase.Tag)
    End Sub

    Private Sub frmAbout_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Matching the form's back color makes the license box blend into the dialog instead of
        ' looking like an input field.
        Me.txtLicenseInfo.BackColor = Me.BackColor

        Me.Text = "About Admin Report Kit for Windows Enterprise"

        ' setting default tag for purchase button
        Me.cmdPurchase.Tag = "http://www.northwindlabs.example"

        ' Dir returns an empty string when no file matches, so the button is enabled only when
        ' License.txt exists at that path; ShowLicenseInfo repeats this check after reactivation.
        Me.cmdLicAgreement.Enabled = Len(Dir(DomainTreeBuilder.ProgramFilePath("License.txt", True))) > 0

        Me.lblProductName.Text = "Admin Report Kit for Windows Enterprise" & vbNewLine & "Version: 9.0"
        lblCopyright.Text = "Copyright © 1999-2019 Northwind Labs Inc. All Rights Reserved."

        lblCopyright.Text = "Copyright © 1999-2019 Northwind Labs Inc. All Rights Reserved." & vbNewLine & "Email: support@northwindlabs.example   Web: www.northwindlabs.example"

        Me.txtProgramFolder.Text = DomainTreeBuilder.ProgramFilePath("", True)
        Me.txtApplicationFolder.Text = ARKWECommon.mGlob.RetrieveDataFromInstallState("ProgramData")

        ' Any other dialogType value leaves the caption and font set in the designer.
        If Me.dialogType = AppConstants.DialogButton.DialogButtonClose Then
            Me.cmdClose.Text = DIALOG_BUTTON_CLOSE
            Me.cmdClose.Font = New Font(Control.DefaultFont, FontStyle.Regular)
        ElseIf Me.dialogType = AppConstants.DialogButton.DialogButtonStart Then
            Me.cmdClose.Text = DIALOG_BUTTON_START
            Me.cmdClose.Font = New Font(Control.DefaultFont, FontStyle.Bold)
        End If

        ' Runs last so that its caption and Tag for the purchase button override the defaults set
        ' earlier in Load.
        ShowLicenseInfo()
    End Sub
    ''' <summary>
    ''' Branches are tested in order and the first match wins: a blank license type shows an error,
    ''' and type 0 or an expired flag shows the expiry notice before any type is examined, so an
    ''' expired evaluation never reaches the day-counter branches; a type matching no branch leaves
    ''' the box empty.
    ''' </summary>
    Private Sub ShowLicenseInfo()
        Dim temp As String

        ' Clearing is required because both SetLicenseInfo overloads append at the end of the
        ' existing text; without it, each Activate click would add a second copy of the license
        ' text.
        Me.txtLicenseInfo.Text = Nothing
        If mGlob.ISEmpty(Trim(ARKWECommon.mGlob.gstrLicenseType)) Then
            temp = "Unable to retrieve license information from the license files." & vbNewLine & vbNewLine & _
                     "Please uninstall and reinstall the application or contact technical support at support@northwindlabs.example with the product name and version for more information."
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp)
        ElseIf ARKWECommon.mGlob.gVssEvalType = 0 Or ARKWECommon.mGlob.gblnEvalExpired = True Then
            temp = "Your " & ARKWECommon.mGlob.gstrLicenseDisplayName & " has expired." + vbNewLine + vbNewLine
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Red)
            temp = "Please purchase the product to continue using the software by clicking the 'Purchase' button. " & vbNewLine + vbNewLine & "Click '" + "Activate" + "' button to activate the product if you have the valid license."
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp)
            Me.cmdPurchase.Text = "&Purchase..."
        ElseIf ARKWECommon.mGlob.gVssEvalType = ARKWECommon.mGlob.VSSEvalType.VssEvalTypeFull Or ARKWECommon.mGlob.gVssEvalType = ARKWECommon.mGlob.VSSEvalType.VssEvalTypeCorporate Then
            temp = "License Type: " & ARKWECommon.mGlob.gstrLicenseDisplayName & vbNewLine + vbNewLine & "This product is licensed to: " & ARKWECommon.mGlob.gstrCustomerName & vbNewLine + vbNewLine & ARKWECommon.mGlob.gstrLicenseDescription
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp)
            Me.cmdPurchase.Text = "&Upgrade..."
            Me.cmdPurchase.Tag = "http://www.northwindlabs.example"
        ElseIf ARKWECommon.mGlob.gVssEvalType = ARKWECommon.mGlob.VSSEvalType.VssEvalTypeFullFeature Then
            temp = "You are on day" + Space(1)
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Black)
            ' With day 7 and a maximum of 30, the five segments read "You are on day 7 of your 30
            ' day evaluation period." with only the two numbers in red.
            temp = VB.Format(ARKWECommon.mGlob.giNthEvalDay, "###")
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Red)
            temp = Space(1) & "of your" & Space(1)
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Black)
            temp = VB.Format(ARKWECommon.mGlob.giMaxEvalDays, "###")
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Red)
            temp = Space(1) & "day evaluation period."
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Black)

            temp = vbNewLine & vbNewLine & "License Type: " & ARKWECommon.mGlob.gstrLicenseDisplayName & vbNewLine + vbNewLine & "This NFR version is licensed to: " & ARKWECommon.mGlob.gstrCustomerName & vbNewLine + vbNewLine & ARKWECommon.mGlob.gstrLicenseDescription
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp)
            Me.cmdPurchase.Text = "&Purchase..."
            Me.cmdPurchase.Tag = "http://www.northwindlabs.example"
        ElseIf ARKWECommon.mGlob.gVssEvalType = ARKWECommon.mGlob.VSSEvalType.VssEvalTypeEval Then
            temp = "You are on day" + Space(1)
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Black)
            temp = VB.Format(ARKWECommon.mGlob.giNthEvalDay, "###")
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Red)
            temp = Space(1) & "of your" & Space(1)
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Black)
            temp = VB.Format(ARKWECommon.mGlob.giMaxEvalDays, "###")
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Red)
            temp = Space(1) & "day evaluation period."
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp, Color.Black)

            temp = "This evaluation version generates reports for a single domain only."
            ' temp is reused, so the single-domain sentence from the previous line ends up after
            ' the license description.
            temp = vbNewLine & vbNewLine & "License Type: " & ARKWECommon.mGlob.gstrLicenseDisplayName & vbNewLine + vbNewLine & ARKWECommon.mGlob.gstrLicenseDescription & Space(1) & temp
            Me.SetLicenseInfo(Me.txtLicenseInfo, temp)
            Me.cmdPurchase.Text = "&Purchase..."
            Me.cmdPurchase.Tag = "http://www.northwindlabs.example"
        End If
        ' Moves the caret back to the start so the box opens at the top of the text rather than at
        ' the last appended segment.
        Me.txtLicenseInfo.SelectionStart = 0
        Me.cmdLicAgreement.Enabled = Len(Dir(DomainTreeBuilder.ProgramFilePath("License.txt", True))) > 0
    End Sub
    ''' <summary>
    ''' Sets the color used for text inserted at the current caret or selection; it does not recolor
    ''' existing text.
    ''' </summary>
    Private Sub SetLicenseInfoColor(ByRef rtb As Object, ByRef pscolor As System.Drawing.Color)
        rtb.SelectionColor = pscolor
    End Sub
    ''' <summary>
    ''' Moves the caret to the end, sets the color and bold font, and inserts through SelectedText
    ''' so only the new run carries that formatting. It then returns to regular weight and
    ''' ControlText so the next segment starts plain. Because rtb is typed as Object these members
    ''' are resolved at run time, so the control passed in must expose SelectionStart,
    ''' SelectionColor, SelectionFont and SelectedText.
    ''' </summary>
    Private Sub SetLicenseInfo(ByRef rtb As Object, ByVal value As String, ByRef pscolor As System.Drawing.Color)
        rtb.SelectionStart = VB.Len(rtb.Text)
        rtb.SelectionColor = pscolor
        rtb.SelectionFont = New Drawing.Font(System.Windows.Forms.Control.DefaultFont, FontStyle.Bold)
        rtb.SelectedText = value
        rtb.SelectionStart = VB.Len(rtb.Text)
        rtb.SelectionFont = New Drawing.Font(System.Windows.Forms.Control.DefaultFont, FontStyle.Regular)
        Call SetLicenseInfoColor(rtb, System.Drawing.SystemColors.ControlText)
    End Sub

    ''' <summary>
    ''' Appends value at the end in regular weight and the default text color; ShowLicenseInfo uses
    ''' it for the message paragraphs between the colored runs.
    ''' </summary>
    Private Sub SetLicenseInfo(ByRef rtb As Object, ByVal value As String)
        rtb.SelectionFont = New Drawing.Font(System.Windows.Forms.Control.DefaultFont, FontStyle.Regular)
        rtb.SelectionColor = System.Drawing.SystemColors.ControlText
        rtb.SelectionStart = VB.Len(rtb.Text)
        rtb.SelectedText = value
        rtb.SelectionStart = VB.Len(rtb.Text)
    End Sub

    ''' <summary>
    ''' Write-only, and it must be set before the form is shown because only frmAbout_Load reads the
    ''' stored value.
    ''' </summary>
    Public WriteOnly Property DialogButtonStyle() As AppConstants.DialogButton
        Set(ByVal value As AppConstants.DialogButton)
            Me.dialogType = value
        End Set
    End Property

    Private Sub lblProgramFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _lblProgramFolder.Click

    End Sub

    Private Sub lblApplicationFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _lblApplicationFolder.Click

    End Sub
End Class
End Namespace
