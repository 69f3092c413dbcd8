' Converts report tab names between an internal "Header-rest" form and a display form, prompts for
' a text file of folder UNC paths, returns fixed month and weekday name arrays, and wraps
' NorbeVo.ScanProfile for listing saved profiles and showing profile dialogs. Each profile helper
' creates its own ScanProfile and calls Initialize with the application path, the error log path
' and "9.0" first, then calls the list or dialog method only if Initialize returns True.
' LoadSavedProfiles relies on GetSavedProfiles to fill a combo box. Failures are passed to
' WriteToLog, and the method falls back to a default result.
Option Strict Off
Option Explicit On

Imports NorbeVo
Imports ARKWECommon
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Only the text before the first hyphen is matched, and the rest is kept verbatim, so
    ''' "Registrys-HKLM-Run" becomes "Registry-HKLM-Run"; blank names, names without a hyphen and
    ''' unknown headers come back unchanged.
    ''' </summary>
    Public Function GetDisplayTabNameFromInternalTabName(ByVal strTabName As String) As String
        On Error GoTo ErrorHandler
        Dim nFirstHyphen As Short
        ' The input is assigned up front so every path that makes no mapping, including the error
        ' path, returns the name unchanged.
        GetDisplayTabNameFromInternalTabName = strTabName
        If Not ISEmpty(Trim(strTabName)) Then
            nFirstHyphen = InStr(strTabName, "-")
            ' InStr returns 0 when there is no hyphen, and any nonzero position is treated as True
            ' here.
            If nFirstHyphen Then
                Dim strHeader As String, strRest As String
                ' Mid is 1-based: for "Users-Admins" the hyphen is at 6, so the header is the
                ' first 5 characters ("Users") and the rest starts at 7 ("Admins").
                strHeader = Mid(strTabName, 1, nFirstHyphen - 1)
                strRest = Mid(strTabName, nFirstHyphen + 1)
                Select Case strHeader
                    Case "SystemInfos"
                        GetDisplayTabNameFromInternalTabName = "System Info-" & strRest
                    Case "Registrys"
                        GetDisplayTabNameFromInternalTabName = "Registry-" & strRest
                    Case "Users"
                        GetDisplayTabNameFromInternalTabName = "Users and Groups-" & strRest
                    Case "Resources"
                        GetDisplayTabNameFromInternalTabName = "Shares and Resources-" & strRest
                    Case Else
                        GetDisplayTabNameFromInternalTabName = strTabName
                End Select
            End If
        End If
NormalExit:
        Exit Function
ErrorHandler:
        ' After logging, the original name is returned so callers still get a usable tab name.
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDisplayTabNameFromInternalTabName")
        GetDisplayTabNameFromInternalTabName = strTabName
        Resume NormalExit
    End Function

    ''' <summary>
    ''' Reverses the mapping above, so "Users and Groups-Admins" becomes "Users-Admins" again; the
    ''' round trip holds because none of the display headers contains a hyphen.
    ''' </summary>
    Public Function GetInternalTabNameFromDisplayTabName(ByVal strTabName As String) As String
        On Error GoTo ErrorHandler
        Dim nFirstHyphen As Short
        GetInternalTabNameFromDisplayTabName = strTabName
        ' Whitespace-only names skip the lookup and are returned as given.
        If Not ISEmpty(Trim(strTabName)) Then
            nFirstHyphen = InStr(strTabName, "-")
            If nFirstHyphen Then
                Dim strHeader As String, strRest As String
                strHeader = Mid(strTabName, 1, nFirstHyphen - 1)
                strRest = Mid(strTabName, nFirstHyphen + 1)
                ' Each known display header is mapped back to its internal header.
                Select Case strHeader
                    Case "System Info"
                        GetInternalTabNameFromDisplayTabName = "SystemInfos-" & strRest
                    Case "Registry"
                        GetInternalTabNameFromDisplayTabName = "Registrys-" & strRest
                    Case "Users and Groups"
                        GetInternalTabNameFromDisplayTabName = "Users-" & strRest
                    Case "Shares and Resources"
                        GetInternalTabNameFromDisplayTabName = "Resources-" & strRest
                    Case Else
                        GetInternalTabNameFromDisplayTabName = strTabName
                End Select
            End If
        End If
NormalExit:
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetInternalTabNameFromDisplayTabName")
        GetInternalTabNameFromDisplayTabName = strTabName
        Resume NormalExit
    End Function

    ''' <summary>
    ''' dlgCommon is late-bound, so the members it uses are resolved only at run time. The method
    ''' returns "" when no dialog object is passed.
    ''' </summary>
    Public Function GetFolderUNCPathListFileName(ByRef dlgCommon As Object) As String
        Dim strFile As String = ""
        If dlgCommon IsNot Nothing Then
            ' Clearing FileName before ShowOpen stops an earlier selection from being returned as
            ' this one.
            dlgCommon.FileName = Nothing
            dlgCommon.DialogTitle = "Select text file to import UNC paths to Folders"
            dlgCommon.Filter = "Text Documents (*.txt)|*.txt"
            dlgCommon.ShowOpen()
            strFile = Trim(dlgCommon.FileName)
        End If
        GetFolderUNCPathListFileName = strFile
        Exit Function
    End Function

    ''' <summary>
    ''' The array is zero-based, with January at index 0. Callers receive a clone typed as Object.
    ''' </summary>
    Public Function GetMonthNames() As Object
        Dim MonthNames(11) As String
        MonthNames(0) = "January" : MonthNames(1) = "February"
        MonthNames(2) = "March" : MonthNames(3) = "April"
        MonthNames(4) = "May" : MonthNames(5) = "June"
        MonthNames(6) = "July" : MonthNames(7) = "August"
        MonthNames(8) = "September" : MonthNames(9) = "October"
        MonthNames(10) = "November" : MonthNames(11) = "December"
        GetMonthNames = MonthNames.Clone
    End Function

    ''' <summary>
    ''' Monday is at index 0, which differs from the Visual Basic weekday numbering, where Sunday is
    ''' 1 by default.
    ''' </summary>
    Public Function GetWeekDayNames() As Object
        Dim DayNames(6) As String
        DayNames(0) = "Monday" : DayNames(1) = "Tuesday"
        DayNames(2) = "Wednesday" : DayNames(3) = "Thursday"
        DayNames(4) = "Friday" : DayNames(5) = "Saturday"
        DayNames(6) = "Sunday"
        GetWeekDayNames = DayNames.Clone
    End Function

    ''' <summary>
    ''' varProfiles is filled by ScanProfile.GetSavedProfiles. False is returned if Initialize fails
    ''' or an error is raised.
    ''' </summary>
    Public Function GetSavedProfiles(ByRef varProfiles As Object) As Boolean
        On Error GoTo ErrorHandler
        Dim objScanProfile As NorbeVo.ScanProfile
        objScanProfile = New NorbeVo.ScanProfile()
        Dim bRet As Boolean
        With objScanProfile
            If .Initialize(CurrentPath(Nothing, True), CurrentPath("ARKWEErrorLog.Log", True), "9.0") Then
                bRet = .GetSavedProfiles(varProfiles)
            End If
        End With
NormalExit:
        GetSavedProfiles = bRet
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetSavedProfiles")
        bRet = False
        Resume NormalExit
    End Function

    ''' <summary>
    ''' The placeholder item carries item data -1 and each profile carries 0, so selection code can
    ''' tell the placeholder apart from a real profile.
    ''' </summary>
    Public Sub LoadSavedProfiles(ByRef objComboBox As ComboBox)
        On Error GoTo ErrorHandler
        Dim iCount As Short, iHandle As Integer
        Dim varProfiles As Object = Nothing
        Cursor.Current = Cursors.WaitCursor
        objComboBox.Items.Clear()
        objComboBox.Items.Add(New VB6.ListBoxItem("--Select a Profile--", -1))
        If GetSavedProfiles(varProfiles) Then
            ' The loop expects varProfiles to be an array. If it is not, the error handler logs
            ' the error and the list is left with the placeholder.
            For iCount = 0 To UBound(varProfiles)
                iHandle = objComboBox.Items.Add(varProfiles(iCount))
                VB6.SetItemData(objComboBox, iHandle, 0)
            Next
        End If
NormalExit:
        ' NormalExit is reached on both success and error, so the placeholder is always reselected
        ' and the wait cursor restored.
        If objComboBox.Items.Count > 0 Then
            objComboBox.SelectedIndex = 0
        End If
        If Not IsNothing(varProfiles) Then varProfiles = Nothing
        Cursor.Current = Cursors.Default
        Exit Sub
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadSavedProfiles")
        Resume NormalExit
    End Sub

    ''' <summary>
    ''' The result stays spDialogResultCancel when Initialize fails or an error is raised. The
    ''' buttons and flags are set on the profile object before the manager dialog is shown.
    ''' </summary>
    Public Function ShowProfileManagerDialog(ByVal dialogButtons As AppConstants.DialogStyle, ByRef varProfileInfo As Object, Optional ByVal spFlags As Integer = 1) As AppConstants.ProfileDialogResult
        On Error GoTo ErrorHandler
        Dim nRet As AppConstants.ProfileDialogResult
        Dim objScanProfile As NorbeVo.ScanProfile
        nRet = AppConstants.ProfileDialogResult.spDialogResultCancel
        objScanProfile = New NorbeVo.ScanProfile()
        With objScanProfile
            If .Initialize(CurrentPath(Nothing, True), CurrentPath("ARKWEErrorLog.Log", True), "9.0") Then
                objScanProfile.ProfileDialogButtons = dialogButtons
                objScanProfile.Flags = spFlags
                nRet = objScanProfile.ShowProfileMgrDialog(varProfileInfo)
            End If
        End With
NormalExit:
        ShowProfileManagerDialog = nRet
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ShowProfileManagerDialog")
        Resume NormalExit
    End Function

    ''' <summary>
    ''' spFlags is an Object assigned late-bound to Flags. The disposition and profile name pass
    ''' straight to InvokeDialog, which fills varProfileInfo, and the result defaults to Cancel as
    ''' in ShowProfileManagerDialog.
    ''' </summary>
    Public Function ShowScanProfileDialog(ByVal creationDisposition As AppConstants.DispositionMode, ByVal strProfileName As String, ByRef varProfileInfo As Object, Optional ByVal spFlags As Object = 1) As AppConstants.ProfileDialogResult
        On Error GoTo ErrorHandler
        Dim nRet As AppConstants.ProfileDialogResult
        Dim objScanProfile As NorbeVo.ScanProfile
        nRet = AppConstants.ProfileDialogResult.spDialogResultCancel
        objScanProfile = New NorbeVo.ScanProfile()
        With objScanProfile
            If .Initialize(CurrentPath(Nothing, True), CurrentPath("ARKWEErrorLog.Log", True), "9.0") Then
                objScanProfile.Flags = spFlags
                nRet = objScanProfile.InvokeDialog(creationDisposition, strProfileName, varProfileInfo)
            End If
        End With
NormalExit:
        ShowScanProfileDialog = nRet
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ShowScanProfileDialog")
        Resume NormalExit
    End Function

End Module
End Namespace
