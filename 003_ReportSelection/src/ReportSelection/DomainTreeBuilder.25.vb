Imports ARKWECommon
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region " Functions"
    '	***********************************************************************************************
    '	Name			:	ApplyScanProfileToTree 
    '	Purpose			:	if current selection in source control treeview is not NULL
    '                       It doesn't modify the tree but 
    '                       If ForceRefresh is true or the current scanprofile name in menu command 
    '                       is different from the newly selected profile name in the combo, then
    '                       call the program's callback function to 'apply' the scanprofile to Sourcecontrol 
    '	***********************************************************************************************
    Public Function ApplyScanProfileToTree(ByRef objSourceWindow As Object, _
                                           ByRef objTreeview As System.Windows.Forms.TreeView, _
                                           ByVal strCurrentScanProfileName As String, _
                                           ByVal strNewScanProfileName As String, _
                                           ByVal blnForceRefreshProfile As Boolean, _
                                           ByRef strAppliedProfileName As String) As Boolean

        On Error GoTo ErrHandler

        ApplyScanProfileToTree = False
        strAppliedProfileName = vbNullString

        Dim blnListRefreshed As Boolean : blnListRefreshed = False
        Dim blnSuccess As Boolean : blnSuccess = False

        ' If the tree is Nothing, nothing is applied, strAppliedProfileName stays empty, and the
        ' function still returns True.
        If Not (objTreeview Is Nothing) Then
            ' Profile names are compared without regard to case, so a change that only alters case
            ' does not refresh unless the refresh is forced.
            If (((UCase(strCurrentScanProfileName) <> UCase(strNewScanProfileName))) Or blnForceRefreshProfile) Then
                'apply new profile
                strAppliedProfileName = strNewScanProfileName
                ' The new name is stored on the source window before the refresh, so the refresh
                ' sees it.
                objSourceWindow.ScanProfileName = strAppliedProfileName
                blnListRefreshed = True
            End If
        End If

        If blnListRefreshed = True Then
            RefreshData(116, AppConstants.SourceControl2.SourceControlTreeView)
        End If

        blnSuccess = True

lblExit:

        ' This returns False only when an error jumped to the handler before blnSuccess was set.
        ApplyScanProfileToTree = blnSuccess

        Exit Function

ErrHandler:
        Call WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ApplyScanProfileToTree")
        Resume lblExit
    End Function

    '	***********************************************************************************************
    '	Name			:	ApplyScanProfileToTree1 
    '	Purpose			:	if current selection in source control treeview is not NULL
    '                       It doesn't modify the tree but 
    '                       If ForceRefresh is true or the current scanprofile name in menu command 
    '                       is different from the newly selected profile name in the combo, then
    '                       call the program's callback function to 'apply' the scanprofile to Sourcecontrol 
    '	***********************************************************************************************
    Public Function ApplyScanProfileToTree1(ByRef objSourceWindow As Object, _
                                           ByRef objTreeview As System.Windows.Controls.TreeView, _
                                           ByVal strCurrentScanProfileName As String, _
                                           ByVal strNewScanProfileName As String, _
                                           ByVal blnForceRefreshProfile As Boolean, _
                                           ByRef strAppliedProfileName As String) As Boolean

        On Error GoTo ErrHandler

        ApplyScanProfileToTree1 = False
        strAppliedProfileName = vbNullString

        Dim blnListRefreshed As Boolean : blnListRefreshed = False
        Dim blnSuccess As Boolean : blnSuccess = False

        ' Works the same as ApplyScanProfileToTree, but for the WPF TreeView: a tree that is
        ' Nothing applies nothing and still returns True.
        If Not (objTreeview Is Nothing) Then
            If (((UCase(strCurrentScanProfileName) <> UCase(strNewScanProfileName))) Or blnForceRefreshProfile) Then
                'apply new profile
                strAppliedProfileName = strNewScanProfileName
                ' Stores the new name on the source window before RefreshData1 runs, so the WPF
                ' refresh sees it.
                objSourceWindow.ScanProfileName = strAppliedProfileName
                blnListRefreshed = True
            End If
        End If

        If blnListRefreshed = True Then
            RefreshData1(116, AppConstants.SourceControl2.SourceControlTreeView)
        End If

        blnSuccess = True

lblExit:

        ApplyScanProfileToTree1 = blnSuccess

        Exit Function

ErrHandler:
        Call WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ApplyScanProfileToTree")
        Resume lblExit
    End Function

#Region " Favorites"

    '***********************************************************************************************
    '   Name        :   CreateScanProfileFromFavorites
    '   Purpose     :   Creates a scan profile from the selected favorites.  
    '
    '	Inputs      :   N/A 
    '	Outputs 	:   Boolean. True on success. 
    '	Initial Version     :	7.7
    '***********************************************************************************************
    Public Function CreateScanProfileFromFavorites() As Boolean

        On Error GoTo ErrHandler

        Dim adoConn As Object
        Dim adoRst As Object

        Dim varSelectedComputerList() As String
        Dim i As Integer
        Dim blnSuccess As Boolean
        Dim blnCPFromFavComputers As Boolean
        Dim objSP As NorbeVo.ScanProfile

        blnCPFromFavComputers = False
        blnSuccess = False

        adoConn = Nothing
        adoRst = Nothing

        varSelectedComputerList = Nothing

        Dim strDBFile As String
        ' The favourites table and the profile created from it both use ARKInfo.src in the
        ' application folder.
        strDBFile = CurrentPath("ARKInfo.src", True)

        adoConn = CreateObject("ADODB.Connection")

        If OpenConnection(adoConn, strDBFile) Then

            adoRst = CreateObject("ADODB.Recordset")
            ' The cursor location is set to client before opening, so RecordCount holds the real
            ' row count that sizes the array; a server-side forward-only cursor would not supply
            ' it.
            adoRst.CursorLocation = CursorLocationEnum.adUseClient

            If OpenRecordSet(adoRst, "SELECT [Host Name] from [tblFavorites]", adoConn, CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then

                If Not (adoRst.EOF) Then
                    ' The array has exactly one slot per favourite, so the read loop below fills
                    ' indices 0 to RecordCount - 1. An empty table leaves the array as Nothing and
                    ' the flag False, so no profile is created and the favourites are kept.
                    ReDim varSelectedComputerList(adoRst.recordcount - 1)
                    blnCPFromFavComputers = True
                    i = 0
                End If

                Do While Not adoRst.EOF

                    varSelectedComputerList(i) = adoRst("Host Name").Value
                    i = i + 1
                    adoRst.MoveNext()
                Loop

            End If

        End If


        If blnCPFromFavComputers Then
            'Create new profile from the texts based on selected computers
            objSP = New NorbeVo.ScanProfile

            ' The profile is created only if the scan profile object initialises against the
            ' application folder and error log.
            If objSP.Initialize(CurrentPath(vbNullString, True), CurrentPath("ARKWEErrorLog.Log", True), "9.0") Then

                ' The profile is always named "Favorites", is host based, and replaces any
                ' existing profile of that name.
                blnSuccess = objSP.CreateProfileFromComputerList("Favorites", ARKWECommon.mVariables.ScanProfileTypeEnum.PROFILE_TYPE_HOST_BASED, NorbeVo.ScanProfile.ScanProfileCreationDispositionEnum.SCAN_PROFILE_CREATION_DISPOSITION_OVERWRITE_EXISTING, varSelectedComputerList)

            End If

            ' Delete all the Favorites from Db file once the profile has been created.
            If blnSuccess Then Zap("tblFavorites", strDBFile, "")
        End If

lblExit:
        Call CloseConnection(adoConn)
        Call CloseRecordset(adoRst, True)

        objSP = Nothing


        If blnCPFromFavComputers Then
            varSelectedComputerList = Nothing
        End If

        CreateScanProfileFromFavorites = blnSuccess

        Exit Function

ErrHandler:
        Call WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CreateScanProfileFromFavorites")
        Resume lblExit
    End Function

#End Region

    '***********************************************************************************************
    '   Name        :   IsDomainResourceName
    '   Purpose     :   Checks if the passed in resource name is that of a domain resource

    '	Inputs      :   ResourceName	
    '	Outputs 	:   True if the resource is a domain level resource, false otherwise
    '	Initial Version     :	9.0
    '***********************************************************************************************

    Public Function IsDomainResourceName(ByVal strResourceName As String) As Boolean

        If Not ISEmpty(Trim(strResourceName)) Then


            ' The match is exact and case-sensitive. Any other name, including a blank one,
            ' returns False.
            If (strResourceName = "Domains") Or _
               (strResourceName = "NetworkConfigurations") Or _
               (strResourceName = "OSInfos") Or _
               (strResourceName = "PrinterInfos") Or _
               (strResourceName = "HardwareInfos") Or _
               (strResourceName = "IEConfigurations") Or _
               (strResourceName = "DisplayConfigurations") Or _
               (strResourceName = "ComputerStatusInfos") Or _
               (strResourceName = "Registrys") Or _
               (strResourceName = "EnvironmentInfos") Or _
               (strResourceName = "Inventory Summary") Then

                IsDomainResourceName = True
            Else
                IsDomainResourceName = False
            End If


        End If

        Exit Function
    End Function


    '***********************************************************************************************
    '	Name			:	GetComputerDomainName
    '	Purpose			:	Look up the account domain name using the server name
    '
    '	Inputs			:	ServerName		- string
    '					
    '	Outputs 		:	DomainName 	- if successful
    '	 Changes	    :	Added UserPassword, Handletowindow and ShowConnectAsDlg as inputs 
    '                       -changed name to strNetbiosDomainName from strDomainName
    '	
    '	Initial Version :	Version 1.0.3
    '***********************************************************************************************
    Public Function GetComputerDomainName(ByVal strComputerName As String, _
                                          ByVal strUserName As String, _
                                          ByVal strPassword As String, _
                                          ByVal blnShowConnectAsDlg As Boolean, _
                                          ByVal lngHandletoWindow As Integer, _
                                          ByRef strNetbiosDomainName As String, _
                                          ByRef strNetbiosComputerName As String, _
                                          ByRef varErrorInfo As Object) As Boolean

        On Error GoTo ErrHandler

        Dim blnSuccess As Boolean
        Dim lngRetVal As Integer
        Dim strErrorDetails As String = ""

        GetComputerDomainName = False
        strNetbiosDomainName = vbNullString
        strNetbiosComputerName = vbNullString


        lngRetVal = ARKWECommon.Utilities.GetNetBiosNameEX(lngHandletoWindow, strComputerName, strUserName, strPassword, _
                                               blnShowConnectAsDlg, strNetbiosDomainName, strNetbiosComputerName, strErrorDetails)

        ' Any non-zero return from GetNetBiosNameEX is a failure. The ByRef name outputs then keep
        ' whatever the call left in them after being cleared above.
        If (lngRetVal <> 0) Then

            ' -1 gets a fixed message that replaces any details returned by the call.
            If (lngRetVal = -1) Then
                strErrorDetails = "An exception occurred."
            End If

            ' The error info is a two-element array: index 0 holds the numeric code and index 1
            ' the message. The error handler below returns the same shape.
            varErrorInfo = New Object(1) {}
            varErrorInfo(0) = lngRetVal

            ' This guarantees the message slot is never blank.
            If (ISEmpty(strErrorDetails)) Then
                strErrorDetails = "An unknown error occurred."
            End If

            varErrorInfo(1) = strErrorDetails
            blnSuccess = False

            Call WriteToLog(lngRetVal, strErrorDetails, "ARKWE-Main-mGlob", "GetComputerDomainName")

        Else

            blnSuccess = True

        End If


lblExit:

        GetComputerDomainName = blnSuccess

        Exit Function

ErrHandler:

        ' Runtime errors are reported in the same {code, message} form as return-code failures,
        ' using Err.Number as the code.
        lngRetVal = Err.Number
        strErrorDetails = Err.Description
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngRetVal
        varErrorInfo(1) = strErrorDetails
        blnSuccess = False

        Call WriteToLog(lngRetVal, strErrorDetails, "ARKWE-Main-mGlob", "GetComputerDomainName")
        Resume lblExit
    End Function

    '***********************************************************************************************
    '	Name			:	LookupEvaluationDomainList 
    '					(Renamed from LookUpScanProfileDomainList)
    '	Purpose			:	Looks up the EvalDomainList to see if a domain name exists already in the list
    '				
    '	Inputs			:	DomainName 				- string	
    '						EvalDomainList	- string array
    '					
    '	Outputs 		:	Boolean (True)		- DomainName exists already
    '				     	(False)		- DomainName does not exist
    '	Initial Version :	Version 1.0.3
    ' Changes           :
    ' 7.0: Changed the name to LookupEvaluationDomainList from LookUpScanProfileDomainList 
    '***********************************************************************************************


    Public Function LookupEvaluationDomainList(ByVal strDomainName As String, _
                                               ByRef varEvalDomainList As Object) As Boolean


        On Error GoTo ErrHandler

        Dim blnFound As Boolean
        Dim intDomainIndex As Short

        blnFound = False

        ' A blank name or a list that is Nothing always returns False.
        If Not ISEmpty(Trim(strDomainName)) Then

            If Not IsNothing(varEvalDomainList) Then

                ' The comparison is case-insensitive, so "CORP" matches "corp".
                For intDomainIndex = 0 To UBound(varEvalDomainList)

                    If LCase(strDomainName) = LCase(varEvalDomainList(intDomainIndex)) Then
                        blnFound = True
                        Exit For
                    End If

                Next intDomainIndex

            End If

        End If

lblExit:
        LookupEvaluationDomainList = blnFound
        Exit Function

ErrHandler:

        Call WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LookupEvaluationDomainList")
        Resume lblExit

    End Function

    '***********************************************************************************************
    '   Name            :   UpdateAppEvalDomainList
    '   Purpose         :   Updates the evaluation domain list
    '
    '   Inputs          :   ByRef varAppEvaluationDomainList as string array
    '                   :   strDomainName as String
    '
    '   Outputs         :   N/A
    '***********************************************************************************************

    Public Function UpdateAppEvalDomainList(ByRef varAppEvaluationDomainList As Object, _
                                            ByVal strDomainName As String) As Boolean
        Dim intCount As Short

        ' A blank name leaves both the list and the stored count unchanged.
        If Not ISEmpty(Trim(strDomainName)) Then

            ' An uninitialised list becomes a one-element array, which gives a count of 1.
            If IsNothing(varAppEvaluationDomainList) Then

                intCount = 0
                ReDim varAppEvaluationDomainList(intCount)
                varAppEvaluationDomainList(intCount) = strDomainName

            Else

                intCount = UBound(varAppEvaluationDomainList)
                ' The name is appended even if it is already in the list, so duplicates raise the
                ' count. For example, an existing list with UBound 2 grows to UBound 3, and the
                ' count becomes 4.
                ReDim Preserve varAppEvaluationDomainList(intCount + 1)
                varAppEvaluationDomainList(intCount + 1) = strDomainName

            End If

            If Not IsNothing(varAppEvaluationDomainList) Then
                SetAppEvalDomainCount(UBound(varAppEvaluationDomainList) + 1)
            End If

        End If

    End Function

    '***********************************************************************************************
    '   Name            :   SetAppEvalDomainCount
    '   Purpose         :   Sets the domain count for the application
    '
    '   Inputs          :   iDomainCount as Short
    '
    '   Outputs         :   N/A
    '
    '***********************************************************************************************

    Public Function SetAppEvalDomainCount(ByVal iDomainCount As Short) As Boolean

        ' Zero or negative counts are rejected, leaving the global count as it was.
        If (iDomainCount > 0) Then
            AppConstants.giAppEvaluationDomainCount = iDomainCount
            SetAppEvalDomainCount = True
        Else
            SetAppEvalDomainCount = False
        End If


    End Function

    '***********************************************************************************************
    '   Name        :   SaveEvaluationDomainName
    '   Purpose     :   Opens the database and creates a recordset.
    '                   Adds the evaluation domain name to the database file.
    '   Inputs      :   FlatDomainName 	- string
    '   Outputs     :   True on success
    '***********************************************************************************************

    Public Function SaveEvaluationDomainName(ByVal strFlatDomainName As String) As Boolean

        On Error GoTo ErrHandler

        Dim objAdoConnection As Object = Nothing
        Dim objAdoRecordSet As Object = Nothing
        Dim blnConnected As Boolean = False
        Dim blnRecordSetOpened As Boolean = False

        SaveEvaluationDomainName = False

        ' A blank or whitespace-only name returns False without opening the database.
        If Not ISEmpty(Trim(strFlatDomainName)) Then
            objAdoConnection = CreateObject("ADODB.Connection")
            blnConnected = OpenConnection(objAdoConnection, CurrentPath("ARKevn.dat", True))
            'Open the ADOConnection
            If blnConnected Then
                objAdoRecordSet = CreateObject("ADODB.Recordset")
                ' "WHERE 1=2" opens an empty, updatable recordset that only provides the table
                ' layout, so AddNew appends a row without reading existing rows.
                blnRecordSetOpened = OpenRecordSet(objAdoRecordSet, "SELECT * FROM [tblEvalInfo] WHERE 1=2", objAdoConnection, CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                If blnRecordSetOpened Then
                    objAdoRecordSet.AddNew()
                    objAdoRecordSet("DomainName") = strFlatDomainName
                    objAdoRecordSet.Update()
                    SaveEvaluationDomainName = True
                    'Save the changes to the recordset in the file
                End If
            End If
        End If
lblExit:
        ' The recordset and connection are closed here only for the Access back end.
        If (ADConnectionManager.BackEndDatabase = 0) Then
            Call CloseRecordset(objAdoRecordSet, True)
        End If
        If (ADConnectionManager.BackEndDatabase = 0) Then
            Call CloseConnection(objAdoConnection)
        End If
        Exit Function
ErrHandler:
        Call WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "SaveEvaluationDomainName")
        SaveEvaluationDomainName = False
        Resume lblExit
    End Function

    '***********************************************************************************************
    '   Name        :   IsValidHostSelection
    '   Purpose     :   Returns true if the selected node is a computer.
    '
    '   Inputs      :   Selected treenode
    '   Outputs     :   Boolean. True on success
    '***********************************************************************************************

    Public Function IsValidHostSelection(ByRef objTreeNode As System.Windows.Forms.TreeNode) As Boolean

        Dim strDomainName As String = String.Empty
        Dim strComputerName As String = String.Empty

        If Not (objTreeNode Is Nothing) Then
            ' A node with the "computers" image is a domain node, so no computer is selected. Only
            ' a "greencomputer" node that has a parent yields a computer name.
            If (objTreeNode.ImageKey = "computers") Then
                strDomainName = objTreeNode.Text
                ' no computer is selected

            ElseIf (objTreeNode.ImageKey = "greencomputer") Then
                If Not (objTreeNode.Parent Is Nothing) Then
                    strDomainName = objTreeNode.Parent.Text
                    strComputerName = objTreeNode.Text
                End If
            End If

        End If

        ' Returns True only when a computer name was taken from a "greencomputer" node; otherwise
        ' it returns False.
        If Not ISEmpty(strComputerName) Then
            IsValidHostSelection = True
        End If

    End Function

    '***********************************************************************************************
    '   Name        :   IsValidComboHostSelection
    '   Purpose     :   Returns true if the selected node is a computer.
    '                   if false, error message is shown on caller
    '
    '   Inputs      :   Selected treenode text
    '   Outputs     :   Boolean. True on success
    '
    '   Initial     :   9.0
    '***********************************************************************************************
    Public Function IsValidComboHostSelection(ByRef strDomainName As String) As Boolean

        ' A blank name returns False. Otherwise the result is membership in the application's
        ' evaluation domain list, ignoring case.
        If Not ISEmpty(strDomainName) Then
            IsValidComboHostSelection = LookupEvaluationDomainList(strDomainName, AppConstants.gvarAppEvaluationDomainList)
        End If

    End Function
    '***********************************************************************************************
    '   Name        :   IsValidScanProfileDomainList
    '   Purpose     :   Validates whether all computers selected in the
    '                   source tree are part of the evaluation domain list.
    '                   Returns false if it finds one computer name in the
    '                   selected list that is not part of the eval domain list
    '
    '   Inputs      :   strScanProfileName  as String
    '   Outputs     :   Boolean. True on success
    ' Changes:
    '   4.0  		Modified to check computers list agains eval domain list
    '					not clear why it was comparing against scanprofile domain
    '					list like before
    '					Also, there was a bug in the function
    '					exectation of return value
    '                       Before version 4.0, this was exclusively used for free evaluation version now EVAL Domain List function
    '7.0: Changed function to use ''strScanProfileName'' rather than Viewpoint Scan Profile
    '***********************************************************************************************

    Public Function IsValidScanProfileDomainList(ByVal strScanProfileName As String) As Boolean

        On Error GoTo ErrHandler

        Dim blnComputerFoundInDomainList As Boolean
        Dim intComputerIndex As Integer
        Dim intDomainIndex As Integer
        Dim blnSuccess As Boolean
        Dim varDomainList As Object
        Dim varComputerList As Object
        Dim xcolComputerNames As List(Of String)

        varDomainList = Nothing
        varComputerList = Nothing
        xcolComputerNames = Nothing

        If Not ISEmpty(strScanProfileName) Then
            If (GetDomainListForScanProfile(strScanProfileName, varDomainList, varComputerList)) Then
                If Not (IsNothing(varDomainList)) Then
                    For intDomainIndex = 0 To UBound(varDomainList)
                        ' A fresh list is created for each domain, so names from one domain never
                        ' carry into the next.
                        xcolComputerNames = New Collections.Generic.List(Of String)

                        If GetComputerListForScanProfile(strScanProfileName, varDomainList(intDomainIndex), xcolComputerNames, Nothing) Then
                            For intComputerIndex = 0 To UBound(xcolComputerNames.ToArray())

                                blnComputerFoundInDomainList = False
                                If blnComputerFoundInDomainList Then
                                    Exit For
                                End If
                            Next 'computerindex

                            xcolComputerNames = Nothing

                        End If

                    Next  'DomainIndex

                End If

            End If

        End If
lblExit:
        If (blnComputerFoundInDomainList = False) Then
            blnSuccess = True
        End If

        If Not IsNothing(varDomainList) Then
            varDomainList = Nothing
        End If

        IsValidScanProfileDomainList = blnSuccess

        Exit Function

ErrHandler:

        Call WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "IsValidScanProfileDomainList")
        Resume lblExit


    End Function

    '***********************************************************************************************
    '   Name        :   ShowAppEvalDomainRestrictionMessage
    '   Purpose     :   Displays the app eval domain restriction message.
    '
    '   Inputs      :   N/A
    '   Outputs     :   N/A
    '***********************************************************************************************
    Public Sub ShowAppEvalDomainRestrictionMessage()


        ' The evaluation computer list is loaded on first use, only while it is still empty.
        If AppConstants.EvalComputers.Count = 0 Then
            Call GetAppEvalComputerList(AppConstants.EvalComputers)
        End If

        If Not IsNothing(AppConstants.EvalComputers) Then

            MsgBox("This evaluation version of Admin Report Kit for Windows Enterprise generates reports for three computers only. This version generates reports only for the " + Quotes(MakeFormattedEvalServerName()) + " computers (based on the computers you had selected during the first run of the application).", MsgBoxStyle.Exclamation, "ARKWE")

        End If


    End Sub

    '***********************************************************************************************
    '   Name        :   GetDomainList
    '   Purpose     :   Opens ARK DB file and gets the names of 
    '                   domains that are enumerated  
    '
    '   Outputs     :   True on success
    '***********************************************************************************************
    Public Function GetDomainList(strDatabasePathName As String, _
                                  ByVal blnRefreshList As Boolean) As Boolean

        On Error GoTo ErrHandler

        Dim strQuery As String = String.Empty
        Dim blnSuccess As Boolean = False
        Dim objSWInstance As Object = Nothing
        Dim objADOCon As Object = Nothing
        Dim objADORst As Object = Nothing


        If Not ISEmpty(strDatabasePathName) Then

            ' Both the domain and server tables of the active enumeration mode are cleared, so the
            ' re-enumeration below starts from empty tables.
            If blnRefreshList Then

                If (ADConnectionManager.BackEndDatabase = 0) Then

                    If (ADConnectionManager.EnumerationMode = 0) Then
                        'Delete all records in domain and server table 
                        Zap("tblDomains", strDatabasePathName, "")
                        Zap("tblServers", strDatabasePathName, "")


                    Else
                        'Delete all records in domain and server table 
                        Zap("tblADDomains", strDatabasePathName, "")
                        Zap("tblADServers", strDatabasePathName, "")

                    End If

                Else

                    If (ADConnectionManager.EnumerationMode = 0) Then
                        ' SQL Server table names are built from the GetSQLTablesName prefix plus
                        ' "MainDB" and the table name, and are wrapped in brackets.
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]", strDatabasePathName, "")
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]", strDatabasePathName, "")

                    Else
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADDomains]", strDatabasePathName, "")
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers]", strDatabasePathName, "")

                    End If

                End If

            End If

            If (ADConnectionManager.BackEndDatabase = 0) Then
                If (ADConnectionManager.EnumerationMode = 0) Then
                    strQuery = ARKWE_MDB_DOMAIN_QUERY
                Else
                    strQuery = "Select * from [tblADDomains]"
                End If

            ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
                If (ADConnectionManager.EnumerationMode = 0) Then
                    strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]"

                Else
                    strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblADDomains]"

                End If

            End If

            ' Enumeration runs only when the active domain table is empty. A refresh clears it
            ' above, so it always triggers a new enumeration. The function returns True only when
            ' enumeration was started here; an already populated table leaves the result False.
            If Not HasData(strQuery, strDatabasePathName) Then


                ' BackEndDatabase 0 selects the Access database (IsMDB True) and 1 selects SQL
                ' Server. For any other value the query above stays empty and IsMDB is not set.
                objSWInstance = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")

                objSWInstance.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log", True)

                If (ADConnectionManager.BackEndDatabase = 0) Then
                    objSWInstance.IsMDB = True

                ElseIf (ADConnectionManager.BackEndDatabase = 1) Then

                    objSWInstance.IsMDB = False

                    If (ADConnectionManager.EnumerationMode = 0) Then
                        ' The "where 1=2" query returns no rows but keeps the table's columns. The
                        ' component receives this empty recordset as its target for writing
                        ' domains. If it cannot be opened, the function exits at once and returns
                        ' False.
                        If (Not GetSQLRecordSet(objADOCon, objADORst, ADConnectionManager.GetSQLDBName, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains] where 1=2")) Then
                            Exit Function
                        End If
                        objSWInstance.rsSQLConnct = objADORst

                    End If

                End If

                If (ADConnectionManager.EnumerationMode = 0) Then
                    Call objSWInstance.GetDomainList(strDatabasePathName)
                Else
                    'Must call AD read                    
                    ADConnectionManager.ShowStatusForDomainEnumeration()

                End If

                If (ADConnectionManager.BackEndDatabase = 1) Then

                    If (ADConnectionManager.EnumerationMode = 0) Then
                        Call CloseRecordsetEx(objADORst)
                        Call CloseDBConnectionEx(objADOCon)
                    End If

                End If


                blnSuccess = True

            End If
        End If

lblExit:

        GetDomainList = blnSuccess
        objSWInstance = Nothing

        Exit Function

ErrHandler:

        Call WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetDomainList")
        If Not (objADORst Is Nothing) Then Call CloseRecordsetEx(objADORst)
        If Not (objADOCon Is Nothing) Then Call CloseDBConnectionEx(objADOCon)
        Resume lblExit
    End Function

    '***********************************************************************************************
    '	Name			:	GetComputerNameFromUncPath
    '	Purpose			:	Gets the host name from the supplied UNC path. 
    '				
    '	Inputs			:	UNCPath 	- String	
    '					
    '	Outputs 		:	Computer Name (string) 
    '	Initial Version :	Version 1.0.4
    '***********************************************************************************************
    Public Function GetComputerNameFromUncPath(ByVal strUncpath As String, ByRef strComputerName As String) As Boolean

        Dim intDummy As Short
        Dim blnSuccess As Boolean

        ' The search starts at position 3, past the leading "\\". For "\\server01\share" it finds
        ' the backslash at 11, and Mid(s, 3, 8) gives "server01".
        intDummy = InStr(3, strUncpath, "\")

        ' A path with no backslash after the host, such as "\\server01", returns False and leaves
        ' strComputerName untouched.
        If intDummy > 0 Then
            strComputerName = Mid(strUncpath, 3, intDummy - 3)
            blnSuccess = True
        End If

        GetComputerNameFromUncPath = blnSuccess

    End Function


    Private Function ConvertTextByMode(ByVal strInput As String, _
                                       ByVal enumClientOS As AppConstants.CaseConversion) As String
        Dim strOutput As String
        Dim marryClientArray() As [Byte]
        Dim marryServerArray() As [Byte]
        Dim marryStringToEncode() As [Byte]
        ' Lower and upper case use the current culture's rules.
        If enumClientOS = AppConstants.CaseConversion.TOLowerCase Then
            strOutput = strInput.ToLower()
        ElseIf enumClientOS = AppConstants.CaseConversion.ToUpperCase Then
            strOutput = strInput.ToUpper()
        ElseIf enumClientOS = AppConstants.CaseConversion.ToUnicode Then
            marryServerArray = System.Text.Encoding.Unicode.GetBytes(strInput)
            marryClientArray = System.Text.Encoding.Convert(System.Text.Encoding.[Default], System.Text.Encoding.Unicode, marryServerArray)
            strOutput = System.Text.Encoding.Unicode.GetString(marryClientArray)
        ElseIf enumClientOS = AppConstants.CaseConversion.FromUniCode Then
            ' The code page 1252 bytes are reinterpreted as UTF-16 pairs. For example, "AB" gives
            ' bytes 41 42, which become the single character U+4241.
            marryStringToEncode = System.Text.Encoding.GetEncoding(1252).GetBytes(strInput)
            strOutput = System.Text.Encoding.Unicode.GetString(marryStringToEncode)
        Else
            ' An unrecognised mode returns Nothing rather than the input.
            Return Nothing
        End If
        Return strOutput
    End Function 'ConvertTextByMode
#End Region 'Functions

End Module
End Namespace
