' Builds SQL for the user, privilege and group reports of one host, and drives collection of that
' data into either an Access or a SQL Server back end. A caller first hands in a DataHandler
' through GObj_DataHandler, and every query and collection member then reads the current tab,
' host, resource and timestamp from it. The tab name, with "Users-" removed, selects the columns
' in Fields, the From/Where text in SqlFrom and the host-keyed tables in Tables. Query combines
' these with any custom column list and filter. Collect checks the stored report status, may clear
' the host's existing rows, then runs the collector object and reads the status again.
Imports System.Collections.Generic
Imports ARKWECommon
Imports Utilities
Imports Utilities.DatabaseHelpers

<System.Runtime.InteropServices.ProgId("User_NET.User")> _
Public Class User
    ''' <summary>
    ''' Shared by every member below, so GObj_DataHandler must set it before any query, property or
    ''' Collect call is made.
    ''' </summary>
    Dim mobjDataHandler As DataHandler
    Dim mstrDcname As String = String.Empty

    Public Property CuurentDcname() As String
        Get
            Return mstrDcname
        End Get

        Set(ByVal value As String)
            mstrDcname = value
        End Set
    End Property
    Public WriteOnly Property GObj_DataHandler() As Object

        Set(ByVal objValue As Object)
            ' CType throws InvalidCastException if the object passed in is not a DataHandler, and
            ' the field then keeps its previous value.
            mobjDataHandler = CType(objValue, DataHandler)
        End Set
    End Property
    Public ReadOnly Property Categories() As String()
        Get
            ' Builds a fresh six-slot array (indices 0 to 5) on every call. These names match the
            ' cases in SqlFrom, Fields and Tables once "Users-" is removed from the tab name.
            Dim aryTmp(5) As String
            aryTmp(0) = "General"
            aryTmp(1) = "Status"
            aryTmp(2) = "Logon"
            aryTmp(3) = "Privileges"
            aryTmp(4) = "User-Groups"
            aryTmp(5) = "Group-Members"
            Return CType(aryTmp.Clone(), String())
        End Get
    End Property
    Public ReadOnly Property CompCategories() As String()
        Get
            ' Holds four of the six categories, leaving out Status and Logon.
            Dim aryTmp(3) As String
            aryTmp(0) = "General"
            aryTmp(1) = "Privileges"
            aryTmp(2) = "User-Groups"
            aryTmp(3) = "Group-Members"
            Return CType(aryTmp.Clone(), String())
        End Get
    End Property
    Private ReadOnly Property SqlFrom() As String
        Get
            Dim strFrom As String
            Dim strTableName As String = String.Empty
            With mobjDataHandler
                ' Prefix derived from the resource and table timestamp, used only by the SQL
                ' Server branches. If it returned P, the user table would be named [PtblUserMain],
                ' while the Access branches use plain table names.
                strTableName = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
                ' Replace strips "Users-" wherever it appears, so a tab of "Users-Group-Members"
                ' is matched as "Group-Members".
                Select Case Replace(.GStr_Tab, "Users-", "")
                    Case "General", "Status", "Logon"
                        ' Access queries name tables directly, while SQL Server qualifies each one
                        ' as [database].dbo.[prefix + table]. Host names are stored with a leading
                        ' double backslash, so host SRV1 is matched through Quotes("\\SRV1").
                        If ADConnectionManager.BackEndDatabase = BackEndType.MSAccess Then
                            strFrom = " From tblUserMain Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                        Else
                            strFrom = " From [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblUserMain] Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                        End If
                    Case "Privileges"
                        If ADConnectionManager.BackEndDatabase = BackEndType.MSAccess Then
                            strFrom = " From tblPrivileges Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                        Else
                            strFrom = " From [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblPrivileges] Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                        End If
                    Case "User-Groups"
                        If ADConnectionManager.BackEndDatabase = BackEndType.MSAccess Then
                            ' Joins users to their group rows and keeps only rows where the user's
                            ' server equals the group row's host and is this host.
                            strFrom = " From tblUsers left join tblUserGroups on tblUsers.[User Name] = tblUserGroups.[Display Name]" & _
                                  " Where [Server Name] = [Host Name] And [Server Name] = " & Quotes("\\" & .GStr_Host)
                        Else
                            strFrom = " From [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblUsers] left join " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblUserGroups] on " & _
                                "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblUsers].[User Name] = " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblUserGroups].[Display Name]" & _
                                               " Where [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblUsers].[Server Name] = [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblUserGroups].[Host Name] And [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblUsers].[Server Name] = " & Quotes("\\" & .GStr_Host)
                        End If
                    Case "Group-Members"
                        If ADConnectionManager.BackEndDatabase = BackEndType.MSAccess Then
                            ' The host match sits in the join condition rather than the Where
                            ' clause. Because of that, groups of this host that have no matching
                            ' member rows still appear, with empty member columns.
                            strFrom = " From tblAllGroups left join tblGroups on" & _
                                      " tblAllGroups.[Group Name] = tblGroups.[Member of] And tblGroups.[Host Name] = tblAllGroups.[Server Name]" & _
                                      " Where [Server Name]=" & Quotes("\\" & .GStr_Host)
                        Else
                            strFrom = " From [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblAllGroups] left join " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblGroups] on " & _
                                "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblAllGroups].[Group Name] = [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblGroups].[Member of] And [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblGroups].[Host Name] = " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & strTableName & "tblAllGroups].[Server Name]" & _
                                " Where [Server Name]=" & Quotes("\\" & .GStr_Host)
                        End If
                    ' An unrecognised tab gets an empty clause.
                    Case Else
                        strFrom = ""
                End Select
            End With
            SqlFrom = strFrom
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            Dim Select_Fields As String
            With mobjDataHandler
                ' Each column list must exist in the tables that SqlFrom picks for the same tab.
                ' The names are bracketed because they contain spaces.
                Select Case Replace(.GStr_Tab, "Users-", "")
                    Case "General"
                        Select_Fields = "[User Name], [Full Name], [Description], [Home Path], [Logon Script], [User Profile Path]"
                    Case "Status"
                        Select_Fields = "[User Name], [Full Name], [Description], [Account Expiry], [Password Editable], [Password Age], [Account Locked], [Account Disabled]"
                    Case "Logon"
                        Select_Fields = "[User Name], [Logon Machines], [Last Logon]"
                    Case "Privileges"
                        Select_Fields = "[User Name], [Privilege]"
                    Case "User-Groups"
                        Select_Fields = "[User Name], [Member of], [Membership Group Description]"
                    Case "Group-Members"
                        Select_Fields = "[Group Name], [Description], [Account Name]"
                    Case Else
                        Select_Fields = ""
                End Select
            End With
            Fields = Select_Fields
        End Get
    End Property

    Public ReadOnly Property Tables() As String()
        Get
            ' Lists only tables whose rows carry a [Host Name] column. The join partners
            ' tblAllGroups and tblUsers are keyed by [Server Name] and are handled separately in
            ' Collect.
            Dim strTableArr() As String = Nothing
            Dim strTableName As String = String.Empty
            With mobjDataHandler
                strTableName = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
                Select Case Replace(.GStr_Tab, "Users-", "")
                    Case "General", "Status", "Logon"
                        ReDim strTableArr(0)
                        strTableArr(0) = "[" & strTableName & "tblUserMain]"
                    Case "Privileges"
                        ReDim strTableArr(0)
                        strTableArr(0) = "[" & strTableName & "tblPrivileges]"
                    Case "Group-Members"
                        ReDim strTableArr(0)
                        strTableArr(0) = "[" & strTableName & "tblGroups]"
                    Case "User-Groups"
                        ReDim strTableArr(0)
                        strTableArr(0) = "[" & strTableName & "tblUserGroups]"
                End Select
            End With
            Return CType(strTableArr.Clone(), String())
        End Get
    End Property


    Private ReadOnly Property Custom() As String
        Get
            ' Custom column list taken from the handler, which Query uses in place of Fields when
            ' it is not empty.
            Custom = GetCustom(mobjDataHandler)
        End Get
    End Property

    Private ReadOnly Property Filter() As String
        Get
            Filter = GetFilter(mobjDataHandler)
        End Get
    End Property
    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Uses the tab's standard columns without custom columns, filter or distinct, so
            ' repeated rows are kept.
            DefaultQuery = "Select  " & Fields & SqlFrom
        End Get
    End Property
    Public ReadOnly Property Query() As String
        Get
            Dim strFields As String
            Dim strFilter As String
            strFields = Custom
            If Len(strFields) = 0 Then strFields = Fields
            strFilter = Filter
            ' Len returns a count, which VB treats as True when nonzero. SqlFrom already ends in a
            ' Where clause, so a filter such as [Account Locked]='Yes' yields "... Where [Host
            ' Name]=<host> And [Account Locked]='Yes'".
            If Len(strFilter) Then
                strFilter = " And " & strFilter
            End If
            Query = "Select distinct " & strFields & SqlFrom & strFilter
        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            ' The length converts to Boolean: any nonzero length gives True and an empty filter
            ' gives False.
            IsFiltered = Len(GetFilter(mobjDataHandler))
        End Get
    End Property


    Public ReadOnly Property IsCustomized() As Boolean
        Get
            ' Follows the same length-to-Boolean rule as IsFiltered, applied to the custom column
            ' list.
            IsCustomized = Len(GetCustom(mobjDataHandler))
        End Get
    End Property
    ''' <summary>
    ''' Returns False only when an interactive user picks Cancel at the prompt. AStr_Status receives
    ''' the status read from the back end, and ReportGeneratedDate goes by reference to the status
    ''' lookups. When ABForced is True, the status check is skipped and the method always clears and
    ''' recollects.
    ''' </summary>
    Public Function Collect(ByRef AStr_Status As String, ByVal ABForced As Boolean, Optional ByRef ReportGeneratedDate As String = "") As Boolean
        Dim objUserReport As IxtaVik.User
        Dim lngRes As MsgBoxResult
        Dim LngI As Short
        Dim colDomDCnt As List(Of String)
        Dim colDClos As List(Of String) = Nothing
        Dim strDomainDBName As String = String.Empty
        Dim blnStat As Boolean = False
        Dim ex As Exception
        Dim blnRetVal As Boolean

        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim strTableName As String = String.Empty
        colDomDCnt = Nothing
        colDClos = Nothing
        With mobjDataHandler
            strTableName = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
            If ADConnectionManager.BackEndDatabase = BackEndType.MSAccess Then
                ' Access uses the handler's per-domain database file name and SQL Server a single
                ' database name. Any other back end leaves the name empty.
                strDomainDBName = .DbName(".")
            ElseIf ADConnectionManager.BackEndDatabase = BackEndType.SQLServer Then
                strDomainDBName = .SingleSQLDbName(".")
            End If
            ' Clearing the grid's columns may fail, and any exception here is swallowed so that
            ' collection still proceeds.
            Try
                .GGrid.ColumnCount = 0
            Catch ex
            End Try

            blnRetVal = True
            If ABForced = True Then GoTo ZapTables

            If ADConnectionManager.BackEndDatabase = BackEndType.MSAccess Then
                ' Status is looked up by host and collection key. The SQL Server variant needs the
                ' prefixed error and status table names passed explicitly.
                AStr_Status = GetReportStatus("\\" & .GStr_Host, .CollectionKey(), strDomainDBName, (mobjDataHandler.GStr_Interactive = "Y"), .GetTableResName("."), ReportGeneratedDate, mobjDataHandler.Gstr_TableTimeStamp)
            Else
                AStr_Status = GetReportStatusWithTableName("\\" & .GStr_Host, .CollectionKey(), strDomainDBName, (mobjDataHandler.GStr_Interactive = "Y"), strTableName & "tblError", strTableName & "tblStatus", ReportGeneratedDate)
            End If
            ' Error and Done end without collecting and return True. Canceled asks an interactive
            ' user what to do, and any other status collects without clearing old rows.
            Select Case AStr_Status
                Case "Error", "Done"
                    GoTo Ender
                Case "Canceled"
                    If mobjDataHandler.GStr_Interactive = "Y" Then
                        ' Adding styles 2 and 1 gives 3, the Yes/No/Cancel button set. Cancel
                        ' returns False, No returns True with no new data, Yes falls through to
                        ' ZapTables to clear and then recollect, and any other answer recollects
                        ' without clearing.
                        lngRes = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.OkCancel + MsgBoxStyle.Question, "ARKWE")
                        Select Case lngRes
                            Case MsgBoxResult.Cancel
                                blnRetVal = False
                                GoTo Ender
                            Case MsgBoxResult.No
                                GoTo Ender
                            Case MsgBoxResult.Yes
                            Case Else
                                GoTo Cont
                        End Select
                    Else
                        ' Non-interactive runs never recollect a canceled report.
                        GoTo Ender
                    End If
                Case Else
                    GoTo Cont
            End Select
ZapTables:
            ' Each table from Tables goes to Zap or ZapSQLTable with a condition naming only this
            ' host's [Host Name].
            For LngI = 0 To UBound(Tables)
                If ADConnectionManager.BackEndDatabase = BackEndType.MSAccess Then
                    Zap(Tables(LngI), .DbName("."), "[Host Name]=" & Quotes("\\" & .GStr_Host))
                ElseIf ADConnectionManager.BackEndDatabase = BackEndType.SQLServer Then
                    ZapSQLTable(Tables(LngI), ADConnectionManager.GetSQLDBName(), "[Host Name]=" & Quotes("\\" & .GStr_Host))
                End If
            Next
            If ADConnectionManager.BackEndDatabase = BackEndType.MSAccess Then
                ' The status row for this host and report gets the same call. For the two join
                ' tabs, so does the [Server Name]-keyed partner table that SqlFrom joins against.
                Zap("tblStatus", .DbName("."), "Src=" & Quotes("\\" & .GStr_Host) & " And ReportName=" & Quotes(.CollectionKey()))
                If .GStr_Tab = "Users-Group-Members" Then
                    Zap("tblAllGroups", .DbName("."), "[Server Name]=" & Quotes("\\" & .GStr_Host))
                ElseIf .GStr_Tab = "Users-User-Groups" Then
                    Zap("tblUsers", .DbName("."), "[Server Name]=" & Quotes("\\" & .GStr_Host))
                End If
            ElseIf ADConnectionManager.BackEndDatabase = BackEndType.SQLServer Then
                ZapSQLTable("[" & strTableName & "tblStatus]", ADConnectionManager.GetSQLDBName(), "Src=" & Quotes("\\" & .GStr_Host) & " And ReportName=" & Quotes(.CollectionKey()))
                If .GStr_Tab = "Users-Group-Members" Then
                    ZapSQLTable("[" & strTableName & "tblAllGroups]", ADConnectionManager.GetSQLDBName(), "[Server Name]=" & Quotes("\\" & .GStr_Host))
                ElseIf .GStr_Tab = "Users-User-Groups" Then
                    ZapSQLTable("[" & strTableName & "tblUsers]", ADConnectionManager.GetSQLDBName(), "[Server Name]=" & Quotes("\\" & .GStr_Host))
                End If
            End If
Cont:
            ' Credentials come from the connection manager only in interactive mode. Otherwise an
            ' empty user name and password are passed on.
            If mobjDataHandler.GStr_Interactive = "Y" Then
                ADConnectionManager.GetUserNamePasswordForDomain(.GstrCustomDomainName, strUserName, strPassword)
            End If
            objUserReport = New IxtaVik.User
            ' Privileges skips the domain controller lookup, which leaves DomainDcNames as Nothing
            ' and IsDC at whatever value the handler already held.
            If .CollectionKey <> "Privileges" Then
                colDomDCnt = ARKWECommon.Utilities.GetDomainDCNames(.GstrCustomDomainName, strUserName, strPassword, colDClos)
                ' Contains is called on colDClos immediately, so GetDomainDCNames must leave it
                ' set. The host counts as a DC when its name appears in that list.
                If colDClos.Contains(.GStr_Host) Then
                    .IsDC = True
                Else
                    .IsDC = False
                End If
            End If
            ' Settings are copied from the handler onto the report object before CollectData,
            ' which receives the host, key, database name, domain and tab.
            objUserReport.DomainDcNames = colDomDCnt
            objUserReport.AppPath = mobjDataHandler.GStr_Path
            objUserReport.IsInteractive = mobjDataHandler.GStr_Interactive
            objUserReport.IsDc = mobjDataHandler.IsDC
            objUserReport.TimeStamp = .Gstr_TableTimeStamp
            objUserReport.ConnectAsUser = strUserName
            objUserReport.ConnectAsPassword = strPassword
            ' The wait cursor covers the collection and the status re-read, and is restored once
            ' they finish.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            objUserReport.CollectData(.GStr_Host, .CollectionKey(), strDomainDBName, mobjDataHandler.GStr_Domain, .GStr_Tab)
            objUserReport = Nothing
            ' Status is read again so that AStr_Status reflects the outcome of this collection
            ' rather than the earlier check.
            If ADConnectionManager.BackEndDatabase = BackEndType.MSAccess Then
                AStr_Status = GetReportStatus("\\" & .GStr_Host, .CollectionKey(), strDomainDBName, (mobjDataHandler.GStr_Interactive = "Y"), .GetTableResName("."), ReportGeneratedDate, mobjDataHandler.Gstr_TableTimeStamp)
            Else
                AStr_Status = GetReportStatusWithTableName("\\" & .GStr_Host, .CollectionKey(), strDomainDBName, (mobjDataHandler.GStr_Interactive = "Y"), strTableName & "tblError", strTableName & "tblStatus", ReportGeneratedDate)
            End If
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End With

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
Ender:
        Return blnRetVal
    End Function

    ''' <summary>
    ''' Creates the report COM object by ProgID and sets its window handle, product text, error log
    ''' path and reports path. GetDCName then writes the domain controller for
    ''' mobjDataHandler.GStrHost into strDcName, and an empty string comes back if nothing is
    ''' written.
    ''' </summary>
    Private Function GetDcName(ByRef strTmp As String) As String
        Dim strDcName As String = String.Empty
        Dim objReports As Object
        objReports = CreateObject("ARKRpt70.ARKStandardReports")
        With objReports
            .WndHandle = 0
            .ProductName = "Admin Report Kit for Windows Enterprise v9.0"
            .ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
            .ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log", True)
            .DBFileName = CurrentPath("Reports", True)
            .GetDCName(strTmp, mobjDataHandler.GStrHost, strDcName)
        End With
        objReports = Nothing
        Return strDcName
    End Function

End Class
