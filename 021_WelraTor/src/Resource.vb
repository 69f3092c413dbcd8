' Builds the SQL text that lists a host's resources (shares, folders, files, disks, printers,
' sessions, open files and similar tabs) and drives collection of that data into the report
' database. Every query and collection path reads the current tab, host name, table timestamp and
' mode flags from the DataHandler held in mObj_DataHandler, which the constructor creates and
' GObj_DataHandler may replace. Query joins Fields or the custom field list with FromClause, the
' filter, GroupByClause and OrderByClause. ADConnectionManager.BackEndDatabase decides between
' Access-style bare table names and SQL Server three-part names. Collect checks the stored report
' status and may clear the host's old rows. It then hands collection to SupportInfo, or for the
' Folders and Files tabs to CollectFolders and CollectFiles, which use BuiltinReports and the
' folder options set through the public properties, and reads the status again at the end.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ARKWECommon
Imports IxtaVik
Imports Utilities

''' <summary>
''' The ProgId lets COM clients create this class by the name Resource_NET.Resource.
''' </summary>
<ProgIdAttribute("Resource_NET.Resource")> _
Public Class Resource
    ''' <summary>
    ''' Compared with "Contents" in FromClause, Fields and GroupByClause; that value switches the
    ''' Folders tab to a folder-name listing without security columns, and any other value keeps the
    ''' security join.
    ''' </summary>
    Private _mStr_ListOption As String
    ''' <summary>
    ''' Passed unchanged as the share list argument of BuiltinReports.CollectObjects by
    ''' CollectFolders and CollectFiles.
    ''' </summary>
    Private _mstr_ListOfShares As String
    Private _mInt_ListWhat As Int16
    ''' <summary>
    ''' This flag, the sub-folder level and the hide-identical flag below reach the shown code only
    ''' as CollectObjects arguments in CollectFolders and CollectFiles.
    ''' </summary>
    Private _mBol_Enumerate As Boolean
    Private _mBool_HideIdenticalPermissions As Boolean
    Private _mShort_SubFolderLevel As Int16
    ''' <summary>
    ''' Shared state for every property and Collect method: tab name, host, interactive flag, table
    ''' timestamp, grid and database names are all read from here at call time, so changing it
    ''' between calls changes the SQL produced.
    ''' </summary>
    Private mObj_DataHandler As DataHandler
    ''' <summary>
    ''' Creating a default DataHandler means the query properties can be read before a caller
    ''' injects its own through GObj_DataHandler.
    ''' </summary>
    Public Sub New()
        mObj_DataHandler = New DataHandler
    End Sub

    ''' <summary>
    ''' The Object value is converted to DataHandler when stored in the typed field, so a value of
    ''' another type fails at assignment with a cast error.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(value As Object)
            mObj_DataHandler = value
        End Set
    End Property
    ''' <summary>
    ''' Must be set before Collect runs for the Folders or Files tab, since both collectors pass it
    ''' on as read here.
    ''' </summary>
    Public Property ListOfShares() As String
        Get
            ListOfShares = _mstr_ListOfShares
        End Get
        Set(ByVal Value As String)
            _mstr_ListOfShares = Value
        End Set
    End Property

    Public Property ListOption() As String
        Get
            ListOption = _mStr_ListOption
        End Get
        Set(ByVal Value As String)
            _mStr_ListOption = Value
        End Set
    End Property
    Public Property ListWhat() As Int16
        Get
            ListWhat = _mInt_ListWhat
        End Get
        Set(ByVal Value As Int16)
            _mInt_ListWhat = Value
        End Set
    End Property
    Public Property Enumerate() As Boolean
        Get
            Enumerate = _mBol_Enumerate
        End Get
        Set(ByVal Value As Boolean)
            _mBol_Enumerate = Value
        End Set
    End Property
    Public Property SubFolderLevel() As Int16
        Get
            SubFolderLevel = _mShort_SubFolderLevel
        End Get
        Set(ByVal Value As Int16)
            _mShort_SubFolderLevel = Value
        End Set
    End Property
    Public Property HideIdenticalPermissions() As Boolean
        Get
            HideIdenticalPermissions = _mBool_HideIdenticalPermissions
        End Get
        Set(ByVal Value As Boolean)
            _mBool_HideIdenticalPermissions = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh one-element array on each read, so callers never share one list; Clone then
    ''' returns a shallow copy of the same strings.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Dim lStr_Categories As String()


            Dim lStr1(0) As String

            lStr1(0) = "Shares"
            lStr_Categories = lStr1.Clone

            Return lStr_Categories

        End Get
    End Property
    ''' <summary>
    ''' Same pattern as Categories with four entries, in the fixed order Disks, Printers, Data
    ''' Sources, Scheduled Tasks.
    ''' </summary>
    Public ReadOnly Property CompCategories() As String()
        Get
            Dim lstr_Categories As String()

            Dim lStr1(3) As String
            lStr1(0) = "Disks"
            lStr1(1) = "Printers"
            lStr1(2) = "Data Sources"
            lStr1(3) = "Scheduled Tasks"
            lstr_Categories = lStr1.Clone

            Return lstr_Categories

        End Get
    End Property
    ''' <summary>
    ''' Returns the GROUP BY text that Query appends; only Folders and Files group. The listed
    ''' columns match Fields for the same tab and ListOption, with Files adding [SNo], so with
    ''' default fields every selected column is grouped.
    ''' </summary>
    Private ReadOnly Property GroupByClause() As String
        Get
            Dim lL2_Order As String
            With mObj_DataHandler

                ' Tab names arrive as, for example, "Resources-Folders"; stripping the prefix
                ' gives "Folders" for the Select Case, and a name without the prefix passes
                ' through unchanged.
                Select Case Replace(.GStr_Tab, "Resources-", "")
                    Case "Folders"
                        If ListOption = "Contents" Then
                            lL2_Order = " GROUP BY [Folder Name], [Folder Path]"
                        Else
                            lL2_Order = " GROUP BY [Share Name], [Folder Path], [Sub-Folders], [Owner], [User Name], [Security], [Inherited], [Apply To]"
                        End If
                    Case "Files"
                        ' [SNo] is grouped here and also leads the Files ORDER BY, so it must
                        ' exist in the joined file tables.
                        lL2_Order = " GROUP BY [Share Name], [Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner], [User Name], [Security], [Inherited], [Apply To], [SNo]"
                    Case Else
                        lL2_Order = ""
                End Select

            End With
            Return lL2_Order
        End Get
    End Property
    ''' <summary>
    ''' Only the Files tab gets an ORDER BY, sorting by [SNo] then type descending; for other tabs
    ''' the result is Nothing, which VB string concatenation in Query treats as empty.
    ''' </summary>
    Private ReadOnly Property OrderByClause() As String
        Get
            Dim lstr_Order As String
            lstr_Order = Nothing
            With mObj_DataHandler

                Select Case Replace(.GStr_Tab, "Resources-", "")
                    Case "Files"
                        lstr_Order = " ORDER BY [SNo], [Folder or File Type] DESC"
                End Select

            End With
            Return lstr_Order
        End Get
    End Property

    ''' <summary>
    ''' Returns the FROM and WHERE text; for every named tab it ends inside a WHERE on [Host Name],
    ''' so Query can append its filter with a leading And.
    ''' </summary>
    Private ReadOnly Property FromClause() As String
        Get
            Dim lStr_FromClause As String
            Dim lstr_BEDBprefix As String = String.Empty


            With mObj_DataHandler
                ' Prefix from mGlob for the resource and timestamp, used by the Shares, Folders
                ' and Files SQL branches; the single-table SQL branches build their prefix from
                ' GetSQLTablesName and the timestamp instead.
                lstr_BEDBprefix = mGlob.GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)

                Select Case Replace(.GStr_Tab, "Resources-", "")
                    Case "Shares"
                        ' BackEndDatabase 0 uses bare table names; any other value builds
                        ' [database].dbo.[prefix+table] names. Hosts are stored with a leading \\,
                        ' so host SRV1 is matched as the quoted text \\SRV1.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            lStr_FromClause = " From tblDisk, tblDiskSecurity Where tblDisk.[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host) & " And tblDisk.[Host Name] = tblDiskSecurity.[Host Name] And [Share Name]=SecShareName"
                        Else
                            lStr_FromClause = " From [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblDisk]," & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblDiskSecurity] " & "Where [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblDisk].[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host) & " And " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblDisk].[Host Name] =" & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblDiskSecurity].[Host Name]" & " And [Share Name]=SecShareName"
                        End If
                    Case "Folders"
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            If ListOption = "Contents" Then
                                lStr_FromClause = " From tblFolders Where tblFolders.[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                            Else
                                ' Folder rows pair with security rows on host plus three name
                                ' columns: sub-folder name to SecFolderName, folder path to
                                ' SecFolderPath and share name to SecShareName; with fewer
                                ' conditions a folder would match the security rows of other
                                ' folders on the same host.
                                lStr_FromClause = " From tblFolders, tblFolderSecurity Where tblFolders.[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host) & " And tblFolders.[Host Name] = tblFolderSecurity.[Host Name] And [Sub-Folders]= [SecFolderName] And [Folder Path]=[SecFolderPath] And [Share Name]=[SecShareName]"
                            End If

                        Else
                            If ListOption = "Contents" Then
                                ' The Contents query reads tblFolders alone; its WHERE qualifies
                                ' the host column with a name built from GetSQLTablesName and the
                                ' timestamp.
                                lStr_FromClause = " From" & " [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFolders]" & " Where " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName & .Gstr_TableTimeStamp & "tblFolders].[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                            Else
                                lStr_FromClause = " From" & " [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFolders]," & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFolderSecurity] " & "Where " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFolders].[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host) & " And " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFolders].[Host Name] =" & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFolderSecurity].[Host Name]" & " And [Sub-Folders]= [SecFolderName] And [Folder Path]=[SecFolderPath] And [Share Name]=[SecShareName]"
                            End If
                        End If
                    Case "Files"

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            ' File rows join their security rows on host, name, path and share,
                            ' mirroring the folder join.
                            lStr_FromClause = " From tblFiles, tblFileSecurity Where tblFiles.[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host) & " And tblFiles.[Host Name] = tblFileSecurity.[Host Name] And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]= [SecFolder/FilePath] And [Share Name]=[SecShareName]"
                        Else
                            lStr_FromClause = " From" & " [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFiles]," & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFileSecurity] " & "Where " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFiles].[Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host) & " And " & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFiles].[Host Name] =" & "[" & ADConnectionManager.GetSQLDBName & "].dbo.[" & lstr_BEDBprefix & "tblFileSecurity].[Host Name]" & " And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]= [SecFolder/FilePath]" & " And [Share Name]=[SecShareName]"
                        End If
                    ' Disks, Replication, Data Sources and Scheduled Tasks use bare table names
                    ' whatever the back end.
                    Case "Disks"
                        lStr_FromClause = " From tblDrive Where [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                    Case "Printers"
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            lStr_FromClause = " From tblPrinter Where [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                        Else
                            ' Printers, Current Sessions, Open Files and Others on SQL use
                            ' GetSQLTablesName plus the timestamp as the table prefix.
                            lStr_FromClause = " From" & " [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName & .Gstr_TableTimeStamp & "tblPrinter]" & " Where" & " [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                        End If
                    Case "Current Sessions"
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            lStr_FromClause = " From tblCurrent Where [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                        Else
                            lStr_FromClause = " From" & " [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName & .Gstr_TableTimeStamp & "tblCurrent]" & " Where" & " [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                        End If
                    Case "Replication"
                        lStr_FromClause = " From tblReplications Where [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                    Case "Open Files"
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            lStr_FromClause = " From tblOpenFiles Where [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                        Else
                            lStr_FromClause = " From" & " [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName & .Gstr_TableTimeStamp & "tblOpenFiles]" & " Where" & " [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                        End If
                    Case "Data Sources"
                        lStr_FromClause = " From tblDSN Where [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                    Case "Scheduled Tasks"
                        lStr_FromClause = " From tblScheduledTasks Where [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                    Case "Others"

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            lStr_FromClause = " From tblOther Where [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                        Else
                            lStr_FromClause = " From" & " [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName & .Gstr_TableTimeStamp & "tblOther]" & " Where" & " [Host Name]=" & DatabaseHelpers.Quotes("\\" & .GStr_Host)
                        End If
                    ' Unknown tabs get an empty clause; Query still appends any filter, grouping
                    ' and ordering after it.
                    Case Else
                        lStr_FromClause = ""
                End Select
            End With
            Return lStr_FromClause

        End Get

    End Property
    ''' <summary>
    ''' Lists the tables Collect hands to Zap or ZapSQLTable for this host before a forced or
    ''' confirmed refresh. Each read rebuilds the array, and Collect reads it on every loop step.
    ''' </summary>
    Public ReadOnly Property Tables() As String()
        Get
            Dim lstr_Tables As String()
            Dim lStr_ResourcesTables As String() = Nothing

            Dim l_BEDBPrefix As String = String.Empty


            With mObj_DataHandler
                l_BEDBPrefix = mGlob.GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)

                Select Case Replace(.GStr_Tab, "Resources-", "")
                    ' These three tabs share the same three tables, matching the Disk,
                    ' DiskSecurity and Other schema queries that Collect hands to SupportInfo.
                    Case "Shares", "Disks", "Others"

                        ReDim lStr_ResourcesTables(2)
                        lStr_ResourcesTables(0) = "[" & l_BEDBPrefix & "tblDisk]"
                        lStr_ResourcesTables(1) = "[" & l_BEDBPrefix & "tblDiskSecurity]"
                        lStr_ResourcesTables(2) = "[" & l_BEDBPrefix & "tblOther]"

                    Case "Printers"

                        ReDim lStr_ResourcesTables(0)
                        ' The SQL test here is BackEndDatabase = 1, while FromClause tests = 0, so
                        ' values other than 0 and 1 take the bare name here.
                        If ADConnectionManager.BackEndDatabase = 1 Then
                            lStr_ResourcesTables(0) = "[" & ADConnectionManager.GetSQLTablesName & mObj_DataHandler.Gstr_TableTimeStamp & "tblPrinter]"
                        Else
                            lStr_ResourcesTables(0) = "[tblPrinter]"
                        End If
                    Case "Scheduled Tasks"
                        ReDim lStr_ResourcesTables(0)
                        ' The If operator adds GetSQLTablesName plus the timestamp inside the
                        ' brackets only when BackEndDatabase is 1; otherwise the name is, for
                        ' example, [tblScheduledTasks].
                        lStr_ResourcesTables(0) = "[" & If(ADConnectionManager.BackEndDatabase = 1, ADConnectionManager.GetSQLTablesName & mObj_DataHandler.Gstr_TableTimeStamp, "") & "tblScheduledTasks]"
                    Case "Current Sessions"
                        ReDim lStr_ResourcesTables(0)
                        lStr_ResourcesTables(0) = "[" & If(ADConnectionManager.BackEndDatabase = 1, ADConnectionManager.GetSQLTablesName & mObj_DataHandler.Gstr_TableTimeStamp, "") & "tblCurrent]"

                    Case "Replication"
                        ReDim lStr_ResourcesTables(0)
                        lStr_ResourcesTables(0) = "[" & If(ADConnectionManager.BackEndDatabase = 1, ADConnectionManager.GetSQLTablesName & mObj_DataHandler.Gstr_TableTimeStamp, "") & "tblReplications]"
                    Case "Open Files"
                        ReDim lStr_ResourcesTables(0)
                        lStr_ResourcesTables(0) = "[" & If(ADConnectionManager.BackEndDatabase = 1, ADConnectionManager.GetSQLTablesName & mObj_DataHandler.Gstr_TableTimeStamp, "") & "tblOpenFiles]"
                    Case "Data Sources"
                        ReDim lStr_ResourcesTables(0)
                        lStr_ResourcesTables(0) = "[" & If(ADConnectionManager.BackEndDatabase = 1, ADConnectionManager.GetSQLTablesName & mObj_DataHandler.Gstr_TableTimeStamp, "") & "tblDSN]"

                End Select
            End With

            lstr_Tables = lStr_ResourcesTables.Clone()
            Return lstr_Tables
        End Get
    End Property
    ''' <summary>
    ''' Default select list per tab, used by Query when no custom fields are set and by
    ''' DefaultQuery; the names must exist in the tables FromClause picks for the same tab.
    ''' </summary>
    Public ReadOnly Property Fields() As String
        Get
            Dim lStr_Fields As String
            With mObj_DataHandler
                Select Case Replace(.GStr_Tab, "Resources-", "")
                    Case "Shares"
                        lStr_Fields = "[Share Name], [Path], [User Name], [Security], [Maximum Uses], [Comment]"
                    Case "Folders"
                        If ListOption = "Contents" Then
                            lStr_Fields = "[Folder Name], [Folder Path]"
                        Else
                            lStr_Fields = "[Share Name], [Folder Path], [Sub-Folders], [Owner], [User Name], [Security], [Inherited], [Apply To]"
                        End If
                    Case "Files"
                        lStr_Fields = "[Share Name], [Folder or File Path], [Folder or File Name], [Folder or File Type], [Owner], [User Name], [Security], [Inherited], [Apply To]"

                    Case "Disks"
                        ' Capacity is renamed to [Capacity (MB)] in the result, while the other
                        ' two disk columns already carry their unit in their names.
                        lStr_Fields = "[Drive], Capacity As [Capacity (MB)], [Space Used (MB)], [Space Free (MB)]"
                    Case "Printers"
                        lStr_Fields = "[Printer Name], [Share Name], [Port Name], [Comment], [Driver Name]"
                    Case "Current Sessions"
                        lStr_Fields = "[Client], [User], [Opens], [Time], [Idle Time]"
                    Case "Replication"
                        lStr_Fields = "[Type], [Path], [Locks], [Lock Time], [Extent], [Integrity], [Last Update]"
                    Case "Open Files"
                        lStr_Fields = "[Open File], [Accessed By],[Locks], [Read], [Write], [Create]"
                    Case "Data Sources"
                        lStr_Fields = "[DSN Type], [DSN Name], [Description], [Driver Name], [Driver Version]"
                    Case "Scheduled Tasks"
                        lStr_Fields = "[Task Name], [Application], [Start in], [Run As], [Enabled], [Comments], [Schedule Description], [Next Run Time], [Last Run Time], [Status], [Last Result], [Creator],[Delete if not scheduled again],[Start if idle],[Stop if ceases to idle],[Dont start if on batteries],[Stop if going on batteries],[Wake computer to run task]"
                    Case "Others"
                        lStr_Fields = "[Resource Name], [Maximum Uses], [Path]"
                    Case Else
                        lStr_Fields = ""

                End Select
            End With
            Return lStr_Fields
        End Get
    End Property

    ''' <summary>
    ''' Tables passed to Zap or ZapSQLTable by CollectFolders: shares, folders and folder security,
    ''' each with the mGlob prefix whatever the back end.
    ''' </summary>
    Private ReadOnly Property FolderTables() As String()
        Get
            Dim cg_TableNames() As String
            ReDim cg_TableNames(2)
            Dim l_BEDBPrefix As String = String.Empty

            l_BEDBPrefix = mGlob.GetSQLTablesPrefixName(mObj_DataHandler.GStr_Resource, mObj_DataHandler.Gstr_TableTimeStamp)

            cg_TableNames(0) = "[" & l_BEDBPrefix & "tblShares]"
            cg_TableNames(1) = "[" & l_BEDBPrefix & "tblFolders]"
            cg_TableNames(2) = "[" & l_BEDBPrefix & "tblFolderSecurity]"
            Dim lStr_TableNames = cg_TableNames.Clone()
            Return lStr_TableNames
        End Get
    End Property

    ''' <summary>
    ''' File counterpart of FolderTables; the share rows are in the list here too.
    ''' </summary>
    Private ReadOnly Property FileTables() As String()
        Get
            Dim cg_TableNames() As String
            ReDim cg_TableNames(2)
            Dim l_BEDBPrefix As String = String.Empty

            l_BEDBPrefix = mGlob.GetSQLTablesPrefixName(mObj_DataHandler.GStr_Resource, mObj_DataHandler.Gstr_TableTimeStamp)

            cg_TableNames(0) = "[" & l_BEDBPrefix & "tblShares]"
            cg_TableNames(1) = "[" & l_BEDBPrefix & "tblFiles]"
            cg_TableNames(2) = "[" & l_BEDBPrefix & "tblFileSecurity]"
            Dim lStr_TableNames = cg_TableNames.Clone()
            Return lStr_TableNames
        End Get
    End Property
    ''' <summary>
    ''' Custom select list from DatabaseHelpers.GetCustom; an empty result makes Query fall back to
    ''' Fields.
    ''' </summary>
    Private ReadOnly Property CustomFields() As String
        Get
            Dim my_Filter As String
            my_Filter = DatabaseHelpers.GetCustom(mObj_DataHandler)
            Return my_Filter

        End Get
    End Property
    ''' <summary>
    ''' Extra WHERE condition from DatabaseHelpers.GetFilter, without a leading And; Query adds it.
    ''' </summary>
    Private ReadOnly Property FilterCondition() As String
        Get
            Dim my_Filter As String
            my_Filter = DatabaseHelpers.GetFilter(mObj_DataHandler)
            Return my_Filter
        End Get
    End Property

    ''' <summary>
    ''' Select for the tab with no filter, DISTINCT, grouping or ordering. A stripped tab name of
    ''' exactly "Disk" selects the raw Capacity, SpaceUsed and SpaceFree columns; any other name
    ''' uses Fields.
    ''' </summary>
    Public ReadOnly Property DefaultQuery() As String
        Get
            Dim lStr_SQL As String
            With mObj_DataHandler
                If Replace(.GStr_Tab, "Resources-", "") = "Disk" Then
                    lStr_SQL = "Select  [Drive], Capacity, SpaceUsed, SpaceFree" & FromClause
                Else
                    lStr_SQL = "Select  " & Fields & FromClause
                End If
            End With

            Return lStr_SQL
        End Get
    End Property
    ''' <summary>
    ''' Full report query. Example: tab Resources-Printers, no custom fields, filter F, back end 0,
    ''' host SRV1 gives Select distinct [Printer Name], ... From tblPrinter Where [Host
    ''' Name]=(quoted \\SRV1) And F, with empty grouping and ordering.
    ''' </summary>
    Public ReadOnly Property Query() As String
        Get
            Dim lStr_Query As String
            Dim lStr_Condition As String

            lStr_Query = CustomFields
            If Len(lStr_Query) = 0 Then
                lStr_Query = Fields
            End If

            lStr_Condition = FilterCondition

            ' Len returns an Integer and any nonzero length converts to True; the And joins onto
            ' the WHERE that FromClause already opened.
            If Len(lStr_Condition) Then
                lStr_Condition = " And " & lStr_Condition
            End If

            ' Compares the full tab name, prefix included. Folders and Files merge repeated rows
            ' through GroupByClause, and every other tab uses DISTINCT instead.
            If mObj_DataHandler.GStr_Tab = "Resources-Folders" Or mObj_DataHandler.GStr_Tab = "Resources-Files" Then
                Query = "Select " & lStr_Query & FromClause & lStr_Condition & GroupByClause & OrderByClause
            Else
                Query = "Select distinct " & lStr_Query & FromClause & lStr_Condition & GroupByClause & OrderByClause
            End If

        End Get
    End Property
    ''' <summary>
    ''' True when GetFilter returns any non-empty text; it is the same call FilterCondition makes.
    ''' </summary>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            IsFiltered = Not (Len(DatabaseHelpers.GetFilter(mObj_DataHandler)) = 0)
        End Get
    End Property
    ''' <summary>
    ''' True when GetCustom returns any non-empty text, the same call CustomFields makes.
    ''' </summary>
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            IsCustomized = Not (Len(DatabaseHelpers.GetCustom(mObj_DataHandler)) = 0)
        End Get
    End Property


    ''' <summary>
    ''' Entry point for a collection run. Returns False only when the user picks Cancel at the
    ''' refresh prompt, otherwise True or the result of the folder or file collector. AStr_Status is
    ''' set from the status lookups, and ReportGeneratedDate is passed by reference into them.
    ''' </summary>
    Public Function Collect(ByRef AStr_Status As String, ByVal ABForced As Boolean, Optional ByRef ReportGeneratedDate As String = "") As Boolean
        ' Collects Data from the Selected Host(s)
        ' Inputs : AStr_Status - Current Collection Status (
        ' Return : Function Returns success status
        Dim lStr_MDB As String = String.Empty
        Dim lbool_continue As Boolean
        Dim i As Int16
        Dim lStr_UserName As String
        Dim lStr_Passwrd As String
        Dim MsgL1 As Microsoft.VisualBasic.MsgBoxResult
        Dim Struct_SupportInfo As SupportInfo
        Dim strTimeStamp As String = String.Empty

        lbool_continue = False
        ' lbool_continue carries the interactive flag into the status lookup after collection; the
        ' lookup before collection passes the same comparison inline.
        If mObj_DataHandler.GStr_Interactive = "Y" Then
            lbool_continue = True
        Else
            lbool_continue = False
        End If
        ' Holds the mGlob table prefix, used to build the SQL status, error and schema-query table
        ' names below.
        strTimeStamp = mGlob.GetSQLTablesPrefixName(mObj_DataHandler.GStr_Resource, mObj_DataHandler.Gstr_TableTimeStamp)
        ' Resets the grid's column count to 0 before any collection path runs.
        If mObj_DataHandler.GGrid IsNot Nothing Then
            mObj_DataHandler.GGrid.ColumnCount = 0
        End If

        ' Folders and Files have their own collectors, which pass the share list and sub-folder
        ' options to BuiltinReports; the code below serves every other tab.
        If mObj_DataHandler.GStr_Tab = "Resources-Folders" Then
            Collect = CollectFolders(AStr_Status, ABForced, ReportGeneratedDate)
        ElseIf mObj_DataHandler.GStr_Tab = "Resources-Files" Then
            Collect = CollectFiles(AStr_Status, ABForced, ReportGeneratedDate)
        Else

            Collect = True

            ' Picks the report database name through DbName when BackEndDatabase is 0 or
            ' SingleSQLDbName when it is 1; for any other value it stays empty.
            If ADConnectionManager.BackEndDatabase = 0 Then
                lStr_MDB = mObj_DataHandler.DbName(".")
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                lStr_MDB = mObj_DataHandler.SingleSQLDbName(".")

            End If
            ' Unless forced, the stored status decides what happens. Error and Done end the call
            ' with True. Canceled asks the user in interactive mode and ends the call otherwise.
            ' Any other status goes on to collection without clearing old rows.
            If Not ABForced Then

                If ADConnectionManager.BackEndDatabase = 0 Then
                    AStr_Status = DatabaseHelpers.GetReportStatus(("\\" + mObj_DataHandler.GStr_Host), mObj_DataHandler.CollectionKey(), lStr_MDB, mObj_DataHandler.GStr_Interactive = "Y", mObj_DataHandler.GetTableResName("."), ReportGeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
                Else
                    ' On SQL the lookup gets explicit prefixed error and status table names
                    ' instead of GetTableResName and the timestamp.
                    AStr_Status = DatabaseHelpers.GetReportStatusWithTableName(("\\" + mObj_DataHandler.GStr_Host), mObj_DataHandler.CollectionKey(), lStr_MDB, mObj_DataHandler.GStr_Interactive = "Y", strTimeStamp & "tblError", strTimeStamp & "tblStatus", ReportGeneratedDate)
                End If

                If AStr_Status = "Error" Then
                    Exit Function
                ElseIf AStr_Status = "Done" Then
                    Exit Function
                ElseIf AStr_Status = "Canceled" Then
                    If mObj_DataHandler.GStr_Interactive = "Y" Then
                        ' The answer is kept in MsgL1; Cancel ends with False and No ends with
                        ' True, both without collecting, and any other answer continues.
                        MsgL1 = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, "SELLETO")
                        If MsgL1 = MsgBoxResult.Cancel Then
                            Collect = False
                            Exit Function
                        ElseIf MsgL1 = MsgBoxResult.No Then
                            Exit Function
                        End If
                    Else
                        Exit Function
                    End If
                End If
            End If

            ' Old rows are cleared only on a forced run or when the prompt returned Yes; an
            ' unforced run that reaches this point without a prompt keeps the existing rows.
            If ABForced OrElse MsgL1 = MsgBoxResult.Yes Then
                ' Each table in Tables is passed to Zap or ZapSQLTable with a condition matching
                ' this host's \\-prefixed [Host Name].
                For i = 0 To UBound(Tables)
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        DatabaseHelpers.Zap(Tables(i), mObj_DataHandler.DbName("."), "[Host Name]=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host))
                    Else
                        DatabaseHelpers.ZapSQLTable(Tables(i), mObj_DataHandler.SingleSQLDbName("."), "[Host Name]=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host))
                    End If
                Next

                ' The status table gets a condition keyed on Src (the \\-prefixed host) and
                ' ReportName (the CollectionKey); on Access the name is plain tblStatus, on SQL it
                ' carries the prefix.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    DatabaseHelpers.Zap("tblStatus", mObj_DataHandler.DbName("."), "Src=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host) & " And ReportName=" & DatabaseHelpers.Quotes(mObj_DataHandler.CollectionKey()))
                Else
                    DatabaseHelpers.ZapSQLTable(strTimeStamp & "tblStatus", mObj_DataHandler.SingleSQLDbName("."), "Src=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host) & " And ReportName=" & DatabaseHelpers.Quotes(mObj_DataHandler.CollectionKey()))
                End If
            End If

            ' SupportInfo receives the mode, error log path, optional SQL name and the five schema
            ' queries before GetResourcesDetails runs.
            Struct_SupportInfo = New SupportInfo

            Struct_SupportInfo.IsInteractive = mObj_DataHandler.GStr_Interactive
            Struct_SupportInfo.ErrorLogFileName = mObj_DataHandler.GStr_Path & "SELLETOErrorLog.Log"
            ' On SQL, for Shares, Disks and Others, SQLResName is set to the table timestamp;
            ' other tabs leave it unset.
            If ADConnectionManager.BackEndDatabase = 1 Then
                With mObj_DataHandler
                    Select Case Replace(.GStr_Tab, "Resources-", "")
                        Case "Shares", "Disks", "Others"
                            If ADConnectionManager.BackEndDatabase <> 1 Then
                                .Gstr_TableTimeStamp = String.Empty
                            Else
                                Struct_SupportInfo.SQLResName = .Gstr_TableTimeStamp
                            End If
                    End Select
                End With
            End If

            ' 1=2 is never true, so each query returns the table's columns with no rows; the names
            ' carry the same prefix as the status and error tables used above.
            Struct_SupportInfo.ShareDiskquery = "Select * from [" & strTimeStamp & "tblDisk]" & " where 1=2"
            Struct_SupportInfo.ShareSecurityQuery = "Select * from [" & strTimeStamp & "tblDiskSecurity]" & " where 1=2"
            Struct_SupportInfo.ShareOtherInfoQuery = "Select * from [" & strTimeStamp & "tblOther]" & " where 1=2"
            Struct_SupportInfo.ShareStatusQuery = "Select * from [" & strTimeStamp & "tblStatus]" & " where 1=2"
            Struct_SupportInfo.ShareErrorInfoQuery = "Select * from [" & strTimeStamp & "tblError]" & " where 1=2"
            lStr_UserName = String.Empty
            lStr_Passwrd = String.Empty
            ' When App is executed in Non Interactive Mode,
            ' We need not pass the Username and Password from the App.
            ' Instead of that, we need to use the WindowsIdentity
            ' So, the Username and Password are accepted
            ' only in Interactive Mode.
            If mObj_DataHandler.GStr_Interactive = "Y" Then
                ' Credentials are filled by reference for the custom domain; in non-interactive
                ' mode both stay the empty strings set above.
                ADConnectionManager.GetUserNamePasswordForDomain(mObj_DataHandler.GstrCustomDomainName, lStr_UserName, lStr_Passwrd)
            End If
            ' The wait cursor covers the collection call and the following status lookup before it
            ' is reset to Default.
            Cursor.Current = Cursors.WaitCursor
            ' The host goes in without the \\ prefix used in the SQL conditions, with the database
            ' name picked above.
            Struct_SupportInfo.GetResourcesDetails(mObj_DataHandler.GStr_Host, lStr_UserName, lStr_Passwrd, mObj_DataHandler.CollectionKey(), lStr_MDB)
            Struct_SupportInfo = Nothing


            ' Re-reads the status after collection so AStr_Status reports this run's outcome to
            ' the caller.
            If ADConnectionManager.BackEndDatabase = 0 Then
                AStr_Status = DatabaseHelpers.GetReportStatus(("\\" + mObj_DataHandler.GStr_Host), mObj_DataHandler.CollectionKey(), lStr_MDB, lbool_continue, mObj_DataHandler.GetTableResName("."), ReportGeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
            Else
                AStr_Status = DatabaseHelpers.GetReportStatusWithTableName(("\\" + mObj_DataHandler.GStr_Host), mObj_DataHandler.CollectionKey(), lStr_MDB, lbool_continue, strTimeStamp & "tblError", strTimeStamp & "tblStatus", ReportGeneratedDate)
            End If

            Cursor.Current = Cursors.Default
            Cursor.Current = Cursors.Default
        End If
    End Function

    ''' <summary>
    ''' Public folder collector with the same status, prompt and clearing rules as Collect, except
    ''' that both status reads use GetReportStatusWithTableName with prefixed names. It clears
    ''' FolderTables and collects through BuiltinReports.CollectObjects.
    ''' </summary>
    Public Function CollectFolders(ByRef AStr_Status As String, ByVal ABForced As Boolean, ByRef ReportGeneratedDate As String) As Boolean
        ' Collects Data from the Selected Host(s)
        ' Inputs : AStr_Status - Current Collection Status (
        ' Return : Function Returns success status
        Dim lbool_continue As Boolean
        Dim i As Int16
        Dim lStr_UserName As String
        Dim lStr_Passwrd As String
        Dim MsgL1 As Microsoft.VisualBasic.MsgBoxResult
        Dim folder_builtinreports As BuiltinReports
        Dim str_Builtinreportdb As String = String.Empty
        Dim lstr_SubfolderTablename As String = String.Empty
        Dim lStr_SubFolderSecuritytablename As String = String.Empty
        Dim lstr_BEDBPrefix As String = String.Empty

        lbool_continue = False
        ' mGlob prefix used for the status and error names and, on SQL, the folder table names.
        lstr_BEDBPrefix = mGlob.GetSQLTablesPrefixName(mObj_DataHandler.GStr_Resource, mObj_DataHandler.Gstr_TableTimeStamp)
        If mObj_DataHandler.GGrid IsNot Nothing Then
            mObj_DataHandler.GGrid.ColumnCount = 0
        End If
        If mObj_DataHandler.GStr_Interactive = "Y" Then
            lbool_continue = True
        Else
            lbool_continue = False
        End If
        ' Defaults to True; only a Cancel answer at the prompt sets False.
        CollectFolders = True
        If ADConnectionManager.BackEndDatabase = 0 Then
            str_Builtinreportdb = mObj_DataHandler.DbName(".")
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            str_Builtinreportdb = mObj_DataHandler.SingleSQLDbName(".")
        End If
        If Not ABForced Then
            AStr_Status = DatabaseHelpers.GetReportStatusWithTableName(("\\" + mObj_DataHandler.GStr_Host), mObj_DataHandler.CollectionKey(), str_Builtinreportdb, lbool_continue, lstr_BEDBPrefix & "tblError", lstr_BEDBPrefix & "tblStatus", ReportGeneratedDate)
            If AStr_Status = "Error" Then
                Exit Function
            ElseIf AStr_Status = "Done" Then
                Exit Function
            ElseIf AStr_Status = "Canceled" Then
                If mObj_DataHandler.GStr_Interactive = "Y" Then
                    MsgL1 = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, "SELLETO")
                    If MsgL1 = MsgBoxResult.Cancel Then
                        CollectFolders = False
                        Exit Function
                    ElseIf MsgL1 = MsgBoxResult.No Then
                        Exit Function
                    End If
                Else
                    Exit Function
                End If
            End If
        End If
        ' Clears FolderTables, including the share table, for this host, then the status row; on
        ' Access the status table name is plain, on SQL it is the bracketed prefixed name.
        If ABForced OrElse MsgL1 = MsgBoxResult.Yes Then
            For i = 0 To UBound(FolderTables)
                If ADConnectionManager.BackEndDatabase = 0 Then
                    DatabaseHelpers.Zap(FolderTables(i), str_Builtinreportdb, "[Host Name]=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host))
                Else
                    DatabaseHelpers.ZapSQLTable(FolderTables(i), str_Builtinreportdb, "[Host Name]=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host))
                End If
            Next


            If ADConnectionManager.BackEndDatabase = 0 Then
                DatabaseHelpers.Zap("tblStatus", mObj_DataHandler.DbName("."), "Src=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host) & " And ReportName=" & DatabaseHelpers.Quotes(mObj_DataHandler.CollectionKey()))
            Else
                DatabaseHelpers.ZapSQLTable("[" & lstr_BEDBPrefix & "tblStatus]", str_Builtinreportdb, "Src=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host) & " And ReportName=" & DatabaseHelpers.Quotes(mObj_DataHandler.CollectionKey()))
            End If
        End If
        If mObj_DataHandler.GStr_Interactive = "Y" Then
            ' When App is executed in Non Interactive Mode,
            ' We need not pass the Username and Password from the App.
            ' Instead of that, we need to use the WindowsIdentity
            ' So, the Username and Password are accepted
            ' only in Interactive Mode.
            ADConnectionManager.GetUserNamePasswordForDomain(mObj_DataHandler.GstrCustomDomainName, lStr_UserName, lStr_Passwrd)
        End If

        ' BuiltinReports gets the mode, log path, application path, table timestamp and
        ' credentials as properties before CollectObjects; IsResourceReport is set True here and
        ' in CollectFiles.
        folder_builtinreports = New BuiltinReports
        folder_builtinreports.IsInteractive = mObj_DataHandler.GStr_Interactive
        folder_builtinreports.ErrorLogFileName = mObj_DataHandler.GStr_Path & "SELLETOErrorLog.Log"
        folder_builtinreports.IsResourceReport = True
        folder_builtinreports.AppPath = DatabaseHelpers.GStr_AppPath
        '' Passing the Tablename for ResourceReport
        folder_builtinreports.SQLResName = mObj_DataHandler.Gstr_TableTimeStamp
        folder_builtinreports.ConnectAsUserName = lStr_UserName
        folder_builtinreports.ConnectAsPassword = lStr_Passwrd
        ' Target table names are prefixed on SQL and plain on Access; any other BackEndDatabase
        ' value leaves both empty.
        If ADConnectionManager.BackEndDatabase = 1 Then
            lstr_SubfolderTablename = "[" & lstr_BEDBPrefix & "tblFolders]"
            lStr_SubFolderSecuritytablename = "[" & lstr_BEDBPrefix & "tblFolderSecurity]"
        ElseIf ADConnectionManager.BackEndDatabase = 0 Then
            lstr_SubfolderTablename = "[tblFolders]"
            lStr_SubFolderSecuritytablename = "[tblFolderSecurity]"
        End If
        ' Passes ListOfShares, Enumerate, SubFolderLevel and HideIdenticalPermissions as read at
        ' this moment, so they must be set before the collection starts.
        folder_builtinreports.CollectObjects(mObj_DataHandler.GStr_Host, mObj_DataHandler.CollectionKey(), ListOfShares, Enumerate, SubFolderLevel, HideIdenticalPermissions, str_Builtinreportdb, lstr_SubfolderTablename, lStr_SubFolderSecuritytablename)
        folder_builtinreports = Nothing
        ' Status read again so AStr_Status reflects this run.
        AStr_Status = DatabaseHelpers.GetReportStatusWithTableName(("\\" + mObj_DataHandler.GStr_Host), mObj_DataHandler.CollectionKey(), str_Builtinreportdb, lbool_continue, lstr_BEDBPrefix & "tblError", lstr_BEDBPrefix & "tblStatus", ReportGeneratedDate)
    End Function

    ''' <summary>
    ''' File counterpart of CollectFolders with the same flow; only the cleared tables and the
    ''' target table names differ.
    ''' </summary>
    Public Function CollectFiles(ByRef AStr_Status As String, ByVal ABForced As Boolean, ByRef ReportGenerated As String) As Boolean
        ' Collects Data from the Selected Host(s)
        ' Inputs : AStr_Status - Current Collection Status (
        ' Return : Function Returns success status
        Dim lbool_continue As Boolean
        Dim i As Int16
        Dim lStr_UserName As String
        Dim lStr_Passwrd As String
        Dim MsgL1 As Microsoft.VisualBasic.MsgBoxResult
        Dim File_builtinreports As BuiltinReports
        Dim str_Builtinreportdb As String = String.Empty
        Dim lstr_SubfolderTablename As String = String.Empty
        Dim lStr_SubFolderSecuritytablename As String = String.Empty
        Dim lstr_BEDBPrefix As String = String.Empty

        lbool_continue = False
        lstr_BEDBPrefix = mGlob.GetSQLTablesPrefixName(mObj_DataHandler.GStr_Resource, mObj_DataHandler.Gstr_TableTimeStamp)

        If mObj_DataHandler.GGrid IsNot Nothing Then
            mObj_DataHandler.GGrid.ColumnCount = 0
        End If
        CollectFiles = True
        If mObj_DataHandler.GStr_Interactive = "Y" Then
            lbool_continue = True
        Else
            lbool_continue = False
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            str_Builtinreportdb = mObj_DataHandler.DbName(".")
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            str_Builtinreportdb = mObj_DataHandler.SingleSQLDbName(".")
        End If

        If Not ABForced Then

            AStr_Status = DatabaseHelpers.GetReportStatusWithTableName(("\\" + mObj_DataHandler.GStr_Host), mObj_DataHandler.CollectionKey(), str_Builtinreportdb, lbool_continue, lstr_BEDBPrefix & "tblError", lstr_BEDBPrefix & "tblStatus", ReportGenerated)

            If AStr_Status = "Error" Then
                Exit Function
            ElseIf AStr_Status = "Done" Then
                Exit Function
            ElseIf AStr_Status = "Canceled" Then
                If mObj_DataHandler.GStr_Interactive = "Y" Then
                    MsgL1 = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, "SELLETO")
                    If MsgL1 = MsgBoxResult.Cancel Then
                        CollectFiles = False
                        Exit Function
                    ElseIf MsgL1 = MsgBoxResult.No Then
                        Exit Function
                    End If
                Else
                    Exit Function
                End If
            End If
        End If
        If ABForced OrElse MsgL1 = MsgBoxResult.Yes Then
            For i = 0 To UBound(FileTables)
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' On Access str_Builtinreportdb already equals DbName("."), so both branches
                    ' target the database chosen above.
                    DatabaseHelpers.Zap(FileTables(i), mObj_DataHandler.DbName("."), "[Host Name]=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host))
                Else
                    DatabaseHelpers.ZapSQLTable(FileTables(i), str_Builtinreportdb, "[Host Name]=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host))
                End If
            Next

            If ADConnectionManager.BackEndDatabase = 0 Then
                DatabaseHelpers.Zap("tblStatus", mObj_DataHandler.DbName("."), "Src=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host) & " And ReportName=" & DatabaseHelpers.Quotes(mObj_DataHandler.CollectionKey()))
            Else
                DatabaseHelpers.ZapSQLTable("[" & lstr_BEDBPrefix & "tblStatus]", str_Builtinreportdb, "Src=" & DatabaseHelpers.Quotes("\\" & mObj_DataHandler.GStr_Host) & " And ReportName=" & DatabaseHelpers.Quotes(mObj_DataHandler.CollectionKey()))

            End If
        End If
        ' Same interactive-only credential lookup as CollectFolders; in non-interactive mode both
        ' strings stay unassigned (Nothing) when handed to BuiltinReports.
        If mObj_DataHandler.GStr_Interactive = "Y" Then
            ADConnectionManager.GetUserNamePasswordForDomain(mObj_DataHandler.GstrCustomDomainName, lStr_UserName, lStr_Passwrd)
        End If
        File_builtinreports = New BuiltinReports
        File_builtinreports.IsInteractive = mObj_DataHandler.GStr_Interactive
        File_builtinreports.ErrorLogFileName = mObj_DataHandler.GStr_Path & "SELLETOErrorLog.Log"
        File_builtinreports.IsResourceReport = True
        File_builtinreports.AppPath = DatabaseHelpers.GStr_AppPath
        '' Passing the Tablename for ResourceReport
        File_builtinreports.SQLResName = mObj_DataHandler.Gstr_TableTimeStamp
        File_builtinreports.ConnectAsUserName = lStr_UserName
        File_builtinreports.ConnectAsPassword = lStr_Passwrd
        ' SQL names use the same mGlob prefix as the status and error tables.
        If ADConnectionManager.BackEndDatabase = 1 Then
            lstr_SubfolderTablename = "[" & lstr_BEDBPrefix & "tblFiles]"
            lStr_SubFolderSecuritytablename = "[" & lstr_BEDBPrefix & "tblFileSecurity]"
        ElseIf ADConnectionManager.BackEndDatabase = 0 Then
            lstr_SubfolderTablename = "[tblFiles]"
            ' On Access both file tables keep their plain names.
            lStr_SubFolderSecuritytablename = "[tblFileSecurity]"
        End If
        ' Passes the same four properties as CollectFolders, together with the file table names
        ' chosen above.
        File_builtinreports.CollectObjects(mObj_DataHandler.GStr_Host, mObj_DataHandler.CollectionKey(), ListOfShares, Enumerate, SubFolderLevel, HideIdenticalPermissions, str_Builtinreportdb, lstr_SubfolderTablename, lStr_SubFolderSecuritytablename)
        File_builtinreports = Nothing
        ' Sets AStr_Status from the status recorded after this run.
        AStr_Status = DatabaseHelpers.GetReportStatusWithTableName(("\\" + mObj_DataHandler.GStr_Host), mObj_DataHandler.CollectionKey(), str_Builtinreportdb, lbool_continue, lstr_BEDBPrefix & "tblError", lstr_BEDBPrefix & "tblStatus", ReportGenerated)
    End Function

End Class
