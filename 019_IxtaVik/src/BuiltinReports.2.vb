' Walks an NTFS folder tree for the built-in audit reports and passes each folder or file path to
' a permission routine. FindSubFolderPermissionsForAudit and FindSubFilePermissionsForAudit first
' resolve the domain controller through a late-bound COM object and settle credentials and
' connection flags. They then report the root path. With lngLevels 0 they hand off to a whole-tree
' walker; otherwise they build a breadth-first list down to that depth and report every entry
' except the root. Class fields shared across calls carry state: mstrCurrentFolderPath,
' AssignedDomainName, AssignedDomainController, the credentials and g_blnCancel, which is set from
' g_txtCancel text or from the processing dialog's cancel flag.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.AccessControl
Imports System.IO
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Management
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports ARKWECommon.gdatService


Partial Public Class BuiltinReports
    ''' <summary>
    ''' mstrCurrentUserName and mstrCurrentUsersPassword hold the user name and password read from the connection manager for
    ''' AssignedDomainName.
    ''' </summary>
    ''' <summary>
    ''' g_blnCancel is set when g_txtCancel has text or the processing dialog reports a cancel.
    ''' </summary>

    Public Sub ProcessDirectoryWithFileForAudit(ByVal targetDirectory As String, ByVal StrServerName As String, ByVal lbhidesamperm As Boolean, ByVal blnEnumSubfolders As Boolean)
        ' With On Error Resume Next, a GetFiles or GetDirectories call that throws leaves its
        ' array Nothing, which is why each array is tested before its loop. A failing ShowStatus
        ' or CurrentPermission call simply moves on to the next entry.
        On Error Resume Next
        ' A non-empty g_txtCancel text is the stop signal. It sets g_blnCancel, and every later loop in this
        ' walk still runs through its list but does no work while g_blnCancel is True.
        If String.IsNullOrEmpty(g_txtCancel.Text.Trim) = False Then
            g_blnCancel = True
            ' Exiting here happens before any entry of this directory is reported.
            Exit Sub
        End If

        ' Files of this directory are reported before its subdirectories.
        Dim Arrofdata() As String = System.IO.Directory.GetFiles(targetDirectory)
        If Arrofdata IsNot Nothing Then
            Dim StrArrofdata As String
            For Each StrArrofdata In Arrofdata
                If String.IsNullOrEmpty(g_txtCancel.Text.Trim) = False Then
                    g_blnCancel = True
                End If
                If String.IsNullOrEmpty(StrArrofdata) = False Then
                    If g_blnCancel = False Then
                        ' The first argument is always the audit root in mstrCurrentFolderPath,
                        ' because recursive calls do not change that field.
                        ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(StrArrofdata), "", False)
                        CurrentPermission(StrServerName, StrArrofdata, lbhidesamperm)
                    End If
                End If
            Next
        End If


        Dim SubDirectoryEntries() As String = System.IO.Directory.GetDirectories(targetDirectory)

        ' Recurse into subdirectories of this directory.
        If SubDirectoryEntries IsNot Nothing Then
            Dim Drectoryname As String
            For Each Drectoryname In SubDirectoryEntries
                ' This check compares the untrimmed text with "", so whitespace-only text counts
                ' as a cancel here, but not in the file loops, which trim first.
                If Not g_txtCancel Is Nothing Then
                    If g_txtCancel.Text = "" Then

                    Else
                        g_blnCancel = True
                    End If
                End If
                If Drectoryname <> "" Then
                    If g_blnCancel = False Then
                        ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(Drectoryname), "", False)
                        ' Each subfolder is reported before its contents, giving a depth-first
                        ' pre-order. Example with recursion on: root R holding r.txt and folder A,
                        ' where A holds a.txt, reports r.txt, then A, then a.txt.
                        CurrentPermission(StrServerName, Drectoryname, lbhidesamperm)

                        If blnEnumSubfolders Then
                            Call ProcessDirectoryWithFileForAudit(Drectoryname, StrServerName, lbhidesamperm, blnEnumSubfolders)
                        Else
                            ' Without recursion the walk covers only one level below
                            ' targetDirectory: each subfolder's own files are reported, but the
                            ' folders inside it are not.
                            If String.IsNullOrEmpty(g_txtCancel.Text.Trim) = False Then
                                g_blnCancel = True
                                ' This Exit Sub ends only this call. Outer recursive calls keep
                                ' looping, but they do no work because g_blnCancel is now True.
                                Exit Sub
                            End If

                            Dim fides() As String = Nothing
                            fides = System.IO.Directory.GetFiles(Drectoryname)
                            Dim strddr As String
                            If fides IsNot Nothing Then
                                For Each strddr In fides
                                    If String.IsNullOrEmpty(g_txtCancel.Text.Trim) = False Then
                                        g_blnCancel = True
                                    End If
                                    If String.IsNullOrEmpty(strddr) = False Then
                                        If g_blnCancel = False Then
                                            ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(strddr), "", False)
                                            CurrentPermission(StrServerName, strddr, lbhidesamperm)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next Drectoryname
        End If

    End Sub
    ''' <summary>
    ''' Builds a breadth-first list level by level: CurrentDirs accumulates every level, NextDirs
    ''' holds the frontier and newDir receives the next level from CollectLevelFolderPath. With
    ''' lngLevels 2 there are two passes: the first expands only strpath, the second expands what
    ''' the first added.
    ''' </summary>
    Private Sub FindFolderPermissions(ByVal strpath As String, ByVal lngLevels As Long, ByVal strDomain As String, ByVal lbhidesamperm As Boolean)
        'The Function Traverse all child subfolder to the given path And level
        Try
            Dim CurrentDirs As New List(Of String)
            Dim NextDirs As New List(Of String)
            Dim A As Integer
            Dim newDir As List(Of String)
            CurrentDirs.Add(strpath)
            ' NextDirs starts as the same list object as CurrentDirs. This works because
            ' CurrentDirs grows only after the inner For Each has finished, since adding during
            ' enumeration would throw. NextDirs is then repointed to newDir.
            NextDirs = CurrentDirs
            ' A value of zero or less skips the loop, so only strpath is collected.
            For A = 0 To lngLevels - 1
                newDir = New List(Of String)
                For Each sDir As String In NextDirs
                    Call CollectLevelFolderPath(sDir, newDir)
                Next

                Call CopyItems(newDir, CurrentDirs)
                NextDirs = newDir

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "TraverseSubFoldersLevel")
        End Try

    End Sub
    ''' <summary>
    ''' CollArr is replaced, not appended to. If an exception escapes, the caller's list is left as
    ''' it was.
    ''' </summary>
    Private Sub FindSubFolderPermissions(ByVal strDirPath As String, ByVal lngLevels As Long, ByRef CollArr As System.Collections.Generic.List(Of String))
        'This Function accepts main path,level and a list.
        'Function collects the subfolders of the path down to the given level and fills the list.
        Try
            Dim CurrentDirs As New List(Of String)
            Dim NextDirs As New List(Of String)
            Dim A As Integer
            Dim newDir As List(Of String)
            CurrentDirs.Add(strDirPath)
            NextDirs = CurrentDirs
            For A = 0 To lngLevels - 1
                ' The dialog's flag is read once per level and overwrites g_blnCancel, so a True
                ' value set earlier elsewhere becomes False again here if the dialog reports no
                ' cancel.
                g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                If g_blnCancel = True Then
                    Exit For
                End If

                newDir = New List(Of String)
                For Each sDir As String In NextDirs
                    If g_blnCancel = True Then
                        Exit For
                    End If

                    Call CollectLevelFolderPath(sDir, newDir)
                Next

                Call CopyItems(newDir, CurrentDirs)
                NextDirs = newDir

            Next
            ' After a cancel the levels completed so far are still handed back.
            CollArr = CurrentDirs
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "TraverseSubFolders")
        End Try
    End Sub

    ''' <summary>
    ''' Adds only the immediate subdirectories of strDirPath. strDirName and blnShareNameOK are
    ''' neither read nor written. An empty path adds nothing, and a path that cannot be listed adds
    ''' nothing, is logged, and the caller carries on.
    ''' </summary>
    Private Sub CollectFolders(ByVal strDirPath As String, ByRef newDir As List(Of String), ByRef strDirName As String, ByRef blnShareNameOK As Boolean)
        'this function is used for collection folder
        On Error GoTo ErrorHandler
        If strDirPath <> "" Then
            Dim DirList As String() = System.IO.Directory.GetDirectories(strDirPath)
            Dim dir As String
            For Each dir In DirList
                newDir.Add(dir)
            Next
        End If
        Exit Sub
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CollectFolders")
    End Sub

    ''' <summary>
    ''' Collects folders to unlimited depth, appending to CollArr level by level until a pass finds
    ''' nothing. Example: R holds A and B, and A holds A1. CollArr gets R, A, B, A1, and the loop
    ''' stops on the pass where A1 yields no folders.
    ''' </summary>
    Private Sub CollectSubItems(ByVal strpath As String, ByRef CollArr As System.Collections.Generic.List(Of String), ByRef strDirName As String, ByRef blnShareNameOK As Boolean)
        Try
            Dim CollDir As System.Collections.Generic.List(Of String)
            Dim COLLCurrentdir As System.Collections.Generic.List(Of String)
            Dim StrCollArr As String
            COLLCurrentdir = New List(Of String)
            CollDir = New List(Of String)
            CollArr.Add(strpath)
            COLLCurrentdir.Add(strpath)
            Do
                ' Cleared on each pass, so CollDir holds only the newest level.
                CollDir.Clear()
                For Each StrCollArr In COLLCurrentdir
                    Call CollectFolders(StrCollArr, CollDir, strDirName, blnShareNameOK)
                Next
                CopyItems(CollDir, CollArr)
                COLLCurrentdir.Clear()
                ' The items are copied rather than assigning COLLCurrentdir = CollDir. With a
                ' shared list, the Clear at the top of the next pass would empty the frontier, and
                ' the loop would stop after the first level.
                CopyItems(CollDir, COLLCurrentdir)
            Loop Until CollDir.Count = 0
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CollectSubItems")
        End Try
    End Sub

    ''' <summary>
    ''' lstto is passed ByVal, but it is a reference to the caller's list, so the additions reach
    ''' the caller. Order is kept and duplicates are not removed. A Nothing lstFrom throws, and the
    ''' error is logged.
    ''' </summary>
    Private Sub CopyItems(ByVal lstFrom As List(Of String), ByVal lstto As List(Of String))
        'This sub Copy all files/subFiles path from one list to another
        Try
            Dim i As Integer
            For i = 0 To lstFrom.Count - 1
                lstto.Add(lstFrom(i))
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "Copyitems")
        End Try
    End Sub


    Private Sub FindSubFilePermissionsForAudit(ByVal strComputerDomain As String, ByVal strpath As String, ByVal blnEnumSubfolders As Boolean, ByVal lngLevels As Long, ByVal lbhidesamperm As Boolean, ByVal StrServerName As String)
        'This funtion accepts domain name,path,levels and servername
        'Function find out all subfolder's file and fill it to audit report lists.
        Dim bContinueLoop As Boolean = Nothing
        Dim bServerConnectionSuccess As Boolean = Nothing
        Dim enuConnectionStatus As ConnectionStatus
        Dim adWMIObj As Object = Nothing
        Dim objWMIService As Object = Nothing
        Dim adCollArr As New List(Of String)
        Dim objConnStatus As Object
        Dim strErrDesc As Object = Nothing
        Dim objADConnObj As Object
        Dim Oarr() As String
        Dim conObj As Object
        Try
            ' mstrCurrentFolderPath holds the root path for the whole audit. The loops below compare entries against
            ' it to skip the root.
            mstrCurrentFolderPath = strpath
            ShowStatus("", "", "Finding domain Controller.Please wait", False)
            If Not String.IsNullOrEmpty(StrServerName) Then


                ' The COM object is used only to resolve the domain controller and is released
                ' right after GetDCName.
                objADConnObj = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                objADConnObj.WndHandle = 0
                objADConnObj.ErrorLogFileName = CurrentPath("SELLETOErrorLog.Log")
                objADConnObj.DBFileName = CurrentPath("Reports")

                Oarr = StrServerName.Split("\"c)
                ' AssignedDomainName takes the whole server-name string unchanged.
                AssignedDomainName = StrServerName


                ' Credentials are cleared so that values from an earlier run are not reused when
                ' the lookups below find none.
                Me.mstrCurrentUserName = String.Empty
                Me.mstrCurrentUsersPassword = String.Empty
                objADConnObj.GetDCName(StrServerName, strComputerDomain, AssignedDomainController)
                objADConnObj = Nothing
                ' Replace removes every "\\" pair, not just a leading one, and Trim drops spaces,
                ' so "\\name" becomes "name".
                AssignedDomainController = AssignedDomainController.Replace("\\", "").Trim
            End If
            ' This check also runs when StrServerName is empty. In that case
            ' AssignedDomainController keeps whatever value it held before, because only the
            ' branch above assigns it.
            If AssignedDomainController = "" Then
                WriteToLog(0, "Unable to find domain controller.The reported information may be incorrect", "Built-in Reports", "FindSubFilePermissions")

            End If
            enuConnectionStatus = ConnectionStatus.ConMGRConnectionStatusNotConnected
            bContinueLoop = True
            ' Only interactive runs look up or prompt for credentials. Otherwise only the
            ' HasRights result is kept, in mblnHasAccessRights.
            If IsInteractive = "Y" Then
                If Not String.IsNullOrEmpty(AssignedDomainName) Then
                    ADConnectionManager.GetUserNamePasswordForDomain(AssignedDomainName, Me.mstrCurrentUserName, Me.mstrCurrentUsersPassword)
                End If
                ' The operator here is And, not AndAlso, so HasRights is called every time. The
                ' connection path runs only when the current identity lacks rights and neither a
                ' stored user name nor a stored password was found.
                If Not HasRights() And String.IsNullOrEmpty(mstrCurrentUserName) And String.IsNullOrEmpty(mstrCurrentUsersPassword) Then
                    objConnStatus = g_ConnectionManager.GetConnectionStatus(AssignedDomainName)

                    conObj = Nothing

                    ' Credentials held by the connection manager for this domain are passed to
                    ' ConnectToComputer below.
                    If g_ConnectionManager.GetConnectionObject(AssignedDomainName, conObj) = True Then
                        Me.mstrCurrentUserName = conObj.GetInfo(ConnectionManagerPropertyIDs.ConMGRPropertyUserName)
                        Me.mstrCurrentUsersPassword = conObj.GetInfo(ConnectionManagerPropertyIDs.ConMGRPropertyPassword)


                        conObj = Nothing
                    End If

                    ' A cancelled login skips the connection, and mblnIsConnected keeps its earlier value.
                    If Not (objConnStatus = ConnectionManagerPropertyIDs.ConMGRPropertyLoginCanceled) Then
                        ' Connects to the domain controller's root\cimv2 WMI namespace.
                        ' bServerConnectionSuccess, tested next, decides whether the credentials
                        ' are read again.
                        mblnIsConnected = ConnectToComputer(g_ConnectionManager, AssignedDomainName, AssignedDomainController, "root\cimv2", mstrCurrentUserName, mstrCurrentUsersPassword, objWMIService, bContinueLoop, MainWindowHandle, enuConnectionStatus, bServerConnectionSuccess, strErrDesc)
                        If bServerConnectionSuccess Then
                            ' After a successful connection the connection manager's user name and
                            ' password replace the ones passed in, so later permission calls use
                            ' what the connection actually used.
                            If g_ConnectionManager.GetConnectionObject(AssignedDomainName, adWMIObj) Then
                                mstrCurrentUserName = adWMIObj.GetInfo(ConnectionManagerPropertyIDs.ConMGRPropertyUserName)
                                mstrCurrentUsersPassword = adWMIObj.GetInfo(ConnectionManagerPropertyIDs.ConMGRPropertyPassword)
                                adWMIObj = Nothing
                            End If

                        End If
                    End If
                Else
                    ' When the identity has rights or credentials were found, the run counts as
                    ' connected without making a connection.
                    mblnIsConnected = True
                End If

            Else

                mblnHasAccessRights = HasRights()
            End If


            ShowStatus(mstrCurrentFolderPath, mstrCurrentFolderPath, "", False)
            ' The root is reported before any descent.
            GetFileObjectEffectivePermission(strComputerDomain, mstrCurrentFolderPath, lbhidesamperm)

            ' With lngLevels 0 the whole walk goes to ProcessDirectoryWithFile, with
            ' strComputerDomain in its server-name position. blnEnumSubfolders is used only on
            ' this path.
            If lngLevels = 0 Then
                ProcessDirectoryWithFile(mstrCurrentFolderPath, strComputerDomain, lbhidesamperm, blnEnumSubfolders)
            Else
                ' The list holds files as well as folders. A negative lngLevels leaves only the
                ' root in it, and the loop below then skips the root, so nothing more is reported.
                Call FindSubFileLevelsPermissions(strpath, lngLevels, adCollArr)
                For Each SelectedpathItem In adCollArr
                    ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(SelectedpathItem), "", False)
                    ' The root is the first entry of adCollArr and was already passed to GetFileObjectEffectivePermission before
                    ' this branch, so it is skipped here.
                    If Not String.Equals(mstrCurrentFolderPath, SelectedpathItem) Then
                        GetFileObjectEffectivePermission(strComputerDomain, SelectedpathItem, lbhidesamperm)
                    End If
                Next SelectedpathItem
            End If

            Exit Sub

        Catch ex As Exception
            ' The Err object is filled from the caught exception. Error number 5 is logged with a
            ' fixed message, and any other number with Err.Description.
            If Err.Number = 5 Then

                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "FindSubFilePermissions")
            Else

                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "FindSubFilePermissions")
            End If

        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Like FindSubFolderPermissions, but it collects files too and has no cancel check. Example
    ''' with lngLevels 1: root R holding folder D and file f.txt gives R, R\D, R\f.txt. With
    ''' lngLevels 2, D's contents are added as well.
    ''' </summary>
    Private Sub FindSubFileLevelsPermissions(ByVal strDirPath As String, ByVal lngLevels As Long, ByRef CollArr As System.Collections.Generic.List(Of String))
        Try
            Dim CurrentDirs As New List(Of String)
            Dim NextDirs As New List(Of String)
            Dim A As Integer
            Dim newDir As List(Of String)

            CurrentDirs.Add(strDirPath)
            NextDirs = CurrentDirs
            For A = 0 To lngLevels - 1
                newDir = New List(Of String)
                For Each sDir In NextDirs
                    ' File.Exists is False for directories, so only folder entries are expanded.
                    ' File entries stay as leaves.
                    If Not File.Exists(sDir) Then

                        CollectMainFolder(sDir, newDir)
                    End If
                Next

                CopyItems(newDir, CurrentDirs)
                NextDirs = newDir

            Next
            ' CollArr is replaced, as in FindSubFolderPermissions. The whole collection finishes
            ' before any entry is reported.
            CollArr = CurrentDirs

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "TraverseSubFolderFiles")

        End Try
    End Sub

    ''' <summary>
    ''' Folder counterpart of FindSubFilePermissionsForAudit with the same credential steps. It
    ''' reports folders only and uses FindSubFolderPermissions, which stops on a dialog cancel.
    ''' </summary>
    Private Sub FindSubFolderPermissionsForAudit(ByVal strComputerDomain As String, ByVal strpath As String, ByVal blnEnumSubfolders As Boolean, ByVal lngLevels As Long, ByVal lbhidesamperm As Boolean, ByVal StrServerName As String)
        Dim bContinueLoop As Boolean = Nothing
        Dim bServerConnectionSuccess As Boolean = Nothing
        Dim strDomainNameFQDN As String
        Dim enuConnectionStatus As ConnectionStatus
        Dim adWMIObj As Object = Nothing
        Dim objWMIService As Object = Nothing
        Dim alCollArrtmp As New List(Of String)
        Dim objConnStatus As Object
        Dim strErrDesc As Object = Nothing
        strDomainNameFQDN = String.Empty
        Dim objADConnObj As Object
        Dim Oarr() As String
        Dim conObj As Object
        Dim strCollArr As String

        Try

            mstrCurrentFolderPath = strpath
            ShowStatus("", "", "Finding domain controller.Please wait", False)

            If Not String.IsNullOrEmpty(StrServerName) Then


                objADConnObj = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
                objADConnObj.WndHandle = 0
                objADConnObj.ErrorLogFileName = CurrentPath("SELLETOErrorLog.Log")
                objADConnObj.DBFileName = CurrentPath("Reports")

                Oarr = StrServerName.Split("\"c)
                If Oarr.Length > 0 Then
                    If Not String.IsNullOrEmpty(Oarr(0)) Then

                        strDomainNameFQDN = Oarr(0).Remove(0, 1)
                    End If

                End If
                AssignedDomainName = StrServerName
                Me.mstrCurrentUserName = String.Empty
                Me.mstrCurrentUsersPassword = String.Empty
                objADConnObj.GetDCName(StrServerName, strComputerDomain, AssignedDomainController)
                objADConnObj = Nothing
                AssignedDomainController = AssignedDomainController.Replace("\\", "").Trim
                ' Here the missing-controller warning sits inside the server-name branch, so no
                ' warning is logged when StrServerName is empty.
                If AssignedDomainController = String.Empty Then
                    WriteToLog(0, "Unable to find domain controller.The reported information may be incorrect", "Built-in Reports", "FindSubFolderPermissions")

                End If
            End If
            enuConnectionStatus = ConnectionStatus.ConMGRConnectionStatusNotConnected
            bContinueLoop = True
            If IsInteractive = "Y" Then
                If Not String.IsNullOrEmpty(AssignedDomainName) Then
                    ADConnectionManager.GetUserNamePasswordForDomain(AssignedDomainName, Me.mstrCurrentUserName, Me.mstrCurrentUsersPassword)
                End If
                If Not HasRights() And String.IsNullOrEmpty(mstrCurrentUserName) And String.IsNullOrEmpty(mstrCurrentUsersPassword) Then
                    objConnStatus = g_ConnectionManager.GetConnectionStatus(AssignedDomainName)

                    conObj = Nothing

                    If g_ConnectionManager.GetConnectionObject(AssignedDomainName, conObj) = True Then
                        Me.mstrCurrentUserName = conObj.GetInfo(ConnectionManagerPropertyIDs.ConMGRPropertyUserName)
                        Me.mstrCurrentUsersPassword = conObj.GetInfo(ConnectionManagerPropertyIDs.ConMGRPropertyPassword)


                        conObj = Nothing
                    End If

                    If Not (objConnStatus = ConnectionManagerPropertyIDs.ConMGRPropertyLoginCanceled) Then
                        mblnIsConnected = ConnectToComputer(g_ConnectionManager, AssignedDomainName, AssignedDomainController, "root\cimv2", mstrCurrentUserName, mstrCurrentUsersPassword, objWMIService, bContinueLoop, MainWindowHandle, enuConnectionStatus, bServerConnectionSuccess, strErrDesc)
                        If bServerConnectionSuccess Then
                            If g_ConnectionManager.GetConnectionObject(AssignedDomainName, adWMIObj) Then
                                mstrCurrentUserName = adWMIObj.GetInfo(ConnectionManagerPropertyIDs.ConMGRPropertyUserName)
                                mstrCurrentUsersPassword = adWMIObj.GetInfo(ConnectionManagerPropertyIDs.ConMGRPropertyPassword)
                                adWMIObj = Nothing
                            End If
                        End If
                    End If
                Else
                    mblnIsConnected = True
                End If

            Else

                mblnHasAccessRights = HasRights()
            End If
            ShowStatus(mstrCurrentFolderPath, mstrCurrentFolderPath, "", False)
            GetFolderObjectEffectivePermission(strComputerDomain, mstrCurrentFolderPath, lbhidesamperm)
            If lngLevels = 0 Then
                ' Level 0 hands the walk to ProcessDirectory, with blnEnumSubfolders as its first
                ' argument.
                ProcessDirectory(blnEnumSubfolders, mstrCurrentFolderPath, strComputerDomain, lbhidesamperm)
            Else
                ' After a cancel, alCollArrtmp holds only the levels collected so far, and only
                ' those are reported.
                Call FindSubFolderPermissions(strpath, lngLevels, alCollArrtmp)
                For Each strCollArr In alCollArrtmp
                    ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(strCollArr), "", False)
                    ' The root is the first entry of alCollArrtmp and was already passed to GetFolderObjectEffectivePermission
                    ' above, so it is skipped here.
                    If Not String.Equals(strCollArr, mstrCurrentFolderPath) Then
                        GetFolderObjectEffectivePermission(strComputerDomain, strCollArr, lbhidesamperm)
                    End If
                Next strCollArr
            End If


            Exit Sub

        Catch
            ' As in the file variant, error number 5 gets a fixed message and any other number
            ' gets Err.Description.
            If Err.Number = 5 Then

                WriteToLog(Err.Number, "Acess is denied", "Built-in Reports", "FindSubFolderPermissions")
            Else

                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "FindSubFolderPermissions")
            End If

        Finally
        End Try

    End Sub
    ''' <summary>
    ''' Subdirectories are appended before files, after any entries the caller's list already holds.
    ''' If listing directories fails, nothing is added. If listing files fails, the directories
    ''' already added stay.
    ''' </summary>
    Private Sub CollectMainFolder(ByVal strDirPath As String, ByRef CollArr As System.Collections.Generic.List(Of String))
        'This Function Accepts Folder path and a list and fills the list with the paths
        'of the folders and files under that folder
        Try
            Dim DirList As String() = System.IO.Directory.GetDirectories(strDirPath)
            Dim dir As String
            For Each dir In DirList
                CollArr.Add(dir)
            Next
            Dim FileList As String() = System.IO.Directory.GetFiles(strDirPath)
            Dim File As String
            For Each File In FileList
                CollArr.Add(File)
            Next
        Catch
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CollectLevelFolderPathwithfile")
        End Try
    End Sub

End Class
