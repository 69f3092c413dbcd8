Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Runtime.InteropServices.Marshal
Imports Pelvera.Windows.Management
Imports Pelvera.Windows.Application
Imports System.Drawing.Imaging
Imports PelveraTaskScheduler
Imports ARKWECommon
Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Copies the form's options onto the late-bound collector for the given resource type; any
    ''' other type leaves the collector unchanged.
    ''' </summary>
    Public Sub SetResourceProperties(ByRef LObj_Collector As Object, ByRef AStr_Resource As String)
        On Error GoTo ErrHnd

        Select Case AStr_Resource
            Case "Resources"
                LObj_Collector.ListOfShares = GObj_DataHandler.ParentForm.ListOfShares
                LObj_Collector.ListOption = GObj_DataHandler.ParentForm.ListOption
                LObj_Collector.ListWhat = GObj_DataHandler.ParentForm.ListWhat
                LObj_Collector.Enumerate = GObj_DataHandler.ParentForm.Enumerate
                LObj_Collector.SubFolderLevel = GObj_DataHandler.ParentForm.SubFolderLevel
                LObj_Collector.HideIdenticalPermissions = GObj_DataHandler.ParentForm.HideIdenticalPermissions
            Case "Registrys"
                LObj_Collector.RegDisplayType = GObj_DataHandler.ParentForm.DisplayType
        End Select
        Exit Sub
ErrHnd:
        WriteToLog(Err.Number, Err.Description, "mGlob", "SetResourceProperties") 'to log errors with basic info (Err No. + Err Desc.) in a log file

    End Sub

    'ReasonCode: 04
    'Purpose: API used to set the Domain or Host Resource under which respective resource name (who are children to each domain and host) will be searched.
    'Parameters: ATree
    'Date: 23-Feb-2005
    Public Sub SetDomain_Host(ByRef ATree As TreeView, ByRef AStr_Resource As String)
        ' Any error, including no selected node, jumps to the log, so values set before the error
        ' stay as they are.
        On Error GoTo ErrHnd
        Dim LTre_Current As TreeView 'to declare variable

        If ATree Is Nothing Then 'If object has not been set
            Exit Sub 'To Exit Sub
        End If

        LTre_Current = ATree 'to set variable to paramater value

        Select Case AStr_Resource 'to do the select case operation
            Case "Registrys"
                ' These are the defaults for any registry node that matches neither image key
                ' below.
                GObj_DataHandler.GStr_Domain = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
                GObj_DataHandler.GStr_Host = "" 'to set variable to the value indicated
                If LTre_Current.SelectedNode.Name = "" And LTre_Current.SelectedNode.ImageKey = "computers" Then
                    GObj_DataHandler.GStr_Domain = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
                    GObj_DataHandler.GStr_Host = "" 'to set variable to the value indicated

                ElseIf LTre_Current.SelectedNode.ImageKey = "greencomputer" Then
                    ' Host is the text after the first backslash, so "CORP\PC01" gives "PC01";
                    ' text without a backslash is used whole.
                    GObj_DataHandler.GStr_Host = IIf(InStr(LTre_Current.SelectedNode.Text, "\") = 0, LTre_Current.SelectedNode.Text, Mid(LTre_Current.SelectedNode.Text, InStr(LTre_Current.SelectedNode.Text, "\") + 1)) 'to set variable to the value indicated
                    ' The domain is the part of the node Name between its first character and the
                    ' first backslash, so "xCORP\PC01" gives "CORP"; a Name without a backslash
                    ' raises an error, which is logged.
                    GObj_DataHandler.GStr_Domain = Mid(LTre_Current.SelectedNode.Name, 2, InStr(LTre_Current.SelectedNode.Name, "\") - 2) 'to set variable to the value indicated
                End If
            Case "Domains", "NetworkConfigurations", "OSInfos", "PrinterInfos", "HardwareInfos", "IEConfigurations", "DisplayConfigurations", "ComputerStatusInfos", "EnvironmentInfos", "Inventory Summary"
                GObj_DataHandler.GStr_Domain = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
                GObj_DataHandler.GStr_Host = "" 'to set variable to the value indicated
            Case "Policies"
                ' A node with a grandparent supplies the domain from the grandparent; a node with
                ' only a parent uses its own text for both values; a root node leaves the previous
                ' values unchanged.
                If LTre_Current.SelectedNode.Parent IsNot Nothing Then 'If object has been set
                    If LTre_Current.SelectedNode.Parent.Parent IsNot Nothing Then 'If object has been set
                        GObj_DataHandler.GStr_Domain = LTre_Current.SelectedNode.Parent.Parent.Text 'to set variable to the value indicated
                        GObj_DataHandler.GStr_Host = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
                    Else
                        GObj_DataHandler.GStr_Domain = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
                        GObj_DataHandler.GStr_Host = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
                    End If

                End If
            Case "Users"
                If LTre_Current.SelectedNode.Parent IsNot Nothing Then 'If object has been set
                    If LTre_Current.SelectedNode.Parent.Parent IsNot Nothing Then 'If object has been set
                        GObj_DataHandler.GStr_Domain = LTre_Current.SelectedNode.Parent.Parent.Text 'to set variable to the value indicated
                        GObj_DataHandler.GStr_Host = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
                    Else
                        GObj_DataHandler.GStrDomain = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
                        GObj_DataHandler.GStrHost = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
                    End If

                End If
            Case "Resources"
                ' The node must have a grandparent; a root or first-level node raises an error,
                ' which is logged, leaving the earlier values in place.
                GObj_DataHandler.GStr_Domain = LTre_Current.SelectedNode.Parent.Parent.Text 'to set variable to the value indicated
                GObj_DataHandler.GStr_Host = LTre_Current.SelectedNode.Text 'to set variable to the value indicated
            Case Else
                ' Other resource types clear the domain and keep only the host part of the node
                ' text.
                GObj_DataHandler.GStr_Host = IIf(InStr(LTre_Current.SelectedNode.Text, "\") = 0, LTre_Current.SelectedNode.Text, Mid(LTre_Current.SelectedNode.Text, InStr(LTre_Current.SelectedNode.Text, "\") + 1)) 'to set variable to the value indicated
                GObj_DataHandler.GStr_Domain = ""

        End Select
        LTre_Current = Nothing 'to set variable to the value indicated
        Exit Sub
ErrHnd:
        WriteToLog(Err.Number, Err.Description, "mGlob", "SetDomain_Host") 'to log errors with basic info (Err No. + Err Desc.) in a log file

    End Sub

    Public Function Occurs(ByVal AStr_Source As String, ByVal AStr_Search As String) As Short
        Dim LInt_Start As Short 'to declare variable
        Dim LInt_Count As Short 'to declare variable

        LInt_Start = 0 'to set variable to the value indicated
        LInt_Count = 0 'to set variable to the value indicated

        Do
            LInt_Start = InStr(LInt_Start + 1, AStr_Source, AStr_Search, CompareMethod.Binary) 'to set variable to the value indicated
            LInt_Count = LInt_Count + 1 'to increment LInt_Count
        Loop While LInt_Start 'to step loop while condition is satisified

        ' The loop makes one more pass than there are matches, because the last search returns 0,
        ' so the count is reduced by one. Matches may overlap, since each search starts one
        ' character after the previous hit.
        Occurs = LInt_Count - 1 'to set variable to the value indicated
    End Function
    Public Function IsValidFileName(ByRef strFileName As String) As Boolean
        Dim blnFlag As Boolean 'to declare variable
        blnFlag = False 'to set variable to the value indicated

        ' An empty name is rejected, as is any name containing \ / : * ? " < > or |.
        If (Len(strFileName)) Then 'to check if condition is satisfied
            If InStr(strFileName, "\") = 0 Then
                If InStr(strFileName, "/") = 0 Then
                    If InStr(strFileName, ":") = 0 Then
                        If InStr(strFileName, "*") = 0 Then
                            If InStr(strFileName, "?") = 0 Then
                                If InStr(strFileName, Chr(34)) = 0 Then
                                    If InStr(strFileName, "<") = 0 Then
                                        If InStr(strFileName, ">") = 0 Then
                                            If InStr(strFileName, "|") = 0 Then
                                                blnFlag = True 'True flag
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        IsValidFileName = blnFlag 'to set variable to the value indicated

    End Function

    Public Function IsValidServerName(ByVal AStr_ServerName As String) As Boolean
        Dim LBln_OK As Boolean 'to declare variable
        Dim LInt_Count As Short 'to declare variable
        Dim LInt_iout As Short 'to declare variable
        Dim LInt_Len As Short 'to declare variable

        LBln_OK = False 'to set variable to the value indicated

        'Trim the leading and trailing spaces
        AStr_ServerName = Trim(AStr_ServerName) 'to set variable to the value indicated

        LInt_Len = Len(AStr_ServerName) 'to set variable to the value indicated

        If LInt_Len Then 'to check if condition is satisfied
            LInt_Count = Occurs(AStr_ServerName, "\") 'to set variable to the value indicated

            LInt_iout = Occurs(AStr_ServerName, "/") 'to set variable to the value indicated
            ' More than two backslashes or any forward slash rejects the name.
            If LInt_Count > 2 Or LInt_iout > 0 Then
                GoTo IsValidServerName_Exit 'to go to the label specified
            End If


            LInt_Count = InStr(AStr_ServerName, "\") 'to set variable to the value indicated
            ' Rejects a name whose first backslash is its last character, as in "srv\" (length 4,
            ' backslash at 4); a name with no backslash gives 0 here and passes.
            If LInt_Count <> LInt_Len Then 'to check if condition is satisfied

                LBln_OK = True

            End If
        End If
IsValidServerName_Exit:
        IsValidServerName = LBln_OK 'to set variable to the value indicated

    End Function

    Public Function IgnoreKeyboardInputForNodeSelection(ByRef KeyCode As Short) As Boolean
        'The behaviour expected is that the selection of nodes can be done via the mouse and
        'also via selection of nodes and expanding and collapsing of nodes via the left and right keyboard keys

        Select Case KeyCode 'to do the select case operation
            Case System.Windows.Forms.Keys.Enter
                ' Enter and Space give False; every other key gives True.
                IgnoreKeyboardInputForNodeSelection = 0 'to set variable to the value indicated
            Case System.Windows.Forms.Keys.Space
                IgnoreKeyboardInputForNodeSelection = 0 'to set variable to the value indicated
            Case Else
                IgnoreKeyboardInputForNodeSelection = 1 'to set variable to the value indicated
        End Select

    End Function

    Public Sub RemoveReportFromTree(ByRef TreeView As Object, ByRef strReportName As String)
        'Function Added on 31 July 2008
        Dim LInt_Var As Short
        Dim LStr_Value As String
        With TreeView
            LInt_Var = 0
            ' Only top-level nodes are compared, not their children.
            Do While LInt_Var <= .Nodes.Count - 1
                LStr_Value = .Nodes(LInt_Var).Text
                If LStr_Value = strReportName Then
                    .Nodes.Remove(LInt_Var)
                    LInt_Var = 0
                Else
                    LInt_Var = LInt_Var + 1
                End If
            Loop
        End With
    End Sub
    Public Sub RemoveReportFromGrid(ByRef Grd As Object, ByRef strReportName As String)
        'Function Added on 31 July 2008
        Dim LInt_Var As Short
        With Grd
            LInt_Var = 1
            ' Row 0 is never compared; scanning restarts at row 1 after each removal, so every
            ' matching row is removed.
            Do While LInt_Var < .Rows
                If .TextMatrix(LInt_Var, 0) = strReportName Then
                    .RemoveItem(LInt_Var)
                    LInt_Var = 1
                Else
                    LInt_Var = LInt_Var + 1
                End If
            Loop
        End With
    End Sub
    Public Sub SetSelected(ByRef ListBox As Object, ByRef blnSelect As Boolean)
        'Function Added on 28 Aug 2008
        Dim LInt_Var As Short
        ' With an empty list the range is 0 To -1 and nothing is changed.
        For LInt_Var = 0 To CShort(ListBox.Items.Count - 1)
            ListBox.SetItemChecked(LInt_Var, blnSelect)
        Next
    End Sub
    Public Function IsItemPresentInList(ByRef SourceControl As Object, strItem As String, Optional ByRef varIndex As Object = Nothing) As Boolean
        Dim iListLoop As Short
        Dim strListItem As Object
        'Set blnTemp default value to true.
        IsItemPresentInList = True
        'Validate for duplicate column name.
        For iListLoop = 0 To CShort(SourceControl.Items.Count - 1)
            strListItem = SourceControl.Items(iListLoop)
            ' Comparison ignores case; the first match wins.
            If UCase(strListItem.ToString) = UCase(strItem) Then
                ' The index is written back only when the caller passed a value in varIndex.
                If IsNothing(varIndex) Then
                Else
                    varIndex = iListLoop
                End If
                Exit Function
            End If
        Next
        IsItemPresentInList = False


    End Function

    ' Purpose : Get Default Schedule Setting
    ' Returns : Boolean
    Public Function GetDefaultSchedule(ByRef ATaskInfo As ScheduleSettings) As Boolean
        ' Errors while filling the settings are skipped, so a setting that fails keeps its earlier
        ' value.
        On Error Resume Next
        Dim LVar_MSArr As Object
        Dim LInt_Var As Short
        Dim LInt_UBnd As Short

        ' A Nothing argument returns the default False.
        If ATaskInfo Is Nothing Then
            Exit Function
        Else
            With ATaskInfo
                'Set object created for ScheduleTask
                .m_strRunAs = Environ("USERDOMAIN") & "\" & Environ("USERNAME")
                ' Start time is 300 seconds, which is five minutes, after the current time.
                .m_strStartTime = DateAdd(DateInterval.Second, 300, Now)
                .m_strStartDate = CDate(FormatDateTime(Today, vbGeneralDate))
                .m_blnEndDate = False
                .m_blnRepeat = False
                .m_varMonthsSel = ""
                .m_lScheduleType = 0
                LVar_MSArr = GetMonthNames
                If IsNothing(LVar_MSArr) = False Then
                    LInt_UBnd = CShort(UBound(LVar_MSArr))
                    For LInt_Var = 0 To LInt_UBnd
                        .m_varMonthsSel = .m_varMonthsSel & UCase(LVar_MSArr(LInt_Var))
                        ' The separator goes only between names, so three names A, B and C give "A
                        ' | B | C".
                        If LInt_Var < LInt_UBnd Then .m_varMonthsSel = .m_varMonthsSel & " | "
                    Next
                End If
                .m_strPassword = "."
            End With
            ' Clearing here makes the check below see only an error from creating the component.
            Err.Clear()
            ' The object is created only to confirm that the schedule component can be created; it
            ' is released straight after.
            Dim objTask As New PelveraTaskScheduler.ScheduleTaskSettings
            If Err.Number <> 0 Then
                MsgBox("Unable to create schedule component.", vbCritical, "ARKWE")

                WriteToLog(Err.Number, Err.Description, "ModGlob", "GetDefaultSchedule")

                Err.Clear()
                Return False
            End If
            Err.Clear()
            objTask = Nothing
            Return True
        End If
    End Function




End Module
End Namespace
