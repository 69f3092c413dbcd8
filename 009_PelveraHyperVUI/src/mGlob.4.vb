' Keeps scan-profile data and dialogs in step with the UI: one function writes a profile's
' computer list into a SQL table, and the others open profile editor and manager dialogs, each
' through a newly created and initialized ScanProfile. The Invoke functions call the Show
' functions, then reload a profiles combo box and reconcile its selection with the applied profile
' name. Every function uses On Error GoTo L1, where the error is logged with WriteToLog and Resume
' L0 returns whatever result had been set by then. The shared ADConnectionManager supplies the SQL
' table prefix and the back-end database choice.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_DomainScanner

Partial Public Module mGlob
    ''' <summary>
    ''' Replaces the stored host rows of one profile: it deletes the profile's existing rows, looks
    ''' up the profile type and its host list, then adds one row per host. It returns True only
    ''' after every row was added; an error in the loop returns False, and rows already written are
    ''' not removed here.
    ''' </summary>
    Public Function SaveComputerListForScanProfileSQL(ByVal strDatabaseName As String, ByVal strProfileName As String, ByVal strDomainName As String, ByVal StrResName As String) As Boolean
        On Error GoTo L1
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim objHostList As Object = Nothing
        Dim varCount As Object = Nothing
        Dim eProfileType As ScanProfileTypeEnum

        objCn = Nothing
        objRs = Nothing
        SaveComputerListForScanProfileSQL = False

        objHostList = New List(Of String)

        ' If ISEmpty reports the trimmed name as empty, nothing is deleted or written and the
        ' result stays False.
        If Not ISEmpty(Trim(strProfileName)) Then
            ' The delete runs before the type and host lookups, so if either lookup fails the
            ' profile's previous list is gone and nothing replaces it. The table name is the
            ' bracketed SQL prefix plus StrResName plus tblProfileComputerList, the same as in the
            ' SELECT below.
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & StrResName & "tblProfileComputerList]", strDatabaseName, "[Profile Name] = " & Quotes(strProfileName))
            If GetScanProfileType(strProfileName, eProfileType) Then
                If GetComputerListForScanProfile(strProfileName, strDomainName, objHostList, varCount) Then
                    If Not IsNothing(objHostList) Then
                        If OpenDBConnectionEx(objCn, strDatabaseName) Then
                            ' WHERE 1=2 matches no rows, which opens an empty recordset with the
                            ' table's columns that is used only to append new rows.
                            If OpenRecordsetEx(objCn, objRs, "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName & StrResName & "tblProfileComputerList] WHERE 1=2") Then
                                Dim strHostName As String
                                For Each strHostName In objHostList
                                    objRs.AddNew()
                                    objRs("Profile Name") = strProfileName
                                    ' Each host row stores the profile type alongside the profile
                                    ' and domain names.
                                    objRs("Profile Type") = eProfileType
                                    objRs("Domain Name") = strDomainName
                                    objRs("Host Name") = strHostName
                                    objRs.Update()
                                Next
                                SaveComputerListForScanProfileSQL = True
                                CloseRecordsetEx(objRs)
                            End If

                            CloseDBConnectionEx(objCn)
                        End If
                    End If
                End If
            End If
        End If

' Cleanup shared by the normal path and the error path; it closes the recordset and connection
' whenever their variables are still set.
L0:
        If Not objRs Is Nothing Then
            CloseRecordsetEx(objRs)
        End If

        If Not objCn Is Nothing Then
            CloseDBConnectionEx(objCn)
        End If

        If Not objHostList Is Nothing Then
            objHostList = Nothing
        End If

        Exit Function

L1:

        ' After logging, Resume L0 sends control through the cleanup block, so the connection is
        ' closed even after a failure.
        WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "SaveComputerListForScanProfileSQL")


        Resume L0
    End Function

    ''' <summary>
    ''' Opens the create/update dialog for one profile. The dialog is shown only when Initialize
    ''' returns True, and InvokeDialog fills varProfileInfo.
    ''' </summary>
    Public Function ShowScanProfileDialog(ByVal creationDisposition As ScanProfileCreationDispositionEnum, ByVal strProfileName As String, ByRef varProfileInfo As Object, Optional ByVal spFlags As Object = 1) As ScanProfileDialogResultEnum
        On Error GoTo L1
        ' Assigning Nothing gives the enum's zero value, which is returned when Initialize fails
        ' or an error occurs.
        Dim eDialogResult As ScanProfileDialogResultEnum = Nothing
        Dim objScanProfile As ScanProfile
        Dim varLogger As ScanProfile

        objScanProfile = New ScanProfile

        varLogger = objScanProfile

        If varLogger.Initialize(CurrentPath(Nothing, True), CurrentPath("ARKWEHyperVErrorLog.Log", True), "2.0") = True Then
            objScanProfile.Flags = spFlags
            eDialogResult = objScanProfile.InvokeDialog(creationDisposition, strProfileName, varProfileInfo)

        End If


L0:
        ShowScanProfileDialog = eDialogResult
        Exit Function

L1:

        WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "ShowScanProfileDialog")


        Resume L0
    End Function


    ''' <summary>
    ''' Opens the profile manager dialog with the caller's button style and flags, and returns the
    ''' button result while the manager fills varProfileInfo.
    ''' </summary>
    Public Function ShowProfileManagerDialog(ByVal dialogButtons As ScanProfileDialogStyleEnum, ByRef varProfileInfo As Object, Optional ByVal spFlags As Integer = 1) As ScanProfileDialogResultEnum
        On Error GoTo L1
        Dim eDialogResult As ScanProfileDialogResultEnum = Nothing
        Dim objScanProfile As ScanProfile
        Dim varLogger As ScanProfile

        objScanProfile = New ScanProfile

        varLogger = objScanProfile

        If varLogger.Initialize(CurrentPath(Nothing, True), CurrentPath("ARKWEHyperVErrorLog.Log", True), "2.0") = True Then
            objScanProfile.ProfileDialogButtons = dialogButtons
            objScanProfile.Flags = spFlags
            ' When the back end is SQL, the shared setting is switched to Access just for a second
            ' Initialize and then set back, so the manager dialog works against the state created
            ' by that call.
            If (ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.bedSqlDatabase) Then
                ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.AccessDatabase
                objScanProfile.Initialize(CurrentPath(Nothing, True), CurrentPath("ARKWEHyperVErrorLog.Log", True), "2.0")
                ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.bedSqlDatabase
            End If
            eDialogResult = objScanProfile.ShowProfileMgrDialog(varProfileInfo)
        End If


L0:
        ShowProfileManagerDialog = eDialogResult
        Exit Function

L1:

        WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "ShowProfileManagerDialog")


        Resume L0
    End Function

    ''' <summary>
    ''' The string "IsMissing" marks optional arguments the caller did not pass. The result is the
    ''' profile's IsDirty flag after OK, or True when the previously applied profile has disappeared
    ''' from the reloaded combo. For example, if "Weekly" was applied, is deleted in the manager and
    ''' Cancel is pressed, the combo falls back to index 0 and the function returns True.
    ''' </summary>
    Public Function InvokeScanProfileMgr(ByVal dialogButtons As ScanProfileDialogStyleEnum, ByRef dialogResult As ScanProfileDialogResultEnum, Optional ByRef objProfilesCombo As System.Windows.Forms.ComboBox = Nothing, Optional ByVal strCurrentlyAppliedProfileName As String = "IsMissing", Optional ByRef varNewlyAppliedProfileName As String = "IsMissing") As Boolean
        On Error GoTo L1
        Dim varPresent As Boolean
        Dim varSPInfo As Object = Nothing

        InvokeScanProfileMgr = False

        ' The output name is cleared only when the caller supplied it, so a Cancel leaves it as an
        ' empty string.
        If varNewlyAppliedProfileName <> "IsMissing" Then
            varNewlyAppliedProfileName = ""
        End If

        dialogResult = ShowProfileManagerDialog(dialogButtons, varSPInfo)
        If dialogResult = ScanProfileDialogResultEnum.spdrOkButtonPressed Then
            If varNewlyAppliedProfileName <> "IsMissing" Then
                varNewlyAppliedProfileName = varSPInfo.ProfileName
            End If
            InvokeScanProfileMgr = varSPInfo.IsDirty

        End If

        If Not objProfilesCombo Is Nothing Then
            ' The list is reloaded before any selection is set, so the selection reflects profiles
            ' that were added, renamed or deleted in the dialog.
            LoadSavedProfiles(objProfilesCombo)
            If InvokeScanProfileMgr = True Then
                objProfilesCombo.Text = varSPInfo.ProfileName
            ElseIf Not ISEmpty(Trim(strCurrentlyAppliedProfileName)) Then
                varPresent = IsItemPresentInList(objProfilesCombo, strCurrentlyAppliedProfileName, Nothing)
                If varPresent = False Then
                    ' This assumes the reloaded combo has at least one item.
                    objProfilesCombo.SelectedIndex = 0
                    InvokeScanProfileMgr = True
                Else
                    objProfilesCombo.Text = strCurrentlyAppliedProfileName
                End If
            End If
        End If


L0:
        varSPInfo = Nothing
        Exit Function

L1:

        WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "InvokeScanProfileMgr")


        Resume L0
    End Function


    ''' <summary>
    ''' Create passes a null name and update passes the current name; any other disposition shows no
    ''' dialog. OK always returns True here, whether or not anything changed, and then the combo is
    ''' reconciled in the same way as in InvokeScanProfileMgr.
    ''' </summary>
    Public Function InvokeScanProfileDialog(ByRef objProfilesCombo As System.Windows.Forms.ComboBox, ByVal strCurrentlyAppliedProfileName As String, ByVal creationDisposition As ScanProfileCreationDispositionEnum, ByRef strNewlyAppliedProfileName As String, Optional ByVal spFlags As Integer = 1) As Boolean
        On Error GoTo L1
        Dim dialogResult As ScanProfileDialogResultEnum
        Dim varSPInfo As Object = Nothing
        Dim varPresent As Boolean

        InvokeScanProfileDialog = False
        ' The output starts as Nothing and receives the profile name only after OK.
        strNewlyAppliedProfileName = Nothing

        If creationDisposition = ScanProfileCreationDispositionEnum.scdCreateCurrentProfile Then
            dialogResult = ShowScanProfileDialog(creationDisposition, vbNullString, varSPInfo, spFlags)
        ElseIf creationDisposition = ScanProfileCreationDispositionEnum.scdUpdateCurrentProfile Then
            dialogResult = ShowScanProfileDialog(creationDisposition, strCurrentlyAppliedProfileName, varSPInfo, spFlags)
        End If

        If dialogResult = ScanProfileDialogResultEnum.spdrOkButtonPressed Then
            strNewlyAppliedProfileName = varSPInfo.ProfileName
            InvokeScanProfileDialog = True
        End If

        If Not objProfilesCombo Is Nothing Then
            LoadSavedProfiles(objProfilesCombo)
            If InvokeScanProfileDialog = True Then
                objProfilesCombo.Text = varSPInfo.ProfileName
            ElseIf Not ISEmpty(Trim(strCurrentlyAppliedProfileName)) Then
                varPresent = IsItemPresentInList(objProfilesCombo, strCurrentlyAppliedProfileName, Nothing)
                If varPresent = False Then
                    objProfilesCombo.SelectedIndex = 0
                    InvokeScanProfileDialog = True
                Else
                    objProfilesCombo.Text = strCurrentlyAppliedProfileName
                End If
            End If
        End If


L0:
        varSPInfo = Nothing
        Exit Function

L1:

        WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "InvokeScanProfileDialog")


        Resume L0
    End Function

    ''' <summary>
    ''' Fills varProfiles through a newly initialized ScanProfile. If Initialize fails, the function
    ''' keeps its default value of False.
    ''' </summary>
    Public Function GetSavedProfiles(ByRef varProfiles As Object) As Boolean
        On Error GoTo L1
        Dim objScanProfile As ScanProfile
        Dim varLogger As ScanProfile

        objScanProfile = New ScanProfile

        varLogger = objScanProfile

        If varLogger.Initialize(CurrentPath(Nothing, True), CurrentPath("ARKWEHyperVErrorLog.Log", True), "2.0") = True Then
            GetSavedProfiles = objScanProfile.GetSavedProfiles(varProfiles)
        End If


L0:
        Exit Function

L1:

        WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "GetSavedProfiles")
        ' An error also returns False, even if varProfiles was partly filled.
        GetSavedProfiles = False

        Resume L0
    End Function


End Module
