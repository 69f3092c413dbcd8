Namespace NorbeVo
''' <summary>
''' The scan profile calls the dialogs make through NorbeVo.ScanProfile, each opening the profile
''' store of the data folder they are given.
''' </summary>
Public Module mScanProfiles

    Private Const MODULE_NAME As String = "NorbeVo-mScanProfiles"

    ''' <summary>The saved profile names as an array, Nothing when there are none.</summary>
    Public Function GetSavedProfiles(ByRef varProfiles As Object, ByVal strErrorLogFile As String, ByVal strDataPath As String) As Boolean
        Dim objScanProfile As New ScanProfile
        If Not objScanProfile.Initialize(strDataPath, strErrorLogFile) Then Return False
        Return objScanProfile.GetSavedProfiles(varProfiles)
    End Function

    Public Function GetDomainListForScanProfile(ByVal strProfileName As String, ByRef varDomainList As Object, ByRef varEntriesRead As Object, ByVal strDataPath As String, ByVal strErrorLogFile As String) As Boolean
        Dim objScanProfile As New ScanProfile
        If Not objScanProfile.Initialize(strDataPath, strErrorLogFile) Then Return False
        Return objScanProfile.GetProfileDomainList(strProfileName, varDomainList, varEntriesRead)
    End Function

    Public Function GetComputerListForScanProfile(ByVal strProfileName As String, ByVal strDomainName As String, ByRef varComputerList As Object, ByRef varEntriesRead As Object, ByVal strDataPath As String, ByVal strErrorLogFile As String) As Boolean
        Dim objScanProfile As New ScanProfile
        If Not objScanProfile.Initialize(strDataPath, strErrorLogFile) Then Return False
        Return objScanProfile.GetProfileComputerList(strProfileName, strDomainName, varComputerList, varEntriesRead)
    End Function

    ''' <summary>Fills the combo with the saved profile names; nothing is selected.</summary>
    Public Sub LoadSavedProfiles(ByRef objComboBox As ComboBox, ByVal strErrorLogFile As String, ByVal strDataPath As String)
        Dim varProfiles As Object = Nothing
        objComboBox.Items.Clear()
        If GetSavedProfiles(varProfiles, strErrorLogFile, strDataPath) AndAlso varProfiles IsNot Nothing Then
            For Each strProfile As String In varProfiles
                objComboBox.Items.Add(strProfile)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates a scan profile, or edits the one named strProfileName: asks for its name, lets the
    ''' computers be picked in the host picker, saves them, reloads the combo and selects the
    ''' profile. strNewProfileName is the saved name, empty when nothing was saved.
    ''' </summary>
    Public Function InvokeScanProfileDialog(ByRef objComboBox As ComboBox, ByVal strProfileName As String, ByVal eDisposition As ScanProfile.ScanProfileCreationDispositionEnum, ByRef strNewProfileName As String, ByVal strDataPath As String, ByVal strErrorLogFile As String, ByVal spFlags As Integer) As Boolean
        Dim objScanProfile As New ScanProfile
        strNewProfileName = String.Empty
        Try
            If Not objScanProfile.Initialize(strDataPath, strErrorLogFile) Then Return False
            If objScanProfile.InvokeDialog(eDisposition, strProfileName, Nothing) <> ScanProfile.ScanProfileDialogResultEnum.spdrOkButtonPressed Then Return False
            strNewProfileName = objScanProfile.ProfileName
            LoadSavedProfiles(objComboBox, strErrorLogFile, strDataPath)
            objComboBox.Text = strNewProfileName
            Return True
        Catch ex As Exception
            Helpers.CommonFunctions.WriteToLogFile(strErrorLogFile, Err.Number, ex.Message, MODULE_NAME, "InvokeScanProfileDialog")
            Return False
        End Try
    End Function

End Module
End Namespace
