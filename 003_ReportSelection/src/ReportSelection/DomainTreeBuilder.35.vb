' Maps report display titles to category labels, and reads and writes the SMTP server name, sender
' address and password used for mail. The active pair, GetPreviousSettings and
' StoreConfigSettings, keep these values in Settings\EmailSettings.xml through an XmlSerializer
' over EmailSettings. The password travels through the shared AddtoPassword value: reading sets
' it, and storing writes it back. The _before routines keep the same two values in a config table,
' either in a local ADO data source or in a SQL back end, chosen by
' ADConnectionManager.BackEndDatabase. WinForms tooltip helpers follow, and errors in most
' routines are logged through WriteToLog instead of being thrown.
Imports System.IO
Imports System.Xml.Serialization
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

    
    ''' <summary>
    ''' Category is ByRef and is assigned only on an exact match, so an unlisted title keeps
    ''' whatever the caller passed in. For example, "Events-Security" gives "Server reports". An
    ''' unlisted title passed in with Category "" gives "Unknown", while one passed in with "X"
    ''' stays "X".
    ''' </summary>
    Public Sub GetCategoryForReports(ByVal ReportName As String, ByRef Category As String)
        Try
            Select Case ReportName
                ' The next four Case groups all yield "Builtin-reports" and differ only in which
                ' titles they list.
                Case "List of permissions for specific users and groups on folders", "List of permissions for folders", "List of permissions for specific users and groups on files", "List of all permissions for folders (Inherited & Explicit)", _
                       "List of effective permissions for users and groups on folders", "List of effective permissions for users and groups on files"
                    Category = "Builtin-reports"
                Case "List of trusted and trusting domains", "List of machines with their OS and service pack", "List of Windows Servers", "List of Domain Controllers", _
                        "List of Application Servers (IIS, Exchange Server, SQL Server etc.)", "List of machines that run TCPIP services (FTP, telnet etc.)", "List of machines that have auditing enabled (or disabled)"
                    Category = "Builtin-reports"
                Case "List of Shares", "List of Shares with permissions", "List of printers", "List of machines with their logical drives and their size", "List of scheduled tasks", "List of applications installed in a machine"
                    Category = "Builtin-reports"
                Case "List of Users and Groups", "List of User accounts", "List of Local and Global groups", "List of disabled user accounts", "List of locked-out user accounts", "Password settings of all user accounts (Password never expires etc.)", "Members of Local Administrators group", "Log on rights assigned for all accounts (Log on locally etc.)", "List of currently logged on users", "Privileges assigned for all accounts"
                    Category = "Builtin-reports"
                ' These hyphenated "Section-Item" titles are the domain-level reports.
                Case "Domains-Trust", "Current Status-Summary", "Display Configuration-Monitor Info", "Display Configuration-Video Adapter Info", "Domains-Applications", "Domains-Shares", "Domains-Summary", "Environment Info-Summary", "Hardware Info-BIOS Info", "Hardware Info-Disk Drives", "Hardware Info-Physical Memory", "Hardware Info-Processors", _
                    "Hardware Info-Summary", "Internet Explorer Configuration-Summary", "Network Configuration-IP Configuration", "Network Configuration-Login Profiles", "Network Configuration-Network Adapters", "Network Configuration-Network Protocols", "Operating System & Hot Fixes-Hot Fixes", "Operating System & Hot Fixes-Operating System Configuration", "Printer Info-Printers"
                    Category = "Domain reports"
                ' Titles in this group are the per-server reports; some section names, such as
                ' Shares and Printers, also appear in the domain group with different items.
                Case "Events-Application", "Events-Security", "Events-System", "Policies-Account Lockout", _
                    "Policies-Audit", "Policies-IP Security", _
                    "Policies-Password", "Policies-Security Options", "Policies-User Rights Assignment", "Services-Control", "Services-Dependency", "Services-General", _
                    "Shares and Resources-Current Sessions", "Shares and Resources-Data Sources", "Shares and Resources-Disks", _
                    "Shares and Resources-Open Files", "Shares and Resources-Others", "Shares and Resources-Printers", "Shares and Resources-Replication", "Shares and Resources-Scheduled Tasks", _
                    "Shares and Resources-Shares", "Users and Groups-General", "Users and Groups-Group-Members", _
                    "Users and Groups-Logon", "Users and Groups-Privileges", "Users and Groups-Status", "Users and Groups-User-Groups"
                    Category = "Server reports"
            End Select
            ' VB string equality treats Nothing as equal to "", so both an unset and an empty
            ' Category become "Unknown".
            If Category = "" Then
                Category = "Unknown"
            End If
        Catch ex As Exception

        End Try
    End Sub
   
    ''' <summary>
    ''' BackEndDatabase 0 reads from the local NTFSSAInfo.src data source, and any other value reads
    ''' from the SQL database. If the table has no rows, both ByRef outputs keep their incoming
    ''' values.
    ''' </summary>
    Public Sub GetPreviousSettings_before(ByRef SmtpServerName As String, ByRef emailaddress As String)
        Dim rusRegistered As Object = Nothing
        Dim rusGetregd As Object = Nothing
        Dim Strselect As String = String.Empty

        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                rusRegistered = CreateObject("ADODB.Connection")
                rusGetregd = CreateObject("ADODB.Recordset")
                If OpenConnection(rusRegistered, mGlob.CurrentPath("NTFSSAInfo.src", True)) Then
                    Strselect = "Select * from [tblConfigSettings]"
                    If OpenRecordSet(rusGetregd, Strselect, rusRegistered, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        ' Only the first row is read. StoreConfigSettings_before empties the table
                        ' before adding its single row, so the table holds one row when it is the
                        ' only writer.
                        If Not rusGetregd.Eof Then
                            SmtpServerName = rusGetregd("Server Name").value
                            emailaddress = rusGetregd("Email Address").value
                        End If
                    End If
                    ' The recordset is closed whenever the connection opened, even if opening the
                    ' recordset failed.
                    CloseRecordset(rusGetregd, True)
                End If
                CloseConnection(rusRegistered)
            Else
                If OpenDBConnectionEx(rusRegistered, ADConnectionManager.GetSQLDBName) Then
                    ' The SQL table name is the configured prefix from GetSQLTablesName() followed
                    ' by "InfotblConfigSettings".
                    Strselect = ("Select * from [" + ADConnectionManager.GetSQLTablesName() + "InfotblConfigSettings]")
                    If OpenRecordsetEx(rusRegistered, rusGetregd, Strselect) Then
                        If Not rusGetregd.Eof Then
                            SmtpServerName = rusGetregd("Server Name").value
                            emailaddress = rusGetregd("Email Address").value
                        End If
                    End If
                    CloseRecordsetEx(rusGetregd)
                End If
                CloseDBConnectionEx(rusRegistered)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetPreviousSettings")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the XML settings file and fills the two ByRef outputs. It also sets AddtoPassword from
    ''' the file.
    ''' </summary>
    Public Sub GetPreviousSettings(ByRef SmtpServerName As String, ByRef emailaddress As String)
        Dim MySettings As New EmailSettings
        Dim MyXmlSerializer As XmlSerializer
        Dim MyStreamReader As StreamReader = Nothing
        Dim settingsPath As String

        settingsPath = Path.Combine(mGlob.CurrentPath("Settings", True), "EmailSettings.xml")

        Try

            ' A missing file is first written by StoreConfigSettings with empty server and address
            ' values and the current AddtoPassword, so the first call reads back empty values
            ' instead of failing on a missing file.
            If Not File.Exists(settingsPath) Then
                StoreConfigSettings(String.Empty, String.Empty)
            End If

            MyXmlSerializer = New XmlSerializer(GetType(EmailSettings))
            MyStreamReader = New StreamReader(settingsPath)
            ' Deserialize returns Object, and the assignment relies on late-bound conversion to
            ' EmailSettings.
            MySettings = MyXmlSerializer.Deserialize(MyStreamReader)

            SmtpServerName = MySettings.SMTPServer
            emailaddress = MySettings.FromAddress
            ' This is a side effect on shared state. A later StoreConfigSettings writes the same
            ' password back, so a read followed by a store keeps it unchanged.
            AddtoPassword = MySettings.SMTPPassword

        Catch ex As Exception
            ' If parsing fails, the outputs keep whatever values they already had, because they
            ' are assigned only after Deserialize succeeds.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetPreviousSettings")
        Finally
            MySettings = Nothing
            ' The reader is closed in Finally so that a failed parse does not leave the settings
            ' file open for the next write.
            If MyStreamReader IsNot Nothing Then
                MyStreamReader.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the stored settings by emptying the config table with Zap or ZapSQLTable and then
    ''' adding one row, in whichever back end is active.
    ''' </summary>
    Public Sub StoreConfigSettings_before(ByVal SmtpServerName As String, ByVal emailaddress As String)
        Dim rusGetregd As Object = Nothing
        Dim rusRegistered As Object = Nothing
        Dim Strselect As String = String.Empty

        Dim datVal As String = String.Empty
        Dim strDate As String = String.Empty

        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                rusRegistered = CreateObject("ADODB.Connection")
                rusGetregd = CreateObject("ADODB.Recordset")
                If OpenConnection(rusRegistered, mGlob.CurrentPath("NTFSSAinfo.src", True)) Then
                    Zap("tblConfigSettings", mGlob.CurrentPath("NTFSSAinfo.src", True), "")
                    ' The "where 1=2" filter matches no rows. It opens an empty updatable
                    ' recordset that provides the columns for AddNew without loading any existing
                    ' data.
                    Strselect = ("select * from [tblConfigSettings] where 1=2")
                    If OpenRecordSet(rusGetregd, Strselect, rusRegistered, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        rusGetregd.AddNew()
                        ' A null or empty server name is stored as an empty string. The email
                        ' address gets the same treatment on the following assignment.
                        If String.IsNullOrEmpty(SmtpServerName) Then
                            rusGetregd("Server Name") = ("")
                        Else
                            rusGetregd("Server Name") = SmtpServerName.ToString()
                        End If

                        rusGetregd("Email Address") = If(emailaddress, String.Empty)

                        rusGetregd.update()
                    End If
                End If
            Else
                If OpenDBConnectionEx(rusRegistered, ADConnectionManager.GetSQLDBName) Then
                    ' The table name is bracketed here because it is built from the configured
                    ' prefix.
                    ZapSQLTable("[" + ADConnectionManager.GetSQLTablesName() + "InfotblConfigSettings]", ADConnectionManager.GetSQLDBName, "")
                    Strselect = "Select * from [" + ADConnectionManager.GetSQLTablesName() + "InfotblConfigSettings] where 1=2"
                    If OpenRecordsetEx(rusRegistered, rusGetregd, Strselect) Then
                        rusGetregd.AddNew()
                        If String.IsNullOrEmpty(SmtpServerName) Then
                            rusGetregd("Server Name") = ("")
                        Else
                            rusGetregd("Server Name") = SmtpServerName.ToString()
                        End If

                        rusGetregd("Email Address") = If(emailaddress, String.Empty)

                        rusGetregd.update()
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "StoreConfigSettings")
        Finally
            ' Closed here so that an error while adding or updating the row still closes both.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(rusGetregd, True)
                CloseConnection(rusRegistered)
            Else
                CloseRecordsetEx(rusGetregd)
                CloseDBConnectionEx(rusRegistered)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites EmailSettings.xml with the given server and address and the current shared
    ''' AddtoPassword. Callers that only want to change the server or address should read first, so
    ''' the password is not lost.
    ''' </summary>
    Public Sub StoreConfigSettings(ByVal SmtpServerName As String, ByVal emailaddress As String)
        Dim MySettings As New EmailSettings
        Dim MyXmlSerializer As XmlSerializer
        Dim MyStreamWriter As StreamWriter = Nothing
        Dim settingsPath As String

        settingsPath = Path.Combine(mGlob.CurrentPath("Settings", True), "EmailSettings.xml")

        Try

            MyXmlSerializer = New XmlSerializer(GetType(EmailSettings))

            MySettings.SMTPServer = SmtpServerName
            MySettings.FromAddress = emailaddress
            MySettings.SMTPPassword = AddtoPassword

            ' Passing False for append truncates any existing file. If the Settings folder is
            ' missing, the constructor throws and the error is only logged.
            MyStreamWriter = New StreamWriter(settingsPath, False)
            MyXmlSerializer.Serialize(MyStreamWriter, MySettings)


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "StoreConfigSettings")

        Finally
            If MyStreamWriter IsNot Nothing Then
                ' Closing the writer flushes the serialized XML to disk. Without this, the file
                ' could be left incomplete or locked.
                MyStreamWriter.Close()
            End If
            MyXmlSerializer = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Shows a plain rectangular tooltip on wnd, reconfiguring the passed ToolTip each time. With
    ''' ShowAlways False, it appears only while the owning form is active, and any error is logged.
    ''' </summary>
    Public Sub ShowTip(ByVal infotip As ToolTip, ByVal msg As String, ByVal wnd As IWin32Window, ByVal title As String, ByVal icon As ToolTipIcon)
        Try
            With infotip
                .OwnerDraw = False
                .ToolTipIcon = icon
                .ToolTipTitle = title
                .ShowAlways = False
                .IsBalloon = False
                .BackColor = System.Drawing.Color.AliceBlue
                .Show(msg, wnd)
            End With
        Catch ex As Exception
            ARKWECommon.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ShowTip")
        End Try
    End Sub

    ''' <summary>
    ''' This is the balloon variant, placed at xpoint and ypoint relative to wnd. It has no error
    ''' handling, so exceptions reach the caller.
    ''' </summary>
    Public Sub ShowTipTest(ByVal infotip As ToolTip, ByVal msg As String, ByVal wnd As IWin32Window, ByVal title As String, ByVal icon As ToolTipIcon, ByVal xpoint As Integer, ByVal ypoint As Integer)
        Dim ctrlId As Integer = CInt(wnd.Handle)
        With infotip
            .OwnerDraw = False
            .ToolTipIcon = icon
            .ToolTipTitle = title
            .ShowAlways = False
            .IsBalloon = True
            .BackColor = System.Drawing.Color.AliceBlue
            .Show(msg, wnd, xpoint, ypoint)
        End With

    End Sub
    Public Function ResizeColumntoSetforMinimumWidth(ByVal grd As DataGridView) As Boolean

        Dim dgvColumn As DataGridViewColumn = Nothing
        Try

            If grd.Rows.Count = 1 Then
            Else
                If grd.Rows.Count > 1 Then
                    Dim dgvRow As DataGridViewRow = grd.Rows(grd.Rows.Count - 1)

                End If
            End If

        Catch ex As Exception
            ARKWECommon.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ResizeColumntoSetforMinimumWidth")
            dgvColumn = Nothing
        Finally
            dgvColumn = Nothing
        End Try
    End Function


End Module
End Namespace
