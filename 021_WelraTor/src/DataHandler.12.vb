' Seeds the primary-key definitions table in the Archive.src database with a fixed set of rows,
' one row per report or data section. UpdateNewPrimaryKeys first calls Zap on the table and then
' opens an ADO connection to the same file. It reads the table back through a recordset and runs
' the inserts only when that recordset has no rows. Both COM objects are held in locals and are
' released on every path: normally inside the Try, and again in the Finally. Errors are logged
' rather than raised.
Imports System.IO
Imports System.Data.Odbc
Imports ARKWECommon
Imports System.Data.SqlClient
Imports Utilities.DatabaseHelpers
Partial Public Class DataHandler

    ''' <summary>
    ''' Gets the target file from CurrentPath("Archive.src", True) for both the Zap call and the
    ''' connection, so both work on the same database. It returns nothing and swallows any exception
    ''' after logging it, so a caller cannot tell whether the rows were written. Whether a second
    ''' call inserts anything depends on the table being empty after Zap.
    ''' </summary>
    Public Sub UpdateNewPrimaryKeys()

        ' Declared as Object so every ADO member (execute, EOF, bof) is resolved at run time; a
        ' misspelt member compiles and only fails when that line runs, which then lands in the
        ' Catch.
        Dim cnn As Object = Nothing
        Dim rst As Object = Nothing

        Try

            ' Runs before the connection below is opened. The insert block further down runs only
            ' if the table reads back with no rows after this call.
            Zap("tblPrimaryKeyList", CurrentPath("Archive.src", True), "")

            ' The connection and recordset are created before the open attempt. The Finally can
            ' then close them even when OpenConnection fails or throws.
            cnn = CreateObject("ADODB.Connection", "")
            rst = CreateObject("ADODB.Recordset")


            ' When the open fails, the whole seeding block is skipped without an exception, so
            ' nothing is logged for that case.
            If OpenConnection(cnn, CurrentPath("Archive.src", True)) Then

                ' AndAlso keeps rst.EOF and rst.bof from being read unless the recordset actually
                ' opened. EOF and BOF are both true only for an empty result, so a table holding
                ' even one row gets no inserts. The recordset is only used for this emptiness
                ' test; the inserts go through the connection, not the recordset.
                If OpenRecordSet(rst, "Select * from tblPrimaryKeyList", cnn, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockOptimistic, RecordsetCursorLocation.adUseServer) AndAlso (rst.EOF And rst.bof) Then

                    ' Each insert has no column list, so the twelve values map onto the table's
                    ' columns by position. They are the section name, the category ('Standard',
                    ' 'Server' or 'Built-in'), and ten key-column slots filled from the left, with
                    ' unused slots set to ''. Here 'Host Name' takes slot one and the other nine
                    ' are blank. adExecuteNoRecords tells ADO not to build a recordset for the
                    ' statement. No transaction is opened, so rows written before a failing
                    ' statement stay in the table.
                    cnn.execute("insert into tblPrimaryKeyList values ('Domains-Summary','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Domains-Trust','Standard','Domain Names','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Domains-Shares','Standard','Host Name','Share Name','Path','User Name','Security','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Domains-Applications','Standard','Host Name','Application Name','Version','Path','Installed Date','','','','','')", , adExecuteNoRecords)

                    ' Standard section names take the form 'Group-Sheet', the group and sheet
                    ' joined by a single hyphen. Any code that looks rows up by name has to build
                    ' the same exact string.
                    cnn.execute("insert into tblPrimaryKeyList values ('Network Configuration-IP Configuration','Standard','Host Name','Network Adapter Name','IP Address','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Network Configuration-Login Profiles','Standard','Host Name','Account Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Network Configuration-Network Adapters','Standard','Host Name','Adapter Name','Adapter ID','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Network Configuration-Network Protocols','Standard','Host Name','Protocol Name','','','','','','','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('Operating System & Hot Fixes-Hot Fixes','Standard','Host Name','Hot Fix','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Operating System & Hot Fixes-Operating System Configuration','Standard','Host Name','Operating System','','','','','','','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('Printer Info-Printers','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('Hardware Info-BIOS Info','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Hardware Info-Disk Drives','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Hardware Info-Physical Memory','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Hardware Info-Processors','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Hardware Info-Summary','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('Display Configuration-Monitor Info','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Display Configuration-Video Adapter Info','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('Internet Explorer Configuration-Summary','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('Current Status-Summary','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('Environment Info-Summary','Standard','Host Name','','','','','','','','','')", , adExecuteNoRecords)

                    ' Rows from here through the Events entries use the 'Server' category. Their
                    ' key names differ from the Standard rows (for example 'User Name' instead of
                    ' 'Host Name'), so the same kind of data can carry different keys depending on
                    ' the category.
                    cnn.execute("insert into tblPrimaryKeyList values ('Users and Groups-General','Server','User Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Users and Groups-Group-Members','Server','Group Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Users and Groups-Privileges','Server','User Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Users and Groups-Status','Server','User Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Users and Groups-User-Groups','Server','User Name','','','','','','','','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Shares','Server','Share Name','Path','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Current Sessions','Server','Client','User','','','','','','','','')", , adExecuteNoRecords)
                    ' The third and fourth key slots hold the literal values 'c' and 'd'. They are
                    ' stored exactly as written, like every other value in these statements.
                    cnn.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Disks','Server','Drive','Capacity(MB)','c','d','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Open Files','Server','Share Name','Folder or File Path','Folder or File Name','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Others','Server','Resource Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Printers','Server','Printer Name','Share Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Replication','Server','Path','Extent','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Scheduled Tasks','Server','Task Name','','','','','','','','','')", , adExecuteNoRecords)

                    ' Each Policies row stores the literals 'a', 'b', 'c' and 'd' in its first
                    ' four key slots and leaves the remaining six blank.
                    cnn.execute("insert into tblPrimaryKeyList values ('Policies-Account Lockout','Server','a','b','c','d','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Policies-Audit','Server','a','b','c','d','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Policies-IP Security','Server','a','b','c','d','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Policies-Password','Server','a','b','c','d','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Policies-Security Options','Server','a','b','c','d','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Policies-User Rights Assignment','Server','a','b','c','d','','','','','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('Services-Control','Server','Display Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Services-Dependency','Server','Display Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Services-General','Server','Display Name','','','','','','','','','')", , adExecuteNoRecords)

                    ' ' Computer Name' is stored with its leading space, so a comparison against
                    ' this key must include that space to match.
                    cnn.execute("insert into tblPrimaryKeyList values ('Events-Application','Server','Event Date','Event Time',' Computer Name','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Events-Security','Server','Event Date','Event Time',' Computer Name','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Events-System','Server','Event Date','Event Time',' Computer Name','','','','','','','')", , adExecuteNoRecords)

                    ' Built-in rows use a full descriptive sentence as the section name. This row
                    ' fills seven of the ten key slots, and the row two lines down fills eight,
                    ' the most any row here uses. A definition that needs more than ten keys would
                    ' not fit the twelve-value layout.
                    cnn.execute("insert into tblPrimaryKeyList values ('List of permissions for specific users and groups on folders','Built-in','Folder Path','Sub-Folders','Owner','User Name','Security','Inherited','Apply To','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of permissions for folders','Built-in','Folder Path','Sub-Folders','Owner','User Name','Security','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of all permissions for folders (Inherited & Explicit)','Built-in','Folder Path','Sub-Folders','Owner','User Name','Security','Inherited','Apply To','Type(Inherited & Explicit)','','')", , adExecuteNoRecords)

                    ' The two file rows list eight keys each, three more than the folder rows,
                    ' because the path, name and type of the item are all part of the key.
                    cnn.execute("insert into tblPrimaryKeyList values ('List of permissions for specific users and groups on files','Built-in','Folder or File Path','Folder or File Name','Folder or File Type','Owner','User Name','Security','Inherited','Apply To','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of permissions for files','Built-in','Folder or File Path','Folder or File Name','Folder or File Type','Owner','User Name','Security','Inherited','Apply To','','')", , adExecuteNoRecords)

                    cnn.execute("insert into tblPrimaryKeyList values ('List of effective permissions for users and groups on folders','Built-in','Folder Path','Sub-Folders','Owner','User/Group Name','Type (Inherited & Explicit)','Effective Permissions','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of effective permissions for users and groups on files','Built-in','Folder or File Path','Folder or File Name','Folder or File Type','Owner','User/Group Name','Type (Inherited & Explicit)','Effective Permissions','','','')", , adExecuteNoRecords)

                    ' These two section names differ from the two rows above only by the words
                    ' 'specific users and groups'. The key lists are identical, so each pair stays
                    ' distinct only through the exact name string.
                    cnn.execute("Insert into tblPrimaryKeyList values ('List of effective permissions for specific users and groups on folders','Built-in','Folder Path','Sub-Folders','Owner','User/Group Name','Type (Inherited & Explicit)','Effective Permissions','','','','')", , adExecuteNoRecords)
                    cnn.execute("Insert into tblPrimaryKeyList values ('List of effective permissions for specific users and groups on files','Built-in','Folder or File Path','Folder or File Name','Folder or File Type','Owner','User/Group Name','Type (Inherited & Explicit)','Effective Permissions','','','')", , adExecuteNoRecords)

                    ' Every value is a quoted SQL literal built into the statement text. A new
                    ' name or key containing an apostrophe must have it doubled, or the statement
                    ' fails and control goes to the Catch, leaving only the rows inserted before
                    ' it.
                    cnn.execute("insert into tblPrimaryKeyList values ('List of trusted and trusting domains','Built-in','Domain Name','','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of machines with their OS and service pack','Built-in','Server Name','Domain Name','','','','','','','','')", , adExecuteNoRecords)
                    ' 'Domain ' is stored with a trailing space, unlike the 'Domain' key used two
                    ' rows below, so the two do not compare equal.
                    cnn.execute("insert into tblPrimaryKeyList values ('List of Domain Controllers','Built-in','Domain ','DC Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of Windows Servers','Built-in','Server Name','Domain Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of Application Servers (IIS, Exchange Server, SQL Server etc.)','Built-in','Domain','Server Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of machines that run TCPIP services (FTP, telnet etc.)','Built-in','Domain','Server Name','c','d','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of machines that have auditing enabled (or disabled)','Built-in','Domain','Server Name','c','d','','','','','','')", , adExecuteNoRecords)

                    ' From here on, Built-in rows take 'Domain or Server' as their first key. The
                    ' account or object name follows in slot two.
                    cnn.execute("insert into tblPrimaryKeyList values ('List of Users and Groups','Built-in','Domain or Server','Account Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of User accounts','Built-in','Domain or Server','User Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of Local and Global groups','Built-in','Domain or Server','Account Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of disabled user accounts','Built-in','Domain or Server','User Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of locked-out user accounts','Built-in','Domain or Server','User Name','','','','','','','','')", , adExecuteNoRecords)
                    ' The section name is stored exactly as written, including its unclosed
                    ' parenthesis. A lookup has to use that same text to find this row.
                    cnn.execute("insert into tblPrimaryKeyList values ('Password settings of all user accounts (Password never expires etc.','Built-in','Domain or Server','User Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Members of Local Administrators group','Built-in','Domain or Server','Member Name','Group Name','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Log on rights assigned for all accounts (Log on locally etc.)','Built-in','Domain or Server','Account Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('Privileges assigned for all accounts','Built-in','Domain or Server','Account Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of currently logged on users','Built-in','Domain or Server','User Name','','','','','','','','')", , adExecuteNoRecords)

                    ' 'List of Shares with permissions' extends the key of 'List of Shares' with
                    ' Path, User Name and Security. This matches the key shape of the
                    ' 'Domains-Shares' Standard row, apart from its first key.
                    cnn.execute("insert into tblPrimaryKeyList values ('List of Shares','Built-in','Domain or Server','Share Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of Shares with permissions','Built-in','Domain or Server','Share Name','Path','User Name','Security','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of printers','Built-in','Domain or Server','Printer Name','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of machines with their logical drives and their size','Built-in','Domain or Server','Drive','','','','','','','','')", , adExecuteNoRecords)
                    cnn.execute("insert into tblPrimaryKeyList values ('List of scheduled tasks','Built-in','Domain or Server','Task Name','','','','','','','','')", , adExecuteNoRecords)
                    ' This is the last insert. It also repeats the key columns of
                    ' 'Domains-Applications' after its first slot.
                    cnn.execute("insert into tblPrimaryKeyList values ('List of applications installed in a machine','Built-in','Domain or Server','Application Name','Version','Path','Installed Date','','','','','')", , adExecuteNoRecords)

                End If
                ' Sits inside the connection check but outside the emptiness check, so it runs
                ' whether or not any rows were inserted.
                CloseRecordset(rst, True)

            End If

            ' This is called even when OpenConnection returned False. When any step above throws,
            ' control goes straight to the Catch, and neither this call nor CloseRecordset runs
            ' here; the Finally closes both instead.
            CloseConnection(cnn)

        Catch ex As Exception
            ' Inside a Catch, VB's Err object reflects the caught exception, so Err.Number and
            ' Err.Description describe the same failure as ex. The error goes no further than this
            ' log call, and the method returns normally.
            WriteToLog(Err.Number, Err.Description, "DataHandler", "UpdateNewPrimaryKeys")
        Finally
            ' Both helpers accept Nothing and already-closed objects, and clear the references.
            CloseRecordset(rst, True)
            ' Called after CloseRecordset, so the recordset opened on this connection is closed
            ' before the connection itself.
            CloseConnection(cnn)
        End Try

    End Sub

End Class
