Imports Utilities

Partial Public Class DataHandler

    '*********************************************************************************************
    '* To open report file for write based on export file format
    '*********************************************************************************************
Function OpenExport() As Boolean

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Job    : To open the export file
    ''Inputs : NA
    ''Output : NA
    ''Notes  : NA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Dim MStrExportFile As String

    'Prepare file full path
    MStrExportFile = Gstr_ExportPath & "\" & GStr_FileName & "." & Gstr_ExportFormat

    ExportMessage = ""

    'Export file based on file type
    Select Case Gstr_ExportFormat
        ' An unmatched format falls through the Select, and the function returns its default
        ' value, False.
        Case "CSV"                    'CSV
            OpenExport = ExportToCsv()
        Case "HTML"                   'HTML
            OpenExport = ExportToHtml()
        Case "MDB"                'MDB
            OpenExport = ExportToMdb()
        Case "XML"                    'XML
            OpenExport = ExportToXml()
    End Select


End Function

    '*********************************************************************************************
    '* To close report file based on export file format
    '*********************************************************************************************
Function CloseExport() As Boolean

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Job    : To close the export file
    ''Inputs : NA
    ''Output : NA
    ''Notes  : NA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Dim MstrExportFile As String
    Dim MintFileNbr As Short 'file handler

    On Error GoTo L0

    'Prepare file full path
    MstrExportFile = Gstr_ExportPath & "\" & GStr_FileName & "." & Gstr_ExportFormat

    'Export based on export format
    Select Case Gstr_ExportFormat
        Case "HTML"   'HTML
            MintFileNbr = FreeFile  'Set file nbr
            FileOpen(MintFileNbr, MstrExportFile, OpenMode.Append) 'Open the file for append
            If DataCollected Then
                PrintLine(MintFileNbr, "   <br><br><font <font style='width:98%;background-color:#ffeee0;text-align:center'>End of report</font>") 'Print data
            Else
                PrintLine(MintFileNbr, "   <br/><br/><Font Color='Red'>Error in collecting data for all selected items.</Font>") 'Print data
            End If
            PrintLine(MintFileNbr, "   </BODY>")
            PrintLine(MintFileNbr, "</HTML>")
            FileClose(MintFileNbr) 'Close opened file
        Case "XML"   'XML
            MintFileNbr = FreeFile  'Set file nbr
            FileOpen(MintFileNbr, MstrExportFile, OpenMode.Append) 'Open the file for append
            ' On failure the error text is written as bare text inside the root element, just
            ' before the end tag.
            If Not DataCollected Then
                PrintLine(MintFileNbr, "Error in collecting data for all selected items.") 'Print data
            End If
            PrintLine(MintFileNbr, "</ARKWE>")  'Add end tag
            FileClose(MintFileNbr) 'Close opened file
        Case "CSV"   'CSV
            MintFileNbr = FreeFile  'Set file nbr
            FileOpen(MintFileNbr, MstrExportFile, OpenMode.Append) 'Open the file for append
            If Not DataCollected Then
                PrintLine(MintFileNbr, "Error in collecting data for all selected items.") 'Print data
            End If
            FileClose(MintFileNbr) 'Close opened file

    End Select

    CloseExport = True
    ' DataCollected is reset only after a successful close. Export only ever sets it to True, so
    ' this reset keeps one run's state from reaching the next.
    DataCollected = False
    Exit Function
L0:
    CloseExport = False
    Exit Function

End Function


Private Function ExportToMdb() As Boolean

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Job    : To create the Access MDB file
    ''Inputs : NA
    ''Output : NA
    ''Notes  : NA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    On Error GoTo L1

    Dim MblnSts As Boolean
    Dim MStrSQL As String
    Dim MintCntr As Short
    Dim Obj_MDBConnect As Object = Nothing
    Dim MStrAccessFile As String
    Dim MStrTblNme As String

    ExportToMdb = True

    'Prepare file full path
    MStrAccessFile = Gstr_ExportPath & "\" & GStr_FileName & "." & Gstr_ExportFormat

    ' If the target file already exists, even as hidden, read-only or system, the export fails
    ' here rather than overwriting or adding a table to it.
    If Len(Dir(MStrAccessFile, FileAttribute.Hidden Or FileAttribute.ReadOnly Or FileAttribute.System)) Then
        ExportToMdb = False
        Exit Function
    End If


    MblnSts = DatabaseHelpers.CreateMDB(MStrAccessFile)
    If MblnSts = False Then
        ExportToMdb = False
        Exit Function
    End If

    ' The table is built only if the file now exists, so a create call that reported success
    ' without writing a file adds no table.
    If Len(Dir(MStrAccessFile, FileAttribute.Hidden Or FileAttribute.ReadOnly Or FileAttribute.System)) Then
        Select Case GStr_Resource
            Case "Registrys"
                MStrTblNme = "Registry-"
                If Len(GStr_Domain) Then
                    MStrTblNme = MStrTblNme & GStr_Domain
                Else
                    MStrTblNme = MStrTblNme & GStr_Host
                End If
            Case "SystemInfos"
                ' The text after the first "-" in the tab name is used, so "Host-Server1" gives
                ' "System Info-Server1". With no "-", InStr gives 0 and the whole tab name is
                ' kept.
                MStrTblNme = "System Info-" & Mid$(GStr_Tab, InStr(GStr_Tab, "-") + 1)
            Case "NetworkConfigurations"
                MStrTblNme = "Network Configuration-" & Mid$(GStr_Tab, InStr(GStr_Tab, "-") + 1)
            Case Else
                MStrTblNme = GStr_Tab
        End Select
        If (GStr_Resource = "Reports") Then
            If InStr(GStr_Tab, "(") Then
                ' This cuts at "(" minus 2 to drop the space before it as well, so "Disk Usage
                ' (All)" gives "Disk Usage" (11 characters up to the space, 10 kept).
                MStrTblNme = Mid$(GStr_Tab, 1, InStr(GStr_Tab, "(") - 2)
            End If
        End If

        MStrSQL = "Create Table [" + "tbl" + MStrTblNme + "] ("
        ' Only the table part of the statement exists at this point, so dots are removed from the
        ' table name and column names keep theirs.
        MStrSQL = Replace(MStrSQL, ".", "")

        If GStr_Resource <> "Reports" And GStr_Resource <> "Registrys" Then
            ' The extra host or domain column is added for the same resources as in the CSV
            ' header, so both formats keep the same layout.
            MStrSQL = MStrSQL & "[" & IIf(Len(GStr_Domain) <> 0, "Domain Name", "Host Name") & "]"
            MStrSQL = MStrSQL & " TEXT(" & 255 & "), "

        End If
        For MintCntr = 1 To ParentForm.grd1.Cols - 1
            ' Columns with a blank header are left out of the table, but the CSV header still
            ' writes them as empty fields.
            If Not DatabaseHelpers.ISEmpty(Trim(ParentForm.grd1.get_TextMatrix(0, MintCntr))) Then
                MStrSQL = MStrSQL & "[" & ParentForm.grd1.get_TextMatrix(0, MintCntr) & "]"
                MStrSQL = MStrSQL & " TEXT(" & 255 & "), "
            End If
        Next
        ' This drops the trailing ", " after the last column and closes the column list.
        MStrSQL = Left(MStrSQL, Len(MStrSQL) - 2) + ")"

        Obj_MDBConnect = CreateObject("ADODB.Connection")
        Obj_MDBConnect.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & MStrAccessFile)

        If Obj_MDBConnect.State Then
            Obj_MDBConnect.execute(MStrSQL, , adExecuteNoRecords)
        End If
    End If
L0:
    ' Both success and, through Resume L0, failure pass through here, so the connection is closed
    ' on both paths.
    DatabaseHelpers.CloseConnection(Obj_MDBConnect)
    Exit Function
L1:
    ExportToMdb = False
    Resume L0
End Function

Private Function ExportToCsv() As Boolean

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Job    : To Export grid values to CSV FILE
    ''Inputs : NA
    ''Output : NA
    ''Notes  : NA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Dim MintFilenbr As Short 'file handler
    Dim Mintcntr As Short 'column counter
    Dim MStrExportFile As String
    On Error GoTo L0

    ExportToCsv = True
    'file number
    MintFilenbr = FreeFile()

    'Prepare file full path
    MStrExportFile = Gstr_ExportPath & "\" & GStr_FileName & "." & Gstr_ExportFormat
    ' An existing file is left as it is and still counts as success, so no second header is
    ' written into it.
    If Len(Dir(MStrExportFile, FileAttribute.Hidden Or FileAttribute.ReadOnly Or FileAttribute.System)) = 0 Then
        'create the file if it does not exist
        FileOpen(MintFilenbr, MStrExportFile, OpenMode.Output)

    Else
        'If file already exists return true
        Exit Function
    End If

    ' The header block is the quoted tab title, the product name and the current time, then a
    ' blank line. Every field ends with a comma, so each line has a trailing comma.
    Print(MintFilenbr, DatabaseHelpers.DoubleQuotes(DisplayTab) & ",")

    Print(MintFilenbr, "Admin Report Kit for Windows Enterprise" + Space(1) + "v9.0,")
    PrintLine(MintFilenbr, Now & ",")
    PrintLine(MintFilenbr, "")
    If GStr_Resource <> "Reports" And GStr_Resource <> "Registrys" Then
        '' Host names
        Print(MintFilenbr, IIf(Len(GStr_Domain) <> 0, "Domain Name", "Host Name") & ",")
    End If
    ' Column 0 of the grid is skipped here, the same as in the MDB table.
    For Mintcntr = 1 To ParentForm.grd1.Cols - 1
        Print(MintFilenbr, ParentForm.grd1.Get_TextMatrix(0, Mintcntr) & ",")
    Next
    PrintLine(MintFilenbr, "")
    FileClose(MintFilenbr)
    Exit Function
L0:
    ExportToCsv = False
    Exit Function
End Function

Private Function ExportToHtml() As Boolean

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Job    : To Export grid values to HTML FILE
    ''Inputs : NA
    ''Output : NA
    ''Notes  : NA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Dim MintFileNbr As Short 'file handler
    Dim MStrExportFile As String

    On Error GoTo L0

    ExportToHtml = True

    'file number
    MintFileNbr = FreeFile()

    'Prepare file full path
    MStrExportFile = Gstr_ExportPath & "\" & GStr_FileName & "." & Gstr_ExportFormat
    ' Output mode overwrites any earlier file. BODY and HTML are left open here, and CloseExport
    ' appends the footer and closing tags.
    FileOpen(MintFileNbr, MStrExportFile, OpenMode.Output)

    PrintLine(MintFileNbr, "<HTML>")
    PrintLine(MintFileNbr, "   <HEAD>")
    PrintLine(MintFileNbr, "       <TITLE>Admin Report Kit for Windows Enterprise" + Space(1) + "v9.0</TITLE>")
    PrintLine(MintFileNbr, "   </HEAD>")
    PrintLine(MintFileNbr, "   <BODY>")
    PrintLine(MintFileNbr, "           <Table Width=100%>")
    PrintLine(MintFileNbr, "               <Tr>")
    PrintLine(MintFileNbr, "                   <Td>Admin Report Kit for Windows Enterprise" + Space(1) + "v9.0</Td>")
    PrintLine(MintFileNbr, "                   <Td align=right>" & Now & "</Td>")
    PrintLine(MintFileNbr, "               </Tr>")
    PrintLine(MintFileNbr, "               <Tr>")
    PrintLine(MintFileNbr, "                   <Td colspan=2><Hr Size=1></Td>")
    PrintLine(MintFileNbr, "               </Tr>")
    PrintLine(MintFileNbr, "               <Tr>")
    Print(MintFileNbr, "                   <Td colspan=2 align=center><B>")
    Print(MintFileNbr, DisplayTab & " </B></Td>")
    PrintLine(MintFileNbr, "               </Tr>")
    PrintLine(MintFileNbr, "           </Table>")
    PrintLine(MintFileNbr, "           <HR size=1 width=100% color=red>")

    FileClose(MintFileNbr)
    Exit Function
L0:
    ExportToHtml = False
    Exit Function
End Function

Private Function ExportToXml() As Boolean

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Job    : To Export grid values to XML FILE
    ''Inputs : NA
    ''Output : NA
    ''Notes  : NA
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Dim MintFilenbr As Short 'file handler
    Dim MStrExportFile As String
    Dim MStrDate As String

    On Error GoTo L0

    ExportToXml = True
    'file number
    MintFilenbr = FreeFile()

    'Prepare file full path
    MStrExportFile = Gstr_ExportPath & "\" & GStr_FileName & "." & Gstr_ExportFormat
    ' Output mode overwrites any earlier file. The ARKWE root element is left open, and
    ' CloseExport writes its end tag.
    FileOpen(MintFilenbr, MStrExportFile, OpenMode.Output)

    MStrDate = DisplayTab
    ' The report name goes into an XML attribute, so spaces and backslashes become underscores and
    ' "&" is escaped.
    MStrDate = Replace(MStrDate, " ", "_")
    MStrDate = Replace(MStrDate, "\", "_")
    MStrDate = Replace(MStrDate, "&", "&amp;")

    PrintLine(MintFilenbr, "<?xml version='1.0'?>")
    PrintLine(MintFilenbr, "<ARKWE Version=" & DatabaseHelpers.Quotes("9.0") & " ReportDate=" & DatabaseHelpers.Quotes(Now) + " ReportName=" & DatabaseHelpers.Quotes(MStrDate) & ">")

    FileClose(MintFilenbr)
    Exit Function
L0:
    ExportToXml = False
    Exit Function
End Function


Function Export(ByVal ABlnFullVersion As Boolean) As Boolean

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Job    : To Export the grid objects.
    ''Inputs :
    ''Output :
    ''Notes  :
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    'Mark that the grid holds data
    If ParentForm.grd1.Rows > 1 Then
        ' A grid with only its header row leaves DataCollected unchanged, so the footer reports an
        ' error unless an earlier call set it.
        DataCollected = True
    End If

    'Export file based on file type
    Select Case Gstr_ExportFormat
        Case "CSV"                    'CSV
            Export = ExportCsvReport(ABlnFullVersion)
        Case "MDB"                'MDB
            Export = ExportToMdb(ABlnFullVersion)
        Case "XML"                    'XML
            Export = ExportXmlReport(ABlnFullVersion)
        ' Any format not listed is exported as HTML. OpenExport has no such default and returns
        ' False for an unknown format.
        Case Else
            Export = ExportAsHtml(ABlnFullVersion)
    End Select

End Function

End Class
