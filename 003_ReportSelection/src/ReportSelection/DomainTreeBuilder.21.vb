Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob
Imports ReportSelection.AppConstants.PermissionObjectType


Namespace ReportSelection
Partial Module DomainTreeBuilder



    '************************************************************************************************************
    '*Name		         :SaveFolderPermBuiltinReportLevelOptions                         
    '*Purpose	         :Save the Options specified for Built-in Folder Permission Analyzer report in <ReportID>
    '*				      table                                                                       
    '*Date Created      : 01 - 11-2007					                                          
    '*See also	         :                         		                                           
    '*Parameter list    :strDBFullPath				Database name with full path
    '*                   :strReportID				Report ID 
    '*                   :blnHideIdenticalPermissions        Is hide identical permission selected
    '*                   :strResname				Connection String
    '*                   :blnIncludeMembership		IsMembership Specified
    '*                   :blnIncludeSID			IsSID Specified
    '*                   :strValidate                        Validate Name
    '*                   :strSkipCollection                  Skip collection name
    '************************************************************************************************************
    Public Sub SaveFolderPermBuiltinReportLevelOptions(ByVal strDBFullPath As String, ByVal strReportID As String, _
                                                      ByRef blnHideIdenticalPermissions As Boolean, ByVal strResName As _
                                                      String, ByVal blnIncludeMemberShip As Boolean, _
                                                      ByVal blnIncludeSID As Boolean, ByVal strValidate As String, _
                                                      ByVal strSkipCollection As String, ByVal ValdSMTpServer As String, _
                                                      ByVal ValdMailSubject As String, ByVal ValdMailBody As String, ByVal ValdFromAddress As String, ByVal ValdToaddress As String)

        On Error GoTo ErrHandler


        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim ret As Boolean
        Dim IsRsOpen As Boolean
        Dim strHideIdentical As String = String.Empty
        Dim strIncludeMembership As String = String.Empty
        Dim strSID As String = String.Empty

        ret = False
        IsRsOpen = False

        'Check for parameters passed
        If Not ISEmpty(strDBFullPath) And Not ISEmpty(strReportID) Then

            ' Zero selects the Access path. Any other value selects the SQL Server path with
            ' resource-prefixed table names.
            If BackEndDatabase = 0 Then
                ' Existing rows for this ReportID are deleted before the new row is added, so each
                ' save replaces the report's options rather than adding to them. The delete runs
                ' only once the connection and the recordset are open, so a failed open keeps the
                ' old row.

                objConn = CreateObject("ADODB.Connection")

                'open database connection
                ret = OpenConnection(objConn, strDBFullPath)
            Else

                ' The SQL Server table name is the GetSQLTablesName() prefix plus strResName. It
                ' must match the name used when opening the recordset below, or the delete and the
                ' insert hit different tables.

                'open database connection
                ret = OpenDBConnectionEx(objConn, strDBFullPath)


            End If


            If ret Then

                If BackEndDatabase = 0 Then
                    ' The query uses WHERE 1=2, which matches no rows. The recordset is opened
                    ' only to get the table's columns for AddNew.
                    objRs = CreateObject("ADODB.Recordset")
                    'open database Recordset
                    IsRsOpen = OpenRecordSet(objRs, "SELECT * FROM [tblFolderPermReportLevelOptions] WHERE 1=2", objConn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                Else
                    'open database Recordset
                    IsRsOpen = OpenRecordsetEx(objConn, objRs, "SELECT * FROM [" & GetSQLTablesName() & strResName & "tblFolderPermReportLevelOptions] WHERE 1=2")

                End If


                ' The flags are stored as the text "Y" or "N", not as Boolean values.
                If IsRsOpen Then

                    'Assign the options related values to the variables
                    strHideIdentical = CStr(IIf(blnHideIdenticalPermissions, "Y", "N"))
                    strIncludeMembership = CStr(IIf(blnIncludeMemberShip, "Y", "N"))
                    strSID = CStr(IIf(blnIncludeSID, "Y", "N"))

                    If BackEndDatabase = 0 Then
                        objConn.Execute("DELETE FROM [tblFolderPermReportLevelOptions] WHERE [ReportID] = " & Quotes(strReportID), , adExecuteNoRecords)
                    Else
                        objConn.Execute("DELETE FROM [" & GetSQLTablesName() & strResName & "tblFolderPermReportLevelOptions] WHERE [ReportID] = " & Quotes(strReportID), , adExecuteNoRecords)
                    End If

                    objRs.AddNew()
                    'Assign the updated values 
                    objRs("ReportID").Value = strReportID
                    objRs("Hide Identical Permissions").Value = strHideIdentical
                    objRs("Include Membership").Value = strIncludeMembership
                    objRs("Include SID").Value = strSID
                    objRs("CanValidate").Value = strValidate
                    objRs("SkipCollection").Value = strSkipCollection
                    objRs("ValdSMTPServer") = ValdSMTpServer
                    objRs("ValdMailBody") = ValdMailBody
                    objRs("ValdMailSubject") = ValdMailSubject
                    objRs("ValdFromAddress") = ValdFromAddress
                    objRs("ValdToAddress") = ValdToaddress
                    objRs.Update()

                    'close recordset
                    If BackEndDatabase = 0 Then
                        CloseRecordset(objRs, True)
                    Else
                        CloseRecordsetEx(objRs)
                    End If

                End If

                'close database connection
                If BackEndDatabase = 0 Then
                    CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If

            End If 'end of if function succeded for open connection
        End If 'end of if block to check valid strReportID

' This label is reached by falling through on success and by Resume from ErrHandler. The close
' calls above do not clear objRs or objConn, so these closes run on the success path as well.
CleanUp:
        'frees up memory 
        If Not objRs Is Nothing Then
            If BackEndDatabase = 0 Then
                CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
        End If

        If Not objConn Is Nothing Then
            If BackEndDatabase = 0 Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If

        End If
        Exit Sub

' Errors are logged and then swallowed, so the caller cannot tell whether the options were saved.
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "SaveFolderPermBuiltinReportLevelOptions")
        Resume CleanUp

    End Sub


    '***********************************************************************************************************
    '*Name                :GetPermReportObjectTypeForID                                                                             
    '*Purpose             :get the report object type based on REportID                                           
    '*Date Created        :Dec 6 2007				
    '*Parameter List      :strReportId   : report id (Report212, Report213, Report214, Report215)                 
    '*Return              :Report Object if strReportID is valid else ObjectTypeUnknown                                                                                 
    '************************************************************************************************************

    Public Function GetPermReportObjectTypeForID(ByVal strReportID) As AppConstants.PermissionObjectType
        Dim IntReportObject As AppConstants.PermissionObjectType

        'initialise report object
        IntReportObject = AppConstants.PermissionObjectType.ObjectTypeUnknown

        'check the emptyness
        If Not ISEmpty(Trim$(strReportID)) Then

            ' Emptiness is tested on the trimmed ID, but matching uses the untrimmed value, so an
            ' ID with surrounding spaces falls through to ObjectTypeUnknown.
            Select Case strReportID

                Case "Report212", "Report223", "Report215", "Report225"

                    IntReportObject = ObjectTypeFiles

                ' REPORT_ID is read at call time, so whatever ID it then holds is also classed as
                ' a folder report. If it equals one of the file IDs above, the earlier Case wins
                ' and the result is files.
                Case "Report211", "Report222", "Report213", "Report214", "Report224", REPORT_ID

                    IntReportObject = ObjectTypeFolders

                Case Else

                    IntReportObject = ObjectTypeUnknown

            End Select
        End If

        'return the report type based on ReportID
        GetPermReportObjectTypeForID = IntReportObject
    End Function

    '***********************************************************************************
    'Name   : SetToolBarButtonsImage
    'Purpose: Used to set the button having text to image list item on toolbar.       
    'Created On: 8 Jul 2001
    'Parameters: a) objToolBar	    :Toolbar object
    '                       b) objImageList	:Imagelist object
    '***********************************************************************************
    Public Sub SetToolBarButtonsImage(ByRef objToolBar As ToolStrip, ByRef objImageList As Object)
        ' Any failure here is skipped silently, including an image list object that cannot be
        ' assigned to the toolstrip.
        On Error Resume Next

        'assign image list to toolstrip
        objToolBar.ImageList = objImageList

        Dim intCount As Short

        With objToolBar.Items

            ' Only items with a non-empty Tag get an ImageKey. The Tag text must match a key in
            ' the image list.
            For intCount = 0 To .Count - 1

                'If Tag property of toolstripitem is not empty then assign the tag value to image key
                If .Item(intCount).Tag <> "" Then .Item(intCount).ImageKey = .Item(intCount).Tag

            Next

        End With

    End Sub
    '********************************************************************************************
    '*Procedure Name :InvalidateReportToolBar
    '*Purpose        :This procedure disables buttons in report toolbar 
    '*Inputs         :Resourcename, Toolbar object, blnSet : If true disable buttons , reportgrid object
    '*Created 14-Dec-06
    '*Modification History : 
    '*[ Date & Procedure name Modifier] [Modification]
    '*Parameter List:
    '1) ByVal strResourcename as String.formname
    '2) ByRef objToolBar as Object to be ToolBar object
    '3) ByRef blnSet: If true disables buttons 
    '4) ByRef objReportGrid as Object being Report Grid object
    '*See Also       :    Datagirdview component
    '*********************************************************************************************
    Public Sub InvalidateReportToolBar(ByVal strResourceName As String, ByRef objToolBar As ToolStrip, ByRef blnDisableButtons As Boolean, ByRef objReportGrid As Object)
        On Error GoTo ErrHandler

        ' This is true when the grid has at least one row. It drives export, preview, print, email
        ' and the find controls.
        Dim blnEnable As Boolean

        'enable find button when rows are available in reportgrid
        'otherwise set enable=false
        If objReportGrid.RowCount >= 1 Then

            blnEnable = True

        Else
            blnEnable = False

        End If

        If blnDisableButtons Then


            ' The buttons are reached late-bound through the toolbar's form, so the form must
            ' expose every named member. A missing member, or a toolbar that is not on a form,
            ' raises an error. The handler then stops the sub, and the buttons after the failing
            ' line keep their state.
            CObj(objToolBar.FindForm()).RefreshEx.Enabled = False
            CObj(objToolBar.FindForm()).export.Enabled = False
            CObj(objToolBar.FindForm()).preview.Enabled = False
            CObj(objToolBar.FindForm()).print.Enabled = False
            CObj(objToolBar.FindForm()).customize.Enabled = False
            CObj(objToolBar.FindForm()).filter.Enabled = False
            CObj(objToolBar.FindForm()).email.Enabled = False
            CObj(objToolBar.FindForm()).mnuRefreshData.Enabled = False
            CObj(objToolBar.FindForm()).lblfind.Enabled = False
            CObj(objToolBar.FindForm()).txtfind.Enabled = False
            CObj(objToolBar.FindForm()).find.Enabled = False

        Else


            ' Refresh, customize, filter and the refresh menu depend on the grid having columns,
            ' not rows. A report with a layout but no data can still be refreshed, customized or
            ' filtered.
            CObj(objToolBar.FindForm()).RefreshEx.Enabled = objReportGrid.ColumnCount > 0
            CObj(objToolBar.FindForm()).export.Enabled = blnEnable
            CObj(objToolBar.FindForm()).preview.Enabled = blnEnable
            CObj(objToolBar.FindForm()).print.Enabled = blnEnable
            CObj(objToolBar.FindForm()).customize.Enabled = objReportGrid.ColumnCount > 0
            CObj(objToolBar.FindForm()).filter.Enabled = objReportGrid.ColumnCount > 0
            CObj(objToolBar.FindForm()).email.Enabled = blnEnable
            CObj(objToolBar.FindForm()).mnuRefreshData.Enabled = objReportGrid.ColumnCount > 0
            CObj(objToolBar.FindForm()).lblfind.Enabled = blnEnable
            CObj(objToolBar.FindForm()).txtfind.Enabled = blnEnable
            CObj(objToolBar.FindForm()).find.Enabled = blnEnable

        End If

        Exit Sub
' There is no Resume here, so the sub ends after logging and the toolbar may be only partly
' updated.
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "InvalidateReportToolBar")

    End Sub
    '********************************************************************************************
    '*Procedure Name :DisableToolBarIcons
    '*Purpose        :This procedure disables buttons in report toolbar
    '*Inputs         :A:Resourcename, Toolbar object, and Label object depending upon 
    '*                            whether any data is present in the datagridview or not. 
    '*Created 17-Apr-07
    '*Modification History : 
    '*[ Date & Procedure name Modifier] [Modification]
    '*Parameter List:
    '1) ByVal strResourcename as String.formname
    '2) ByRef objToolBar as Object to be ToolBar object
    '3) ByVal objLabel as String to label object name
    '4) ByVal blnDataAvailable as Boolean True only while datagrid view contain any data.
    '*See Also       :    
    '*********************************************************************************************
    Public Sub DisableToolBarIcons(ByVal strResourceName As String, ByRef objToolBar As ToolStrip, ByVal blnDataAvailable As Boolean)
        On Error GoTo ErrHandler

        'according to the result of blnDataAvailable 
        'toolbar buttons will be enabled or disabled
        CObj(objToolBar.FindForm()).RefreshEx.Enabled = blnDataAvailable
        CObj(objToolBar.FindForm()).export.Enabled = blnDataAvailable
        CObj(objToolBar.FindForm()).preview.Enabled = blnDataAvailable
        CObj(objToolBar.FindForm()).print.Enabled = blnDataAvailable
        CObj(objToolBar.FindForm()).customize.Enabled = blnDataAvailable
        CObj(objToolBar.FindForm()).filter.Enabled = blnDataAvailable
        CObj(objToolBar.FindForm()).email.Enabled = blnDataAvailable
        CObj(objToolBar.FindForm()).mnuRefreshData.Enabled = blnDataAvailable


        ' The item key is checked on the toolstrip, but the enable goes through the form's
        ' favorites member. Favorites is enabled whether or not data is available.
        If objToolBar.Items.ContainsKey("favorites") Then
            CObj(objToolBar.FindForm()).favorites.Enabled = True
        End If

        Exit Sub

ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "DisableToolBarIcons")

    End Sub

 
End Module
End Namespace
