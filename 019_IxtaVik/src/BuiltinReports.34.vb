' Permission-report helpers: they walk a folder tree to a requested depth, hand each file and
' folder to ValidateFolderPathPermissions, and match principals' stored permission strings against
' what the report asks for. ValidateSubFilePermissions starts the walk. A level of 0 sends it to
' the recursive ValidateDirectoryWithFile; any other level has CollectLevelFolderPath gather paths
' breadth-first through CollectLevelFolderPathwithfileForValidation, and each gathered path is
' then validated. Exceptions raised in the method bodies are caught and reported through
' WriteToLog or the validator stream, and the walk methods also raise a ByRef error flag. The
' permission routines split '#'-separated strings held in dictionaries keyed by SID plus a suffix
' and pass matches on to StoreSearchBasicPermission or the SearchAllItems routines.
Imports System.IO
Imports ARKWECommon

Partial Public Class BuiltinReports
    ''' <summary>
    ''' Read only in ValidateDirectoryWithFile in this file. Once it is True, the remaining files
    ''' and folders there are still enumerated but are neither shown in status nor validated, and no
    ''' further recursion starts, so a running walk winds down without throwing.
    ''' </summary>
    Private mblnReportIsTerminated As Boolean

#Region "Supporting functions"

#Region "Validate Directory File and Recursivly Search for files"
    ''' <summary>
    ''' Breadth-first gather of paths up to levels deep below targetDirectory. Each pass asks
    ''' CollectLevelFolderPathwithfileForValidation for the children of every non-file path in the
    ''' current level, passes that level's list with holdingFolderPath to CopyItems, and then makes
    ''' that list the next level. For levels of 0 or less the loop does not run and the result is
    ''' just targetDirectory. Example with levels = 2: pass 0 lists the root's children, say folder
    ''' A and file f.txt; pass 1 lists A's children and skips f.txt because File.Exists is true for
    ''' it.
    ''' </summary>
    Private Sub CollectLevelFolderPath(ByVal targetDirectory As String, ByVal levels As Long, ByRef folderPathFromLevel As List(Of String), ByRef ErrorFound As Boolean)
        Dim holdingFolderPath As New List(Of String)
        Dim currentNode As New List(Of String)
        Try
            'adding to list holdingFolderPath to hold the folderpath based on user reuest level
            holdingFolderPath.Add(targetDirectory)
            ' The first pass reads from holdingFolderPath itself. This works only because the loop
            ' over currentNode ends before holdingFolderPath is handed to
            ' CopyItems; changing a list while For Each walks it throws.
            currentNode = holdingFolderPath
            'storing the folder path in list upcoming folder path to collect the  folder  values in the next level
            For level As Integer = 0 To CInt(levels - 1)


                Dim upcomingPaths As New List(Of String)


                For Each nodePath As String In currentNode
                    ' Anything that is not an existing file is treated as a folder to expand,
                    ' including a path that no longer exists. Listing such a path fails inside the
                    ' helper, which flags the error and lets the other paths at this level
                    ' continue.
                    If Not System.IO.File.Exists(nodePath) Then
                        CollectLevelFolderPathwithfileForValidation(nodePath, upcomingPaths, ErrorFound)
                    End If

                Next

                CopyItems(upcomingPaths, holdingFolderPath)

                'Assume the current node of collection list to traverse down the hierarchy
                currentNode = upcomingPaths

            Next

            ' folderPathFromLevel is assigned only on success. If anything throws, the caller's
            ' list stays as it was, and ValidateSubFilePermissions is then left with an empty list
            ' to walk.
            folderPathFromLevel = holdingFolderPath

        Catch ex As Exception
            ' The flag is only ever set here, never cleared, so the caller sees True if any step
            ' failed. The error text goes to the validator stream rather than to WriteToLog.
            ErrorFound = True
            ValidatorInfo.OpenValidatorStream.WriteLine("Accessing path " + targetDirectory + " resulted in error :" + Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Appends the immediate subfolders of upperfolderpath, then its files, to nodeCollection
    ''' without clearing it, so one list gathers a whole level across several calls. Within each
    ''' parent, folders come before files.
    ''' </summary>
    Private Sub CollectLevelFolderPathwithfileForValidation(ByVal upperfolderpath As String, ByRef nodeCollection As List(Of String), ByRef ErrorFound As Boolean)
        Try

            'Providing the upperlevel path in get directorie api it  collects the lower level path and appended to node collection list
            For Each directoryPath As String In System.IO.Directory.GetDirectories(upperfolderpath)

                nodeCollection.Add(directoryPath)
            Next
            'Providing the upperlevel path in get file api it  collects the file present in this path and appended to node collection list
            For Each filePath As String In System.IO.Directory.GetFiles(upperfolderpath)

                nodeCollection.Add(filePath)
            Next
        Catch ex As Exception
            ' If GetFiles fails after GetDirectories has succeeded, the subfolders already
            ' appended stay in nodeCollection. The flag is only set, never reset.
            ErrorFound = True

            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CollectLevelFolderPathwithfileForValidation")

        End Try

    End Sub

    ''' <summary>
    ''' Entry point for validating the permissions of a folder's content. levels = 0 means the
    ''' recursive ValidateDirectoryWithFile walk, whose depth then depends on blnEnumSubFolders. Any
    ''' other value means a fixed-depth gather by CollectLevelFolderPath, followed by one
    ''' ValidateFolderPathPermissions call per collected path. ServerName and lbhidesamperm are
    ''' passed on only on the levels = 0 path.
    ''' </summary>
    Private Sub ValidateSubFilePermissions(ByVal ServerName As String, ByVal strTargetDirectory As String, ByVal blnEnumSubFolders As Boolean, ByVal levels As Long, ByVal lbhidesamperm As Boolean, ByVal objectType As String, ByRef ErrorFound As Boolean)
        Dim filePathColl As New List(Of String)
        Dim SubFilePath As String
        Dim blnIsDirNode As Boolean
        Try
            If levels = 0 Then
                ValidateDirectoryWithFile(strTargetDirectory, ServerName, lbhidesamperm, blnEnumSubFolders, ErrorFound)
                Exit Sub
            End If
            'Based on the user request level the folder and file paths are collected and validated
            CollectLevelFolderPath(strTargetDirectory, levels, filePathColl, ErrorFound)
            ' If CollectLevelFolderPath failed, filePathColl is still the empty list created above
            ' and this loop does nothing; ErrorFound already carries the failure.
            For Each SubFilePath In filePathColl
                ' Progress is reported before the mstrCurrentFolderPath check, so an entry that is skipped
                ' still shows in progress.
                ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(SubFilePath), "", False)
                ' An entry equal to mstrCurrentFolderPath under an ordinal, case-sensitive compare is not
                ' validated.
                If Not String.Equals(mstrCurrentFolderPath, SubFilePath) Then
                    ' The flag tells ValidateFolderPathPermissions whether the path is a folder.
                    ' It is True for anything File.Exists rejects, so a path deleted since it was
                    ' collected is also passed as a folder.
                    blnIsDirNode = False
                    If File.Exists(SubFilePath) Then
                        blnIsDirNode = False
                    Else
                        blnIsDirNode = True
                    End If
                    ValidateFolderPathPermissions(SubFilePath, ErrorFound, blnIsDirNode)
                End If
            Next
        Catch ex As Exception
            ErrorFound = True
            ' Error number 5 is logged with the fixed text "Access is denied" in place of
            ' Err.Description; every other number keeps its own description.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "ValidateSubFilePermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ValidateSubFilePermissions")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Validates the files directly in targetDirectory, then each of its subfolders. With
    ''' blnEnumSubFolders True it recurses into every subfolder to full depth; with False it goes
    ''' exactly one level down, validating each subfolder and the files inside it but not the
    ''' subfolders below. Example with False: for root/A/x.txt and root/A/B/y.txt, root's own files,
    ''' A and x.txt are validated, while B and y.txt are not. ValidationStatus acts as an error
    ''' flag, and this method itself only sets it True, in the Catch.
    ''' </summary>
    Public Sub ValidateDirectoryWithFile(ByVal targetDirectory As String, ByVal StrServerName As String, ByVal lbhidesamperm As Boolean, ByVal blnEnumSubFolders As Boolean, ByRef ValidationStatus As Boolean)
        Try
            Dim files As String() = System.IO.Directory.GetFiles(targetDirectory)
            If Not files Is Nothing Then
                ' Process the list of files found in the directory.
                For Each fileName As String In files            ' storing the files path

                    If Not String.IsNullOrEmpty(fileName) Then
                        If Not mblnReportIsTerminated Then
                            ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(fileName), "", False)
                            ValidateFolderPathPermissions(fileName, ValidationStatus, False)
                        End If
                    End If
                Next
            End If
            'Providing the target path the below function enumerates any other subfolder if present
            'Hence in case User selects any folder then the below function lists further subfolders and Files Permission 
            Dim subDirectories As String() = System.IO.Directory.GetDirectories(targetDirectory) 'this api retuns the sub directory list
            If Not subDirectories Is Nothing Then
                ' Process the list of folders found in the directory.
                For Each subFolderName As String In subDirectories
                    If Not subFolderName = "" Then        'check for empty folder
                        If Not mblnReportIsTerminated Then
                            ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(subFolderName), "", False)
                            ' Validate information about this subdirectory.
                            ValidateFolderPathPermissions(subFolderName, ValidationStatus, True)
                            ' If required recurse into the next level. 
                            If blnEnumSubFolders Then
                                ' The recursive call shares ValidationStatus by reference and
                                ' catches its own errors. A failure deep in one subtree therefore
                                ' marks the flag but lets the siblings at this level continue.
                                Call ValidateDirectoryWithFile(subFolderName, StrServerName, lbhidesamperm, blnEnumSubFolders, ValidationStatus)
                            Else
                                ' Lets go further down into the next files
                                Dim subfiles1 As String() = System.IO.Directory.GetFiles(subFolderName)
                                If Not subfiles1 Is Nothing Then
                                    ' Process the list 
                                    For Each SubfilePath As String In subfiles1
                                        If Not String.IsNullOrEmpty(SubfilePath) Then
                                            If Not mblnReportIsTerminated Then
                                                ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(SubfilePath), "", False)

                                                ValidateFolderPathPermissions(SubfilePath, ValidationStatus, False)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Catch e As Exception
            ' One Catch covers the whole method. An error here, such as listing one subfolder's
            ' files in the non-recursive branch, abandons the remaining subfolders of this
            ' targetDirectory; only errors inside a recursive call are contained.
            ValidationStatus = True
            ValidatorInfo.OpenValidatorStream.WriteLine("Accessing path " + targetDirectory + " resulted in error :" + Err.Description)

        End Try
    End Sub
#End Region

    Public Sub IsValidFileSize1(ByRef FilePath As String)
        Dim blnReturnValue As Boolean = False
        Try
            Dim objFileInfo As FileInfo = New FileInfo(FilePath)
            Dim lngFileSize As Long = objFileInfo.Length

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the file's length can be read and is below 2040109465.6. The Long is
    ''' widened for the compare, so 2040109465 bytes passes and 2040109466 fails. A missing path or
    ''' a directory makes FileInfo.Length throw; that is logged and the result stays False.
    ''' </summary>
    Public Function IsValidFileSize(ByRef FilePath As String) As Boolean
        Dim blnReturnValue As Boolean = False
        Try
            Dim objFileInfo As FileInfo = New FileInfo(FilePath)
            Dim lngFileSize As Long = objFileInfo.Length
            If lngFileSize < 2040109465.6 Then
                blnReturnValue = True
            Else
                blnReturnValue = False

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsValidFileSize")

        End Try
        Return blnReturnValue
    End Function
    ''' <summary>
    ''' Maps a bare file name to the next one in the ARKBR sequence: "ARKBR.ark" gives "ARKBR1.ark",
    ''' "ARKBR3.ark" gives "ARKBR4.ark", and so on up to "ARKBR8.ark" giving "ARKBR9.ark".
    ''' "ARKBR9.ark", a full path or any other name gives String.Empty, and the swap is still logged
    ''' with an empty target.
    ''' </summary>
    Public Function SwapDatabase(FileName As String) As String
        Dim swapDB As String = String.Empty

        Try
            If (FileName = "ARKBR.ark") Then
                swapDB = "ARKBR1.ark"
            ElseIf (FileName = "ARKBR1.ark") Then
                swapDB = "ARKBR2.ark"
            ElseIf (FileName = "ARKBR2.ark") Then
                swapDB = "ARKBR3.ark"
            ElseIf (FileName = "ARKBR3.ark") Then
                swapDB = "ARKBR4.ark"
            ElseIf (FileName = "ARKBR4.ark") Then
                swapDB = "ARKBR5.ark"
            ElseIf (FileName = "ARKBR5.ark") Then
                swapDB = "ARKBR6.ark"
            ElseIf (FileName = "ARKBR6.ark") Then
                swapDB = "ARKBR7.ark"
            ElseIf (FileName = "ARKBR7.ark") Then
                swapDB = "ARKBR8.ark"
            ElseIf (FileName = "ARKBR8.ark") Then
                swapDB = "ARKBR9.ark"
            End If
            ' This log entry uses 0 as the number and passes the current time where the other
            ' calls in this file pass "Built-in Reports".
            WriteToLog(0, "Database swapped from " & FileName & " to " & swapDB, Date.Now.ToString(), "SwapDatabase")
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SwapDatabase")
        End Try
        Return swapDB
    End Function


    ''' <summary>
    ''' True if at least one entry equals any of the six names below: three literals plus the
    ''' constants READ, WRITE and READ_AND_WRITE. The loop does not stop at the first match, but the
    ''' result can only go from False to True. An empty list gives False; a list of Nothing makes
    ''' For Each throw, which is logged and also gives False.
    ''' </summary>
    Public Function IsBasicPermission(strSecurity As List(Of String)) As Boolean
        Dim Result As Boolean
        Result = False

        Try
            For Each strPermission As String In strSecurity
                Select Case strPermission
                    Case "Modify"
                        Result = True
                    Case "Read and Execute (List Folder Contents)"
                        Result = True
                    Case "Read,Write and Execute"
                        Result = True
                    Case READ
                        Result = True
                    Case WRITE
                        Result = True
                    Case READ_AND_WRITE
                        Result = True
                End Select
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsBasicPermission")

        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Runs the same check over three principal dictionaries in turn (share, folder and
    ''' share-file), each paired with its own holding basic and advanced dictionaries. Only the
    ''' keys, the SIDs, of the principal dictionaries are read. For each SID that
    ''' TranslateAccountSidWithoutType resolves to a non-empty string, the specific search runs when
    ''' any of BasicPermissions, AdvancedPermissions or CommonPermissions has entries, and the
    ''' all-principal search runs when all three are empty.
    ''' </summary>
    Private Sub SearchAllItemsPermissionFromDictionary(ByRef SharePrincipalPermissions As Dictionary(Of String, String), ByRef ShareHoldingBasicPermssions As Dictionary(Of String, String), ByRef ShareHoldingAdvancedPermissions As Dictionary(Of String, String), ByRef FolderPrincipalPermissions As Dictionary(Of String, String), ByRef FolderHoldingBasicPermssions As Dictionary(Of String, String), ByRef FolderHoldingAdvancedPermissions As Dictionary(Of String, String), ByRef ShareFilePrincipalPermissions As Dictionary(Of String, String), ByRef ShareFileHoldingBasicPermssions As Dictionary(Of String, String), ByRef ShareFileHoldingAdvancedPermissions As Dictionary(Of String, String), ByRef strShareName As String, ByRef strShareFolderName As String, ByVal strServerName As String, ByVal strFolderPath As String, ByVal strParentPath As String, ByVal ObjectType As String)
        Dim strCurrentSID As String = String.Empty
        Dim strSIDType As String = String.Empty
        Dim strAccountType As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim NewSelectedPermissionList As New List(Of String)
        Dim NewStoredPermissionList As New List(Of String)
        Dim ExtrapermissionsSID As String = String.Empty
        Dim fullDomainName As New System.Text.StringBuilder
        Try
            'Iterate through each user for selected permisions set in user interface
            For Each userSID As String In SharePrincipalPermissions.Keys
                If String.IsNullOrEmpty(userSID) = False Then
                    Dim basicValues As String = String.Empty

                    ' The server comes from strFolderPath's UNC path, not from strServerName. If
                    ' basicValues is still empty after the call, this SID is skipped.
                    TranslateAccountSidWithoutType(userSID, GetServerNameFromUNCPath(strFolderPath), basicValues)

                    'if the user contains permission at current level then proceed with validation  
                    If String.IsNullOrEmpty(basicValues) = False Then
                        ' Or, unlike OrElse, evaluates all three Count properties. If any of the
                        ' three collections is Nothing, this throws, is logged, and ends the whole
                        ' method.
                        If BasicPermissions.Count > 0 Or AdvancedPermissions.Count > 0 Or CommonPermissions.Count > 0 Then
                            SearchAllItemsForPrincipalPermissions(ShareHoldingBasicPermssions, ShareHoldingAdvancedPermissions, SelectedAceTypes, userSID, basicValues, strServerName, strShareName, strShareFolderName, strFolderPath, ObjectType)

                        Else
                            SearchAllItemsForAllPrincipalPermissions(ShareHoldingBasicPermssions, ShareHoldingAdvancedPermissions, SelectedAceTypes, userSID, basicValues, strServerName, strShareName, strShareFolderName, strFolderPath, ObjectType, IsBasic)

                        End If
                    End If
                End If
            Next

            'Iterate through each user for selected permisions set in user interface
            For Each folderuserSID As String In FolderPrincipalPermissions.Keys
                Dim folderbasicValues As String = String.Empty
                If String.IsNullOrEmpty(folderuserSID) = False Then

                    TranslateAccountSidWithoutType(folderuserSID, GetServerNameFromUNCPath(strFolderPath), folderbasicValues)

                    'if the user contains permission at current level then proceed with validation  
                    If String.IsNullOrEmpty(folderbasicValues) = False Then
                        If BasicPermissions.Count > 0 Or AdvancedPermissions.Count > 0 Or CommonPermissions.Count > 0 Then
                            SearchAllItemsForPrincipalPermissions(FolderHoldingBasicPermssions, FolderHoldingAdvancedPermissions, SelectedAceTypes, folderuserSID, folderbasicValues, strServerName, strShareName, strShareFolderName, strFolderPath, ObjectType)

                        Else
                            SearchAllItemsForAllPrincipalPermissions(FolderHoldingBasicPermssions, FolderHoldingAdvancedPermissions, SelectedAceTypes, folderuserSID, folderbasicValues, strServerName, strShareName, strShareFolderName, strFolderPath, ObjectType, IsBasic)

                        End If
                    End If
                End If
            Next


            'Iterate through each user for selected permisions set in user interface
            For Each sharefileuserSID As String In ShareFilePrincipalPermissions.Keys
                Dim sharefilebasicValues As String = String.Empty
                If String.IsNullOrEmpty(sharefileuserSID) = False Then

                    TranslateAccountSidWithoutType(sharefileuserSID, GetServerNameFromUNCPath(strFolderPath), sharefilebasicValues)

                    'if the user contains permission at current level then proceed with validation  
                    If String.IsNullOrEmpty(sharefilebasicValues) = False Then
                        If BasicPermissions.Count > 0 Or AdvancedPermissions.Count > 0 Or CommonPermissions.Count > 0 Then
                            SearchAllItemsForPrincipalPermissions(ShareFileHoldingBasicPermssions, ShareFileHoldingAdvancedPermissions, SelectedAceTypes, sharefileuserSID, sharefilebasicValues, strServerName, strShareName, strShareFolderName, strFolderPath, ObjectType)

                        Else
                            SearchAllItemsForAllPrincipalPermissions(ShareFileHoldingBasicPermssions, ShareFileHoldingAdvancedPermissions, SelectedAceTypes, sharefileuserSID, sharefilebasicValues, strServerName, strShareName, strShareFolderName, strFolderPath, ObjectType, IsBasic)

                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsPermissionFromDictionary")
        Finally
            strSIDType = Nothing
            strAccountType = Nothing
            strCurrentSID = Nothing
            strUserName = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Splits the '#'-separated StoredPermissions into distinct non-empty names in first-seen order
    ''' and hands them back through PresentPermissions. For example, "Read##Write#Read" gives Read,
    ''' Write. The returned Boolean is False on every path, so callers get the result only through
    ''' PresentPermissions.
    ''' </summary>
    Public Function SearchForAllEqualityPermissions(ByRef SelectedPermissions As List(Of String), ByVal ObjectSID As String, ByVal StoredPermissions As String, ByRef PresentPermissions As List(Of String), ByRef Extrapermissions As List(Of String)) As Boolean
        Dim CheckPermissionStatus As Boolean
        Dim SplittedBasicPermissions As String()
        Dim ActualSelectedPermissions As New List(Of String)
        Dim ActualStoredPermissions As New List(Of String)
        Dim AdditionalStoredPermissions As New List(Of String)

        Dim Delimiter() As String = {"#"}
        CheckPermissionStatus = False
        Try
            'Parse the stored basic and advanced permissons in [delimiter] to get individual permissionsand hold in list for validation 
            SplittedBasicPermissions = StoredPermissions.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)
            'Traverse through each item in the basic and advance permission list
            'if splitted permission array does not contain any value then make one item as FULL CONTROL(this is in the case of deny as deny full control is not storedn permission list
            If IsNothing(SplittedBasicPermissions) = False AndAlso SplittedBasicPermissions.Length > 0 Then
                For Each strSplittedPermission As String In SplittedBasicPermissions
                    If String.IsNullOrEmpty(strSplittedPermission) = False Then
                        If ActualStoredPermissions.Contains(strSplittedPermission) = False Then
                            ActualStoredPermissions.Add(strSplittedPermission)
                        End If
                    End If
                Next
            Else
                ' An empty split yields an empty list unless this is an audit report, in which
                ' case the list holds just "Full Control".
                If IsAuditReport Then
                    If ActualStoredPermissions.Contains("Full Control") = False Then
                        ActualStoredPermissions.Add("Full Control")
                    End If
                End If
            End If
            ' Clear empties the list object the caller passed in, and the ByRef assignment then
            ' points the caller's variable at the new list, so any other reference to the old list
            ' sees it emptied. If Split threw because StoredPermissions is Nothing, neither step
            ' runs and the caller's list is untouched.
            PresentPermissions.Clear()
            PresentPermissions = ActualStoredPermissions ' to avoid duplication



        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForAllEqualityPermissions")
        End Try
        Return CheckPermissionStatus
    End Function

    ''' <summary>
    ''' Records Full Control entries for one SID. InheritanceType picks the allow or deny branch,
    ''' and each branch checks up to four dictionary entries. Two are basic and advanced under the
    ''' inherited key (SID plus ALLOW or DENY, recorded with YES), and two are basic and advanced
    ''' under the not-inherited key (SID plus "$AllowNI" or "$DenyNI", recorded with NO). Each entry
    ''' whose '#'-split tokens include "Full Control" produces one StoreSearchBasicPermission call,
    ''' so one SID can be recorded up to four times. The function never assigns its result, so it
    ''' returns False.
    ''' </summary>
    Public Function SearchAllItemsForAllFullControlPermissions(ByRef HoldingBasicPermssions As Dictionary(Of String, String), ByRef HoldingAdvancedPermissions As Dictionary(Of String, String), ByVal Username As String, ByVal strFolderPath As String, ByVal strCurrentSID As String, ByVal InheritanceType As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ObjectType As String, IsBasic As Boolean) As Boolean
        Dim IsAllInheritance, IsNoInheritOnly, IsInheritedOnly As Boolean
        Dim NewSelectedPermissionList As New List(Of String)
        Dim NewStoredPermissionList As New List(Of String)
        Dim ExtrapermissionsSID As String = String.Empty
        Dim StoredPermissionSID As String = String.Empty
        Dim BasicValues As String()
        Dim AdvancedValues As String()
        Dim Delimiter() As String = {"#"}

        'initialize the flags for the validation of inherited and not inherited entries with response to the inheritance check selected
        IsAllInheritance = False
        IsInheritedOnly = False
        IsNoInheritOnly = False
        Try

            ' These flags come from the class-level InheritanceMode, not from the InheritanceType
            ' parameter. A value other than 0, 1 or 2 leaves all three False, so no entry passes
            ' any gate below and nothing is stored.
            Select Case InheritanceMode

                Case 0
                    'both inherited and not inherited entries are validated
                    IsAllInheritance = True

                Case 1
                    'only the inherited entries are validated
                    IsInheritedOnly = True

                Case 2
                    'only the not inherited entries are validated
                    IsNoInheritOnly = True

            End Select


            ' An InheritanceType other than ALLOW_ONLY or DENY_ONLY matches no case, and the
            ' function stores nothing.
            Select Case InheritanceType

                Case ALLOW_ONLY

                    If (HoldingBasicPermssions.ContainsKey(strCurrentSID & ALLOW)) Then
                        HoldingBasicPermssions.TryGetValue((strCurrentSID & ALLOW), StoredPermissionSID)

                        ' A stored value of Nothing makes Split throw. The Catch logs it, and
                        ' every remaining lookup in this call is skipped.
                        BasicValues = StoredPermissionSID.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)

                        For Each Value As String In BasicValues

                            Select Case Value

                                Case "Full Control"

                                    If (IsAllInheritance Or IsInheritedOnly) Then
                                        StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Value, strCurrentSID, ALLOW_ONLY, YES, ObjectType)
                                        ' Exit For stops at the first Full Control token, so
                                        ' duplicates within one stored string give a single
                                        ' record.
                                        Exit For
                                    End If

                            End Select
                        Next
                    End If
                    StoredPermissionSID = String.Empty

                    'comparing full control advanced ace
                    If (HoldingAdvancedPermissions.ContainsKey(strCurrentSID & ALLOW)) Then
                        HoldingAdvancedPermissions.TryGetValue((strCurrentSID & ALLOW), StoredPermissionSID)

                        AdvancedValues = StoredPermissionSID.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)

                        For Each Value As String In AdvancedValues

                            Select Case Value

                                Case "Full Control"

                                    If (IsAllInheritance Or IsInheritedOnly) Then
                                        ' Advanced matches go through StoreSearchBasicPermission
                                        ' with the same arguments as the basic match above. A SID
                                        ' holding inherited Full Control in both dictionaries is
                                        ' therefore recorded twice with identical arguments.
                                        StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Value, strCurrentSID, ALLOW_ONLY, YES, ObjectType)
                                        Exit For
                                    End If

                            End Select
                        Next
                    End If
                    BasicValues = Nothing
                    AdvancedValues = Nothing

                    'comparing not inherited full control basic ace
                    If (HoldingBasicPermssions.ContainsKey(strCurrentSID & "$AllowNI")) Then
                        HoldingBasicPermssions.TryGetValue((strCurrentSID & "$AllowNI"), StoredPermissionSID)

                        BasicValues = StoredPermissionSID.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)

                        For Each Value As String In BasicValues

                            Select Case Value

                                Case "Full Control"

                                    If (IsAllInheritance Or IsNoInheritOnly) Then
                                        StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Value, strCurrentSID, ALLOW_ONLY, NO, ObjectType)
                                        Exit For
                                    End If

                            End Select
                        Next
                    End If
                    StoredPermissionSID = String.Empty

                    'comparing not inherited full control advanced ace
                    If (HoldingAdvancedPermissions.ContainsKey(strCurrentSID & "$AllowNI")) Then
                        HoldingAdvancedPermissions.TryGetValue((strCurrentSID & "$AllowNI"), StoredPermissionSID)

                        AdvancedValues = StoredPermissionSID.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)

                        For Each Value As String In AdvancedValues

                            Select Case Value

                                Case "Full Control"

                                    If (IsAllInheritance Or IsNoInheritOnly) Then
                                        StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Value, strCurrentSID, ALLOW_ONLY, NO, ObjectType)
                                        Exit For
                                    End If

                            End Select
                        Next
                    End If

                ' Mirrors the allow branch, using the DENY and "$DenyNI" keys and recording
                ' DENY_ONLY as the type.
                Case DENY_ONLY
                    'checking the deny basicpermission
                    If (HoldingBasicPermssions.ContainsKey(strCurrentSID & DENY)) Then
                        HoldingBasicPermssions.TryGetValue((strCurrentSID & DENY), StoredPermissionSID)

                        BasicValues = StoredPermissionSID.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)

                        For Each Value As String In BasicValues

                            Select Case Value

                                Case "Full Control"

                                    If (IsAllInheritance Or IsInheritedOnly) Then
                                        StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Value, strCurrentSID, DENY_ONLY, YES, ObjectType)
                                        Exit For
                                    End If

                            End Select
                        Next
                    End If
                    StoredPermissionSID = String.Empty

                    'checking the deny advanced permission
                    If (HoldingAdvancedPermissions.ContainsKey(strCurrentSID & DENY)) Then
                        HoldingAdvancedPermissions.TryGetValue((strCurrentSID & DENY), StoredPermissionSID)

                        AdvancedValues = StoredPermissionSID.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)

                        For Each Value As String In AdvancedValues

                            Select Case Value

                                Case "Full Control"

                                    If (IsAllInheritance Or IsInheritedOnly) Then
                                        StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Value, strCurrentSID, DENY_ONLY, YES, ObjectType)
                                        Exit For
                                    End If

                            End Select
                        Next
                    End If
                    BasicValues = Nothing
                    AdvancedValues = Nothing

                    'checking the not inherited deny basic permission
                    If (HoldingBasicPermssions.ContainsKey(strCurrentSID & "$DenyNI")) Then
                        HoldingBasicPermssions.TryGetValue((strCurrentSID & "$DenyNI"), StoredPermissionSID)

                        BasicValues = StoredPermissionSID.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)

                        For Each Value As String In BasicValues

                            Select Case Value

                                Case "Full Control"

                                    If (IsAllInheritance Or IsNoInheritOnly) Then
                                        StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Value, strCurrentSID, DENY_ONLY, NO, ObjectType)
                                        Exit For
                                    End If

                            End Select
                        Next
                    End If
                    StoredPermissionSID = String.Empty

                    'checking the not inherited deny advanced permission
                    If (HoldingAdvancedPermissions.ContainsKey(strCurrentSID & "$DenyNI")) Then
                        HoldingAdvancedPermissions.TryGetValue((strCurrentSID & "$DenyNI"), StoredPermissionSID)

                        AdvancedValues = StoredPermissionSID.Split(Delimiter, StringSplitOptions.RemoveEmptyEntries)

                        For Each Value As String In AdvancedValues

                            Select Case Value

                                Case "Full Control"

                                    If (IsAllInheritance Or IsNoInheritOnly) Then
                                        StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Value, strCurrentSID, DENY_ONLY, NO, ObjectType)
                                        Exit For
                                    End If

                            End Select
                        Next
                    End If

            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsForAllFullControlPermissions")
        End Try
    End Function
#End Region

End Class
