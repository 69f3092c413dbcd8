' Shared helpers that open the product's evaluation dialog, check over WMI whether a computer is a
' Hyper-V host, read a computer's OS version, fill a user-name combo box, count checked tree
' nodes, filter keys and find a domain's PDC. IsHostingComputerSystem calls GetWindowsVersion,
' which binds to root\cimv2 through WMIOpenObjectEx. The version it gets back decides which
' virtualization namespace is queried. Failures in these helpers are logged through WriteToLog and
' do not propagate. Each helper returns a default instead: False, an empty or Nothing string, or
' an unchanged control.
Imports System.Reflection
Imports Pelvera.Win.Resources
Imports System.ComponentModel
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Win32.Registry
Imports Microsoft.Win32
Imports VssLic
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Management

Partial Public Module mGlob

#Region "About Dialog"

    Public Sub ShowAboutDialog(parent As System.Windows.Forms.Form, productLogo As System.Drawing.Bitmap, Optional loadAtStartup As Boolean = False)

        Dim eval As EvalTypeEnum
        Dim eco As EvaluationComponent.EvaluationComponentObject = Nothing

        Try
            eco = New EvaluationComponent.EvaluationComponentObject
            If eco IsNot Nothing Then
                eco.SetApplicationPath(mglob.CommonAppDataPath)
                eco.SetApplicationName(mglob.gstrProductLongName)
                eco.SetSuiteName(mglob.gstrProductShortName)
                eco.SetVersionNo(mglob.VersionNumber)
                eco.SetLogPath(mglob.CurrentPath("ARKWEHyperVErrorLog.Log", True))
                eco.SetCopyRight(mglob.CopyRight)
                eco.SetAnnouncement("Admin Report Kit for Windows Enterprise v9.0v2.0", False)
                eval = eco.InitializeProductForEvaluation(mglob.gstrProductShortName, mglob.VersionNumber, 1)
                ' The report module is registered with its own version constant, while the
                ' analyzer and monitor modules are registered as "1.0.0".
                eco.GetModuleCollection.Add(mglob.REPORT_MODULE, mglob.REPORT_MODULE_VERSION)
                eco.GetModuleCollection.Add(mglob.ANALYZER_MODULE, "1.0.0")
                eco.GetModuleCollection.Add(mglob.MONITOR_MODULE, "1.0.0")
                eco.CreateEvaluationComponent(parent, loadAtStartup, productLogo, mglob.ProgramFilePath(String.Empty, True), mglob.CommonAppDataPath, mglob.CommonUserDataPath, mglob.HYPERV_SUITE)
                eco = Nothing
            Else
                MessageBox.Show("Unable to create evaluation component", MsgboxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show("Unable to create evaluation component", MsgboxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

#End Region

#Region "IsHostingComputerSystem"
    ''' <summary>
    ''' Returns True only when a Msvm_ComputerSystem instance whose ElementName equals
    ''' strComputerName reports the Caption "Hosting Computer System". It returns False when no such
    ''' instance exists, and also when any step throws.
    ''' </summary>
    Public Function IsHostingComputerSystem(ByVal strComputerName As String, ByVal strUserName As String, ByVal strPassword As String, Optional ByVal strDomainName As String = "", Optional ByVal IsLocalCred As Boolean = False) As Boolean
        Dim objWMIScope As System.Management.ManagementScope = Nothing
        Dim objWMIManagementPath As System.Management.ManagementPath = Nothing
        Dim objWMIConnectOptions As Management.ConnectionOptions
        Dim strOSVersion As String = String.Empty
        Dim IsCurrentUser As Boolean = False
        Try
            ' Stored credentials for the domain are requested only when both the user name and the
            ' password are blank and a domain is given.
            If (String.IsNullOrWhiteSpace(strUserName) And String.IsNullOrWhiteSpace(strPassword)) AndAlso Not (String.IsNullOrWhiteSpace(strDomainName)) Then
                ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)
            End If
            If Not String.IsNullOrWhiteSpace(strDomainName) Then
                ' For a domain, this looks up the user name and whether it is the current user.
                ' IsLocalCred then forces the current-user path regardless of that result.
                ADConnectionManager.FindUserNameFromConnectionTable(strDomainName, strUserName, IsCurrentUser)
            End If
            If IsLocalCred Then
                IsCurrentUser = True
            End If

            objWMIConnectOptions = New Management.ConnectionOptions


            objWMIConnectOptions.Username = strUserName
            objWMIConnectOptions.Password = strPassword

            ' The version prefix picks the namespace. For example, "6.1.7601" uses
            ' root\virtualization, while "10.0.17763" or an empty string uses
            ' root\virtualization\v2. If GetWindowsVersion returns Nothing, StartsWith throws, and
            ' the Catch returns False.
            strOSVersion = GetWindowsVersion(strComputerName, strUserName, strPassword)

            ' For the local machine or the current user, the scope carries no ConnectionOptions,
            ' so the process identity is used. WMI rejects explicit credentials on local
            ' connections.
            If (strComputerName = Environment.MachineName) Or IsCurrentUser Then
                If strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1") Then
                    objWMIScope = New System.Management.ManagementScope("\\" & strComputerName & "\root\virtualization")
                Else
                    objWMIScope = New System.Management.ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                End If
            Else
                If strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1") Then
                    objWMIManagementPath = New System.Management.ManagementPath("\\" & strComputerName & "\root\virtualization")
                    objWMIScope = New System.Management.ManagementScope(objWMIManagementPath, objWMIConnectOptions)
                Else
                    objWMIManagementPath = New System.Management.ManagementPath("\\" & strComputerName & "\root\virtualization\v2")
                    objWMIScope = New System.Management.ManagementScope(objWMIManagementPath, objWMIConnectOptions)
                End If
            End If

            objWMIScope.Connect()

            ' Backslashes and single quotes in the name are escaped so the WQL string literal
            ' stays intact. For example, O'Host becomes O\'Host.
            Dim strSQL As New System.Management.ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & Replace(Replace(strComputerName, "\", "\\"), "'", "\'") & "'")

            Using objWMISearch As New System.Management.ManagementObjectSearcher(objWMIScope, strSQL)
                Using objWMIObjectColl As Management.ManagementObjectCollection = objWMISearch.Get()

                    For Each objWMIObj As Management.ManagementObject In objWMIObjectColl
                        Using objWMIObj
                            ' The first matching object with the hosting caption ends the search.
                            ' Leaving each Using block disposes the object, the collection and the
                            ' searcher.
                            If objWMIObj("Caption") = "Hosting Computer System" Then
                                Return True
                            End If
                        End Using
                    Next
                End Using
            End Using
            Return False
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description & " - " & strComputerName, "mGlob", "IsHostingComputerSystem")
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Reads Win32_OperatingSystem through late-bound scripting WMI and returns the Version of the
    ''' last instance found. It returns an empty string when binding fails or the query yields
    ''' nothing or throws.
    ''' </summary>
    Public Function GetWindowsVersion(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String) As String
        Dim osItem As Object
        Dim osCol As Object = Nothing
        Dim strVersion As String
        Dim strCaption As String
        Dim objErr As Object = Nothing
        Dim pWMIScope As Object = Nothing
        Try
            strVersion = String.Empty
            strCaption = String.Empty
            If WMIOpenObjectEx(strHostName, "root\cimv2", strUserName, strPassword, pWMIScope, objErr) Then
                osCol = pWMIScope.ExecQuery("SELECT * FROM Win32_OperatingSystem")
                If osCol Is Nothing Then
                    Return strVersion
                End If
                If osCol.Count > 0 Then
                    For Each osItem In osCol
                        ' The version is reset for every instance, so a DBNull Version leaves
                        ' Nothing rather than an empty string. Err is cleared before each read so
                        ' the check after it reflects only that read.
                        strVersion = Nothing
                        Err.Clear()
                        If Not IsDBNull(osItem.Version) Then
                            strVersion = osItem.Version
                        End If
                        If Err.Number <> 0 Then
                            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetOSInfo-Version")
                        End If
                        strCaption = Nothing
                        Err.Clear()
                        If Not IsDBNull(osItem.Caption) Then
                            strCaption = osItem.Caption
                        End If
                        If Err.Number <> 0 Then
                            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetOSInfo-Operating System")
                        End If
                    Next osItem
                Else
                    WriteToLog(-1, "No Operating System information available or WMI returned an error.", "ARKWEHyper-V-Common-mGlob", "GetWindowsVersion")
                End If
                ' Exit Try skips the connect-error logging below, because binding succeeded. The
                ' Finally block still runs.
                Exit Try
            End If
            ' Reaching here means binding failed. objErr holds the number in element 0 and the
            ' description in element 1, both set by WMIOpenObjectEx.
            If Not IsNothing(objErr) Then
                WriteToLog(objErr(0), objErr(1) & vbTab & "Connect to computer", "ARKWEHyper-V-Common-mGlob", "GetWindowsVersion")
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description & " - " & strHostName, "ARKWEHyper-V-Common-mGlob", "GetWindowsVersion")
        Finally
            ' Releases the late-bound COM references whether the query succeeded or not.
            pWMIScope = Nothing
            objErr = Nothing
            osCol = Nothing
        End Try
        Return strVersion
    End Function

    ''' <summary>
    ''' With On Error Resume Next, every failing late-bound call falls through, and the outcome is
    ''' read from Err afterwards. The function returns False only when an error remains after
    ''' connecting. If the locator cannot be created, it returns True and leaves the reference as
    ''' passed in.
    ''' </summary>
    Public Function WMIOpenObjectEx(ByVal strHostName As String, ByVal strWMINameSpace As String, ByVal strUserName As String, ByVal strPassword As String, ByRef objBindedObjectReference As Object, ByRef varErrorInfo As Object) As Boolean

        On Error Resume Next

        Dim bContinue As Boolean
        Dim blnWMIAvailable As Boolean
        Dim objSWbemLocator As Object
        Dim lngErrorNumber As Integer
        Dim strErrorDescription As String

        bContinue = True
        WMIOpenObjectEx = True


        objSWbemLocator = CreateObject("WbemScripting.SWbemLocator")
        If Not objSWbemLocator Is Nothing Then
            Err.Clear()
            ' Credentials are passed only when both are non-empty. Otherwise ConnectServer uses
            ' the caller's own identity.
            If Not String.IsNullOrEmpty(strUserName) And Not String.IsNullOrEmpty(strPassword) Then
                objBindedObjectReference = objSWbemLocator.ConnectServer(strHostName, strWMINameSpace, strUserName, strPassword)
            Else
                objBindedObjectReference = objSWbemLocator.ConnectServer(strHostName, strWMINameSpace)
            End If

            ' On this specific error, the connection is retried with the server argument omitted
            ' and empty credentials, which targets the local computer under the current identity.
            If Err.Number = -2147217308 Then
                Err.Clear()
                objBindedObjectReference = objSWbemLocator.ConnectServer(, strWMINameSpace, "", "")
            End If

            If Not Err.Number = 0 Then
                lngErrorNumber = Err.Number
                strErrorDescription = Err.Description
                ' Element 0 holds the Err number and element 1 holds the Err
                ' description. GetWindowsVersion logs both.
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = lngErrorNumber
                varErrorInfo(1) = strErrorDescription
                WMIOpenObjectEx = False
            End If

            ' The impersonation level is set on any binding that was obtained, even when an error
            ' was recorded above.
            If Not objBindedObjectReference Is Nothing Then
                objBindedObjectReference.Security_.ImpersonationLevel = 3
            End If
        End If
        blnWMIAvailable = WMIOpenObjectEx
    End Function


    Public Sub LoadExistingProfiles(ByRef cboUserName As System.Windows.Forms.ComboBox)
        Dim lstProfiles As New List(Of String)
        Dim idx As Integer = 0
        Try
            cboUserName.Items.Clear()
            lstProfiles = ProfileManagment.GetProfiles()
            cboUserName.Items.AddRange(lstProfiles.ToArray())
            If cboUserName.Items.Count > 0 Then
                If ISEmpty(My.User.Name) Then
                    idx = cboUserName.FindStringExact(System.Environment.UserDomainName & "\" & System.Environment.UserName)
                Else
                    idx = cboUserName.FindStringExact(My.User.Name)

                End If
                ' FindStringExact returns -1 when no item matches, ignoring case. Only then is the
                ' current user appended, so it is never listed twice.
                If idx = -1 Then
                    If ISEmpty(My.User.Name) Then
                        cboUserName.Items.Add(System.Environment.UserDomainName & "\" & System.Environment.UserName)
                    Else
                        cboUserName.Items.Add(My.User.Name)
                    End If
                End If
            Else
                If ISEmpty(My.User.Name) Then
                    cboUserName.Items.Add(System.Environment.UserDomainName & "\" & System.Environment.UserName)
                Else
                    cboUserName.Items.Add(My.User.Name)
                End If
            End If
            If cboUserName.Items.Count > 0 Then
                Dim selected As Integer = 0

                If ISEmpty(My.User.Name) Then
                    selected = cboUserName.FindStringExact(System.Environment.UserDomainName & "\" & System.Environment.UserName)
                Else
                    selected = cboUserName.FindStringExact(My.User.Name)
                End If
                ' The entry was ensured above, so this normally finds it. An index of -1 would
                ' leave nothing selected.
                cboUserName.SelectedIndex = selected
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "LoadExistingProfiles")
        End Try
    End Sub

    ''' <summary>
    ''' True means the key should be ignored. Only Space and Enter return False and are let through
    ''' for node selection.
    ''' </summary>
    Public Function IgnoreKeyboardInputForNodeSelection(ByRef KeyCode As Short) As Boolean
        Select Case KeyCode
            Case 32 'KeyCodeConstants.vbKeySpace
                Return False
            Case 13 'KeyCodeConstants.vbKeyReturn
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Counts checked nodes among the direct children only, walking FirstNode then NextNode;
    ''' grandchildren are not visited. A node with no children gives 0. The Short counter overflows
    ''' beyond 32767 checked children.
    ''' </summary>
    Public Function GetChildSelCount(ByRef ANode As System.Windows.Forms.TreeNode) As Short
        Dim shtCount As Short
        Dim nodeTmp As System.Windows.Forms.TreeNode
        nodeTmp = ANode.FirstNode
        Do While Not (nodeTmp Is Nothing)
            If nodeTmp.Checked Then
                shtCount = shtCount + 1
            End If
            nodeTmp = nodeTmp.NextNode
        Loop
        GetChildSelCount = shtCount
    End Function

    ''' <summary>
    ''' Builds a domain DirectoryContext, using credentials only when both are non-blank, and finds
    ''' the PDC role owner. It returns the owner's Name, which is also passed back through
    ''' strDCFullname. On failure it returns whatever strDCFullname already held, Nothing by
    ''' default.
    ''' </summary>
    Public Function GetPDCName(ByVal strDomainName As String, Optional ByVal strUserName As String = Nothing, Optional ByVal strPassword As String = Nothing, Optional ByRef strDCFullname As String = Nothing) As String
        Dim objFullDomCtx As System.DirectoryServices.ActiveDirectory.DirectoryContext = Nothing
        Dim strPDCName As String = String.Empty
        Dim objFullDomain As System.DirectoryServices.ActiveDirectory.Domain = Nothing
        Dim objPDC As System.DirectoryServices.ActiveDirectory.DomainController = Nothing
        Try
            If Not String.IsNullOrWhiteSpace(strUserName) And Not String.IsNullOrWhiteSpace(strPassword) Then
                objFullDomCtx = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, strDomainName, strUserName, strPassword)
            Else
                objFullDomCtx = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, strDomainName)
            End If


            objFullDomain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(objFullDomCtx)
            objPDC = objFullDomain.PdcRoleOwner
            strDCFullname = objFullDomain.PdcRoleOwner.Name()
            ' The DirectoryEntry is disposed on leaving the block. Its "name" attribute is read
            ' into strPDCName.
            Using objPDCEntry As DirectoryEntry = objPDC.GetDirectoryEntry()
                strPDCName = objPDCEntry.Properties("name").Value
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetPDCName")
        Finally
            ' The domain and the PDC objects are disposed whether or not the lookup succeeded.
            If Not (objFullDomain Is Nothing) Then
                objFullDomain.Dispose()
            End If
            If Not (objPDC Is Nothing) Then
                objPDC.Dispose()
            End If

        End Try
        Return strDCFullname
    End Function


End Module
