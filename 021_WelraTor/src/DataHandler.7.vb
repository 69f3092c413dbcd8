' Fills tblPrimaryKeyList with a fixed set of rows the first time it finds the table empty, and
' otherwise leaves the table untouched. SeedPrimaryKeyList reads the table through a late-bound
' ADODB recordset only to test whether it is empty, then writes every row through the caller's
' connection with plain INSERT statements. Each row names a report or data view, tags it as
' Standard, Server or Built-in, and lists up to ten column names that identify a record in that
' view, padding the unused slots with empty strings. Option Strict Off is what lets the
' Object-typed connection and the CreateObject recordset be called late-bound.
Option Strict Off
Option Explicit On

Partial Public Class DataHandler
#Region " Other Features related methods "
    ''' <summary>
    ''' objcon is used late-bound as an ADO Connection and must already be open, because the
    ''' recordset is opened on it and every insert runs through its Execute. Though passed ByRef, it
    ''' is never reassigned here, so the caller's reference is unchanged, and the method neither
    ''' opens nor closes it.
    ''' </summary>
    Private Sub SeedPrimaryKeyList(ByRef objcon As Object)
        ' The recordset is created through COM by ProgID rather than as a typed reference. If ADO
        ' is not registered, CreateObject raises an error here, before anything is written.
        Dim rsprimary = CreateObject("ADODB.Recordset")
        ' Selecting all rows with a forward-only cursor is enough, because the recordset is only
        ' checked for BOF and EOF and is never scrolled, read or edited. The inserts below go
        ' through the connection, not through this recordset.
        rsprimary.Open("Select * from tblPrimaryKeyList", objcon, Utilities.DatabaseHelpers.RecordsetCursorType.adOpenForwardOnly, Utilities.DatabaseHelpers.RecordsetLockType.adLockOptimistic)

        ' BOF and EOF are both true only when the query returned no rows, so seeding is all or
        ' nothing. If the table holds even one row, whether seeded earlier or entered by hand,
        ' none of the rows below is inserted. The inserts run one at a time, so an error partway
        ' leaves the earlier rows in place, and later calls then see a non-empty table and skip
        ' seeding entirely.
        If rsprimary.EOF And rsprimary.bof Then

            'TABLE: DOMAINS
            objcon.execute("insert into tblPrimaryKeyList values ('Domains-Summary','Standard','Host Name','','','','','','','','','')", , 128S)
            ' The empty second argument leaves out the records-affected output. The third argument
            ' is the Execute options value, passed the same way on every insert in this method.
            objcon.execute("insert into tblPrimaryKeyList values ('Domains-Trust','Standard','Domain Names','','','','','','','','','')", , 128S)
            ' Every INSERT gives its values without a column list, so each relies on the table's
            ' column order and on exactly twelve columns: name, kind, then ten key-field slots.
            ' For example, this row supplies two leading values, five key names from Host Name to
            ' Security, and five empty strings, for twelve in all. Adding, removing or reordering
            ' a column in tblPrimaryKeyList changes what every statement here writes, or makes it
            ' fail.
            objcon.execute("insert into tblPrimaryKeyList values ('Domains-Shares','Standard','Host Name','Share Name','Path','User Name','Security','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Domains-Applications','Standard','Host Name','Application Name','Version','Path','Installed Date','','','','','')", , 128S)

            'TABLE:NETWORK CONFIGURATION
            objcon.execute("insert into tblPrimaryKeyList values ('Network Configuration-IP Configuration','Standard','Host Name','Network Adapter Name','IP Address','','','','','','','')", , 128S)
            ' Standard names join a section and a sub-view with a hyphen. All Standard rows except
            ' Domains-Trust list Host Name as the first key field.
            objcon.execute("insert into tblPrimaryKeyList values ('Network Configuration-Login Profiles','Standard','Host Name','Account Name','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Network Configuration-Network Adapters','Standard','Host Name','Adapter Name','Adapter ID','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Network Configuration-Network Protocols','Standard','Host Name','Protocol Name','','','','','','','','')", , 128S)

            'Table: OPERATION SYSTEM & HOT FIX
            objcon.execute("insert into tblPrimaryKeyList values ('Operating System & Hot Fixes-Hot Fixes','Standard','Host Name','Hot Fix','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Operating System & Hot Fixes-Operating System Configuration','Standard','Host Name','Operating System','','','','','','','','')", , 128S)

            'Table: PRINTER INFO
            objcon.execute("insert into tblPrimaryKeyList values ('Printer Info-Printers','Standard','Host Name','','','','','','','','','')", , 128S)

            'Table: HARDWARE INFO
            objcon.execute("insert into tblPrimaryKeyList values ('Hardware Info-BIOS Info','Standard','Host Name','','','','','','','','','')", , 128S)
            ' The hardware, printer, display, Internet Explorer, current status and environment
            ' rows each have Host Name as their only key field, leaving nine empty slots.
            objcon.execute("insert into tblPrimaryKeyList values ('Hardware Info-Disk Drives','Standard','Host Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Hardware Info-Physical Memory','Standard','Host Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Hardware Info-Processors','Standard','Host Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Hardware Info-Summary','Standard','Host Name','','','','','','','','','')", , 128S)

            'Table: DISPLAY CONFIGURATION
            objcon.execute("insert into tblPrimaryKeyList values ('Display Configuration-Monitor Info','Standard','Host Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Display Configuration-Video Adapter Info','Standard','Host Name','','','','','','','','','')", , 128S)

            'Table: INTERNET EXPLORER CONFIGURATION
            objcon.execute("insert into tblPrimaryKeyList values ('Internet Explorer Configuration-Summary','Standard','Host Name','','','','','','','','','')", , 128S)

            'Table: CURRENT STATUS
            objcon.execute("insert into tblPrimaryKeyList values ('Current Status-Summary','Standard','Host Name','','','','','','','','','')", , 128S)

            'TABLE:ENVIRONMENT INFO
            objcon.execute("insert into tblPrimaryKeyList values ('Environment Info-Summary','Standard','Host Name','','','','','','','','','')", , 128S)


            'Table: USER AND GROUPS
            objcon.execute("insert into tblPrimaryKeyList values ('Users and Groups-General','Server','User Name','','','','','','','','','')", , 128S)
            ' None of the Server rows lists Host Name. Their first key names the object itself,
            ' such as a user, group, share, service display name or event date. Some sub-view
            ' names contain a second hyphen, as in Group-Members and User-Groups.
            objcon.execute("insert into tblPrimaryKeyList values ('Users and Groups-Group-Members','Server','Group Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Users and Groups-Privileges','Server','User Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Users and Groups-Status','Server','User Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Users and Groups-User-Groups','Server','User Name','','','','','','','','','')", , 128S)

            'Table: SHARES AND RESOURCES
            objcon.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Shares','Server','Share Name','Path','','','','','','','','')", , 128S)
            ' Several Server rows key on two fields, for example Client plus User for current
            ' sessions, or Path plus Extent for replication.
            objcon.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Current Sessions','Server','Client','User','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Disks','Server','Drive','Capacity(MB)','c','d','','','','','','')", , 128S)
            ' Open Files uses three keys: the share name, the folder or file path, and the folder
            ' or file name.
            objcon.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Open Files','Server','Share Name','Folder or File Path','Folder or File Name','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Others','Server','Resource Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Printers','Server','Printer Name','Share Name','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Replication','Server','Path','Extent','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Scheduled Tasks','Server','Task Name','','','','','','','','','')", , 128S)

            'Table:POLICIES
            objcon.execute("insert into tblPrimaryKeyList values ('Policies-Account Lockout','Server','a','b','c','d','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Policies-Audit','Server','a','b','c','d','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Policies-IP Security','Server','a','b','c','d','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Policies-Password','Server','a','b','c','d','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Policies-Security Options','Server','a','b','c','d','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Policies-User Rights Assignment','Server','a','b','c','d','','','','','','')", , 128S)

            'Table: SERVICES
            objcon.execute("insert into tblPrimaryKeyList values ('Services-Control','Server','Display Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Services-Dependency','Server','Display Name','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Services-General','Server','Display Name','','','','','','','','','')", , 128S)


            'Table: EVENTS
            objcon.execute("insert into tblPrimaryKeyList values ('Events-Application','Server','Event Date','Event Time',' Computer Name','','','','','','','')", , 128S)
            ' The three event rows share one key layout of event date, event time and computer
            ' name, with the computer name value stored exactly as written, including its leading
            ' space.
            objcon.execute("insert into tblPrimaryKeyList values ('Events-Security','Server','Event Date','Event Time',' Computer Name','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Events-System','Server','Event Date','Event Time',' Computer Name','','','','','','','')", , 128S)


            'FOR BUILT-IN ACTIVE DIRECTORY REPORTS

            objcon.execute("insert into tblPrimaryKeyList values ('List of permissions for specific users and groups on folders','Built-in','Folderpath','b','c','d','','','','','','')", , 128S)
            ' The folder permission reports key on Folderpath. The specific-users variant and the
            ' all-permissions variant also store b, c and d in slots two to four, while this plain
            ' list stores Folderpath alone.
            objcon.execute("insert into tblPrimaryKeyList values ('List of permissions for folders','Built-in','Folderpath','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of all permissions for folders (Inherited & Explicit)','Built-in','Folderpath','b','c','d','','','','','','')", , 128S)

            ' The file permission reports follow the same pattern as the folder ones, but key on
            ' 'Folder or File Path' instead.
            objcon.execute("insert into tblPrimaryKeyList values ('List of permissions for specific users and groups on files','Built-in','Folder or File Path','b','c','d','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of permissions for files','Built-in','Folder or File Path','','','','','','','','','')", , 128S)

            ' This is the widest row. It fills six key slots (Folder Path, Sub-Folders, Owner,
            ' User/Group Name, Type and Effective Permissions) and leaves four empty.
            objcon.execute("insert into tblPrimaryKeyList values ('List of effective permissions for users and groups on folders','Built-in','Folder Path','Sub-Folders','Owner','User/Group Name','Type (Inherited & Explicit)','Effective Permissions','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of effective permissions for users and groups on files','Built-in','Folder or File Path','','','','','','','','','')", , 128S)


            'FOR DOMAIN , COMPUTER  etc’
            objcon.execute("insert into tblPrimaryKeyList values ('List of trusted and trusting domains','Built-in','Domain Name','','','','','','','','','')", , 128S)

            ' Machine-level reports key on a server name and a domain name, but the order differs
            ' between rows: Server Name then Domain Name here and for the Windows Servers list,
            ' and Domain then Server Name for the application server list.
            objcon.execute("insert into tblPrimaryKeyList values ('List of machines with their OS and service pack','Built-in','Server Name','Domain Name','','','','','','','','')", , 128S)


            objcon.execute("insert into tblPrimaryKeyList values ('List of Domain Controllers','Built-in','Domain ','DC Name','','','','','','','','')", , 128S)

            objcon.execute("insert into tblPrimaryKeyList values ('List of Windows Servers','Built-in','Server Name','Domain Name','','','','','','','','')", , 128S)

            objcon.execute("insert into tblPrimaryKeyList values ('List of Application Servers (IIS, Exchange Server, SQL Server etc.)','Built-in','Domain','Server Name','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of machines that run TCPIP services (FTP, telnet etc.)','Built-in','Domain','Server Name','c','d','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of machines that have auditing enabled (or disabled)','Built-in','Domain','Server Name','c','d','','','','','','')", , 128S)

            ' Every row from here to the end starts with 'Domain or Server' as its first key.
            ' Where a second key is given, it names the listed item, such as Share Name, Printer
            ' Name, Drive, Task Name or Application Name.
            objcon.execute("insert into tblPrimaryKeyList values ('List of Users and Groups','Built-in','Domain or Server','','','','','','','','','')", , 128S)

            objcon.execute("insert into tblPrimaryKeyList values ('List of User accounts','Built-in','Domain or Server','','','','','','','','','')", , 128S)


            objcon.execute("insert into tblPrimaryKeyList values ('List of Local and Global groups','Built-in','Domain or Server','','','','','','','','','')", , 128S)

            objcon.execute("insert into tblPrimaryKeyList values ('List of disabled user accounts','Built-in','Domain or Server','','','','','','','','','')", , 128S)

            objcon.execute("insert into tblPrimaryKeyList values ('List of locked-out user accounts','Built-in','Domain or Server','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Password settings of all user accounts (Password never expires etc.','Built-in','Domain or Server','','','','','','','','','')", , 128S)


            objcon.execute("insert into tblPrimaryKeyList values ('Members of Local Administrators group','Built-in','Domain or Server','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Log on rights assigned for all accounts (Log on locally etc.)','Built-in','Domain or Server','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('Privileges assigned for all accounts','Built-in','Domain or Server','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of currently logged on users','Built-in','Domain or Server','','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of Shares','Built-in','Domain or Server','Share Name','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of Shares with permissions','Built-in','Domain or Server','Share Name','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of printers','Built-in','Domain or Server','Printer Name','c','d','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of machines with their logical drives and their size','Built-in','Domain or Server','Drive','','','','','','','','')", , 128S)
            objcon.execute("insert into tblPrimaryKeyList values ('List of scheduled tasks','Built-in','Domain or Server','Task Name','','','','','','','','')", , 128S)
            ' This is the last seeded row. A new default row added here must supply the same
            ' twelve values, and because it sits inside the emptiness check, databases that
            ' already hold rows will not receive it.
            objcon.execute("insert into tblPrimaryKeyList values ('List of applications installed in a machine','Built-in','Domain or Server','Application Name','','','','','','','','')", , 128S)
        End If

        ' Execution reaches this close on both the empty path and the non-empty path. Only the
        ' recordset is closed; the connection stays open for the caller.
        rsprimary.Close()
        ' Setting the variable to Nothing releases this method's reference to the COM recordset
        ' object.
        rsprimary = Nothing

    End Sub
#End Region

End Class
