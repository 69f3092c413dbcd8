' Builds the SQL that reads one host's security-policy report and runs the collection that fills
' it, choosing the table and columns for each of six categories from the data handler's tab name.
' GObj_DataHandler must be set before anything else is used, because nearly every member reads the
' tab, host, resource and timestamp from objDataHandler. Fields (or a custom field list), SqlFrom
' and the user filter are joined into Query, while Tables gives the same table names to Collect
' for deleting old rows. Collect first reads the stored report status, may stop or ask the user,
' clears old rows when forced or after a refreshed cancel, then runs IxtaVik.Policy.CollectData
' and reads the status again.
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Linq
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.DataCollectionBase
Imports Utilities.DatabaseHelpers

<System.Runtime.InteropServices.ProgId("Policie_NET.Policie")>
Public Class Policie
    ''' <summary>
    ''' Shared context for every query property and for Collect; a property read before
    ''' GObj_DataHandler is set dereferences Nothing in its With block.
    ''' </summary>
    Private objDataHandler As DataHandler
    Private ConnectionMGRObjet
    ''' <summary>
    ''' Collect takes its connect-as credentials from GetUserNamePasswordForDomain, not from these
    ''' two fields.
    ''' </summary>
    Private ConnectAsUserNameVar As String
    Private ConnectAsUserPasswordVar As String

    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = ConnectAsUserNameVar
        End Get
        Set(ByVal Value As String)
            ConnectAsUserNameVar = Value
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = ConnectAsUserPasswordVar
        End Get
        Set(ByVal Value As String)
            ConnectAsUserPasswordVar = Value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            ConnectionMGRObjet = Value
        End Set
    End Property
    ''' <summary>
    ''' The Object value is converted to DataHandler on assignment, so a value of any other type
    ''' fails here rather than on a later property read.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            objDataHandler = value
        End Set
    End Property
    ''' <summary>
    ''' These names must match GStr_Tab once the "Policies-" prefix is removed. Fields, Tables and
    ''' SqlFrom select their branch by exact string comparison.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            ' A new array is built on each call, so a caller that changes it does not affect later
            ' calls.
            Return New String() {"Password", "Account Lockout", "Audit", _
                                 "User Rights Assignment", "Security Options", "IP Security"}
        End Get
    End Property

    ''' <summary>
    ''' Holds the same six names, in the same order, as Categories.
    ''' </summary>
    Public ReadOnly Property CompCategories() As String()
        Get
            Return New String() {"Password", "Account Lockout", "Audit", _
                                 "User Rights Assignment", "Security Options", "IP Security"}
        End Get
    End Property

    ''' <summary>
    ''' This returns the whole FROM and WHERE tail of a query. For tab
    ''' "Policies-Password" on Access with host PC1 it gives " From tblPasswordPolicy Where [Host
    ''' Name]=" followed by the quoted "\\PC1". An unknown tab gives "", so the query has no FROM.
    ''' </summary>
    Private ReadOnly Property SqlFrom() As String
        Get
            Dim sTablesPrefix As String = String.Empty

            With objDataHandler
                ' The prefix is used only in the SQL Server branch; Access table names are used
                ' without it.
                sTablesPrefix = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
                ' Replace removes "Policies-" wherever it occurs, with case-sensitive matching, so
                ' "Policies-Audit" becomes "Audit" while "policies-Audit" matches no branch.
                Dim sCategory As String = Replace(.GStr_Tab, "Policies-", "")
                If sCategory = "Password" Then
                    If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                        ' Host names are stored with a leading "\\", so the host is prefixed with
                        ' it before being quoted for comparison with [Host Name].
                        SqlFrom = " From tblPasswordPolicy" & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    Else
                        ' SQL Server needs the fully qualified name, for example "[" plus the
                        ' GetSQLDBName result plus "].dbo.[" plus the prefix plus
                        ' "tblPasswordPolicy]".
                        SqlFrom = " From " & "[" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo.[" & sTablesPrefix & "tblPasswordPolicy" & "]" _
                            & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    End If
                ElseIf sCategory = "Account Lockout" Then
                    If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                        SqlFrom = " From tblLockoutPolicy" & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    Else
                        SqlFrom = " From " & "[" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo.[" & sTablesPrefix & "tblLockoutPolicy" & "]" _
                            & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    End If
                ElseIf sCategory = "Audit" Then
                    If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                        SqlFrom = " From tblAuditPolicy" & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    Else
                        SqlFrom = " From " & "[" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo.[" & sTablesPrefix & "tblAuditPolicy" & "]" _
                            & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    End If
                ElseIf sCategory = "User Rights Assignment" Then
                    If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                        SqlFrom = " From tblPrivileges" & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    Else
                        SqlFrom = " From " & "[" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo.[" & sTablesPrefix & "tblPrivileges" & "]" _
                            & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    End If
                ElseIf sCategory = "Security Options" Then
                    If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                        SqlFrom = " From tblSecPolicy" & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    Else
                        SqlFrom = " From " & "[" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo.[" & sTablesPrefix & "tblSecPolicy" & "]" _
                            & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    End If
                ElseIf sCategory = "IP Security" Then
                    If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                        SqlFrom = " From tblIpPolicy" & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    Else
                        SqlFrom = " From " & "[" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo.[" & sTablesPrefix & "tblIpPolicy" & "]" _
                            & " Where [Host Name]=" & Quotes("\\" & .GStr_Host)
                    End If
                Else
                    ' With no FROM clause, DefaultQuery and Query produce a SELECT that has no
                    ' source table.
                    SqlFrom = ""
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' These column lists must match the columns of the table that Tables and SqlFrom pick for
    ''' the same tab.
    ''' </summary>
    Public ReadOnly Property Fields() As String
        Get
            With objDataHandler
                Dim sCategory As String = Replace(.GStr_Tab, "Policies-", "")
                If sCategory = "Password" Then
                    ' Column names contain spaces and brackets inside their text, so each must
                    ' stay wrapped in square brackets.
                    Fields = "[Enforce password history (passwords remembered)], " & _
                    "[Maximum password age (days)], " & _
                    "[Minimum password age (days)], " & _
                    "[Minimum password length (characters)], " & _
                    "[Password must meet complexity requirements], " & _
                    "[Store password using reversible encryption for all domain users]"
                ElseIf sCategory = "Account Lockout" Then
                    Fields = "[Account lockout duration (minutes)], " & _
                    "[Account lockout threshold (invalid logon attempts)], " & _
                    "[Reset Account Lockout Counter After (minutes)]"
                ElseIf sCategory = "Audit" Then
                    Fields = "[Policy Name], " & _
                    "[Log Success], " & _
                    "[Log Failure]"
                ElseIf sCategory = "User Rights Assignment" Then
                    Fields = "[Privilege], " & _
                    "[Account Name]"
                ElseIf sCategory = "Security Options" Then
                    Fields = "[Policy Name], " & _
                    "[Value]"
                ElseIf sCategory = "IP Security" Then
                    Fields = "[Policy Name], " & _
                    "[Description], " & _
                    "[Policy Assigned], " & _
                    "[Last Modified]"
                Else
                    ' An unknown tab gives an empty column list, so DefaultQuery reduces to
                    ' "Select  " followed by an empty SqlFrom.
                    Fields = ""
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' GStr_Tab must name one of the six categories. Otherwise sTables stays Nothing and Clone raises a
    ''' NullReferenceException.
    ''' </summary>
    Public ReadOnly Property Tables() As String()
        Get
            ' Only a matching category replaces this Nothing with an array, which the Clone call
            ' further down needs.
            Dim sTables() As String = Nothing
            Dim sTablesPrefix As String = String.Empty

            With objDataHandler
                sTablesPrefix = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
                Dim sCategory As String = Replace(.GStr_Tab, "Policies-", "")
                If sCategory = "Password" Then
                    ' Each category maps to exactly one table, so the array has one element and
                    ' Collect's loop runs once.
                    ReDim sTables(0)
                    ' Unlike SqlFrom, the name carries no database qualifier; Collect passes tDB
                    ' to the delete helpers separately.
                    sTables(0) = "[" & sTablesPrefix & "tblPasswordPolicy" & "]"
                ElseIf sCategory = "Account Lockout" Then
                    ReDim sTables(0)
                    sTables(0) = "[" & sTablesPrefix & "tblLockoutPolicy" & "]"
                ElseIf sCategory = "Audit" Then
                    ReDim sTables(0)
                    sTables(0) = "[" & sTablesPrefix & "tblAuditPolicy" & "]"
                ElseIf sCategory = "User Rights Assignment" Then
                    ReDim sTables(0)
                    sTables(0) = "[" & sTablesPrefix & "tblPrivileges" & "]"
                ElseIf sCategory = "Security Options" Then
                    ReDim sTables(0)
                    sTables(0) = "[" & sTablesPrefix & "tblSecPolicy" & "]"
                ElseIf sCategory = "IP Security" Then
                    ReDim sTables(0)
                    sTables(0) = "[" & sTablesPrefix & "tblIpPolicy" & "]"
                End If
            End With
            ' Returns a copy, so a caller cannot change the array this getter built.
            Return CType(sTables.Clone(), String())
        End Get
    End Property

    Private ReadOnly Property CustomQry() As String
        Get
            ' An empty result means no custom column list is set, and Query then falls back to
            ' Fields.
            CustomQry = GetCustom(objDataHandler)
        End Get
    End Property

    Private ReadOnly Property FilterQry() As String
        Get
            FilterQry = GetFilter(objDataHandler)
        End Get
    End Property

    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Unlike Query, this form has no DISTINCT and ignores both the custom field list and
            ' the filter.
            DefaultQuery = "Select  " & Fields & SqlFrom
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            Dim fieldsQry As String = CustomQry
            If Len(fieldsQry) = 0 Then
                ' A custom list replaces Fields entirely and is not merged with it.
                fieldsQry = Fields
            End If

            Dim filterWhereClause As String = FilterQry
            ' SqlFrom already ends in a WHERE on the host, so a user filter can only be
            ' appended with " And ".
            If Len(filterWhereClause) <> 0 Then
                filterWhereClause = " And " & filterWhereClause
            End If
            ' For the Audit tab on Access with no custom list or filter, this gives "Select
            ' distinct [Policy Name], [Log Success], [Log Failure] From tblAuditPolicy Where [Host
            ' Name]=" followed by the quoted "\\" plus the host.
            Return "Select distinct " & fieldsQry & SqlFrom & filterWhereClause
        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            ' Calls GetFilter directly, so it gives the same answer as testing whether FilterQry
            ' is empty.
            IsFiltered = (Not Len(GetFilter(objDataHandler)) = 0)
        End Get
    End Property

    Public ReadOnly Property IsCustomized() As Boolean
        Get
            IsCustomized = (Not Len(GetCustom(objDataHandler)) = 0)
        End Get
    End Property
    ''' <summary>
    ''' Returns False only when the user picks Cancel in the refresh prompt; every other path,
    ''' including an "Error" status, returns True. AStr_Status holds the last status read.
    ''' </summary>
    Public Function Collect(ByRef AStr_Status As String, _
                            ByVal ABForced As Boolean, _
                            Optional ByRef ReportGeneratedDate As String = "") As Boolean
        Dim PolicyColl As IxtaVik.Policy = Nothing
        Dim tDB As String = String.Empty
        Dim iIdx As Short
        Collect = False
        Dim AllPass As String
        Dim AllDatas As String = String.Empty
        AllPass = String.Empty
        Dim MyUser As String
        MyUser = objDataHandler.GStr_Resource
        Dim tTable As String = objDataHandler.CollectionKey()
        Dim sTablesPrefix As String
        With objDataHandler
            sTablesPrefix = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
            If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                ' Any back end other than Access or SQL Server leaves tDB empty.
                tDB = .DbName(".")
            ElseIf ADConnectionManager.BackEndDatabase = eBackEnd.SQLServer Then
                tDB = ADConnectionManager.GetSQLDBName()
            End If
            ' ClearGrid
            Try
                ' Clearing the grid columns is best effort; any exception is swallowed so that a
                ' missing grid does not stop collection.
                .GGrid.ColumnCount = 0
            Catch ex As Exception
            End Try
            ' Set before any early exit below, so the Error, Done and No paths all return True.
            Collect = True
            If Not ABForced Then

                If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                    ' The Access status check reads the table named by GetTableResName and passes
                    ' the timestamp, while the SQL Server form names prefixed tblError and
                    ' tblStatus tables.
                    AStr_Status = GetReportStatus("\\" & .GStr_Host, .CollectionKey(), tDB, (objDataHandler.GStr_Interactive = "Y"), .GetTableResName("."), ReportGeneratedDate, objDataHandler.Gstr_TableTimeStamp)
                Else
                    AStr_Status = GetReportStatusWithTableName("\\" & .GStr_Host, .CollectionKey(), tDB, (objDataHandler.GStr_Interactive = "Y"), sTablesPrefix & "tblError", sTablesPrefix & "tblStatus", ReportGeneratedDate)
                End If

                If AStr_Status = "Error" Then
                    Exit Function
                End If


                ' "Done" returns at once and leaves the stored rows as they are.
                If AStr_Status = "Done" Then
                    Exit Function
                End If


                ' A canceled run triggers a prompt only when interactive. Yes falls through to
                ' delete and recollect, No keeps the existing data and returns True, and
                ' non-interactive runs return without refreshing.
                If AStr_Status = "Canceled" Then
                    If objDataHandler.GStr_Interactive = "Y" Then
                        Select Case MsgBox("The previous data collection was canceled." & vbCrLf & _
                                    "Do you want to refresh data?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, "SELLETO")
                            Case MsgBoxResult.Cancel
                                Collect = False
                                Exit Function
                            Case MsgBoxResult.No
                                Exit Function
                            Case MsgBoxResult.Yes
                        End Select
                    Else
                        Exit Function
                    End If
                End If
            End If

            ' A status other than Error, Done or Canceled goes on to collection without deleting
            ' old rows first.
            If ABForced OrElse AStr_Status = "Canceled" Then
                ' Each Tables(iIdx) read rebuilds the array and recomputes the prefix.
                For iIdx = 0 To UBound(Tables)

                    If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                        Zap(Tables(iIdx), tDB, "[Host Name]=" & Quotes("\\" & .GStr_Host))
                        ' The status row for this host and report is deleted too, so the status
                        ' read after collection reflects only the new run.
                        Zap("tblStatus", tDB, "Src=" & Quotes("\\" & .GStr_Host) & _
                            " And ReportName=" & Quotes(.CollectionKey()))
                    ElseIf ADConnectionManager.BackEndDatabase = eBackEnd.SQLServer Then
                        ZapSQLTable(Tables(iIdx), tDB, "[Host Name]=" & Quotes("\\" & .GStr_Host))
                        ' On SQL Server the status table carries the same prefix as the data
                        ' tables; the Access branch uses plain tblStatus.
                        ZapSQLTable("[" & sTablesPrefix & "tblStatus" & "]", tDB, "Src=" & Quotes("\\" & .GStr_Host) & _
                            " And ReportName=" & Quotes(.CollectionKey()))
                    End If
                Next
            End If
            If .GStr_Interactive = "Y" Then
                ' Only interactive runs fetch domain credentials; otherwise AllDatas and AllPass
                ' stay empty when passed to the collector.
                ADConnectionManager.GetUserNamePasswordForDomain(.GstrCustomDomainName, AllDatas, AllPass)

            End If
            PolicyColl = New IxtaVik.Policy
            PolicyColl.AppPath = Me.objDataHandler.GStr_Path
            PolicyColl.DomainName = .GstrCustomDomainName
            PolicyColl.HostName = objDataHandler.GStr_Host
            PolicyColl.IsInteractive = .GStr_Interactive
            PolicyColl.TimeStamp = .Gstr_TableTimeStamp
            PolicyColl.ConnectAsUser = AllDatas
            PolicyColl.ConnectAsPassword = AllPass
            Cursor.Current = Cursors.WaitCursor
            ' The collector gets the host without the "\\" prefix, while the status and delete
            ' calls use the prefixed form.
            PolicyColl.CollectData(.GStr_Host, .CollectionKey(), tDB, .GStr_Domain)
            PolicyColl = Nothing

            If ADConnectionManager.BackEndDatabase = eBackEnd.Access Then
                ' Reading the status again after collection lets the caller see the outcome of
                ' this run rather than the earlier one.
                AStr_Status = GetReportStatus("\\" & .GStr_Host, .CollectionKey(), tDB, (objDataHandler.GStr_Interactive = "Y"), .GetTableResName("."), ReportGeneratedDate, objDataHandler.Gstr_TableTimeStamp)
            Else
                AStr_Status = GetReportStatusWithTableName("\\" & .GStr_Host, .CollectionKey(), tDB, (objDataHandler.GStr_Interactive = "Y"), sTablesPrefix & "tblError", sTablesPrefix & "tblStatus", ReportGeneratedDate)
            End If
            Cursor.Current = Cursors.Default
        End With
        ' Resets the cursor a second time after the With block; it has already been restored just
        ' before the block ends.
        Cursor.Current = Cursors.Default
        PolicyColl = Nothing
    End Function

End Class
