' Copies the rows of ParentForm.grd1 into an export file whose path is built from Gstr_ExportPath,
' GStr_FileName and Gstr_ExportFormat. One method writes them into a table of an Access database
' through late-bound ADO; the other appends them to a file as an HTML table. Both treat grid row 0
' as the header, rows from 1 on as data, and skip column 0. When IsGrid is False, at most ten data
' rows are written. Both run under On Error Resume Next, so they detect failures by checking Err
' after each risky step.
Imports System
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.DateTime
Imports ARKWECommon
Imports IxtaVik.clsExcel
Partial Public Class DataHandler
#Region " Declaration "
#End Region
#Region " Build Report "
    ''' <summary>
    ''' Returns True only when it reaches the end; an early exit on a failed open leaves the default
    ''' False.
    ''' </summary>
    Private Function ExportToMdb(ByVal IsGrid As Boolean) As Boolean
        On Error Resume Next

        Dim mRow As Integer
        Dim mCol As Short
        Dim ErrFound As Boolean
        Dim str_Hostdomain As String
        Dim Str_Hostdomainvalue As String
        Dim str_SQL As String
        Dim rs1 As Object 'ADODB.Recordset
        Dim cn As Object 'ADODB.Connection
        Dim prow As Integer
        str_Hostdomain = ""
        Str_Hostdomainvalue = ""
        ErrFound = False

        Dim Mdb_Path As String = Gstr_ExportPath + "\" + GStr_FileName + "." + Gstr_ExportFormat
        cn = CreateObject("ADODB.Connection")
        rs1 = CreateObject("ADODB.Recordset")
        Err.Clear()
        ' Err was cleared just before this call, so a nonzero Err.Number here can only come from
        ' opening the database.
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Mdb_Path)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        Else

        End If

        ' Builds the table name. For example, GStr_Resource "SystemInfos" with GStr_Tab "Tab-Disk"
        ' gives "System Info-Disk", and the query then targets [tblSystem Info-Disk].
        Dim MeWhat As String = ""
        If GStr_Resource = "Registrys" Then
            MeWhat = "Registry-"
            If Len(GStr_Domain) <> 0 Then
                MeWhat = MeWhat + GStr_Domain
            Else
                MeWhat = MeWhat + GStr_Host
            End If
        ElseIf GStr_Resource = "SystemInfos" Then
            MeWhat = "System Info" + "-" + Mid$(GStr_Tab, InStr(GStr_Tab, "-") + 1)
        ElseIf GStr_Resource = "NetworkConfigurations" Then
            MeWhat = "Network Configuration" + "-" + Mid$(GStr_Tab, InStr(GStr_Tab, "-") + 1)
        Else
            MeWhat = GStr_Tab
        End If
        If GStr_Resource = "Reports" Then
            ' For Reports the tab text is cut before the "(" and the character before it. For
            ' example, "Users (5)" has "(" at position 7, so Mid$ keeps 5 characters: "Users".
            If InStr(GStr_Tab, "(") <> 0 Then
                MeWhat = Mid$(GStr_Tab, 1, InStr(GStr_Tab, "(") - 2)
            End If
        End If
        str_SQL = "Select * from [tbl" + MeWhat + "]"
        rs1.Open(str_SQL, cn, Utilities.DatabaseHelpers.RecordsetCursorType.adOpenForwardOnly, Utilities.DatabaseHelpers.RecordsetLockType.adLockOptimistic)
        If Err.Number <> 0 Then
            MsgBox(Err.Description)
            Exit Function
        Else
        End If
        ' Reports and Registrys tables get no host or domain field. For the others, a non-empty
        ' domain takes precedence over the host.
        If GStr_Resource <> "Reports" And GStr_Resource <> "Registrys" Then
            str_Hostdomain = IIf(Len(GStr_Domain) <> 0, "Domain Name", "Host Name")
            Str_Hostdomainvalue = IIf(Len(GStr_Domain) <> 0, GStr_Domain, GStr_Host)
        End If
        ' With IsGrid, every data row is exported; otherwise the count is capped at ten. A grid of
        ' 25 rows gives 24 or 10. A grid holding only its header gives 0, so the loop does not
        ' run.
        prow = IIf(IsGrid, ParentForm.grd1.Rows - 1, IIf(ParentForm.grd1.Rows - 1 < 10, ParentForm.grd1.Rows - 1, 10))
        For mRow = 1 To prow
            ErrFound = False
            rs1.AddNew()

            For mCol = 1 To ParentForm.grd1.Cols - 1
                If GStr_Resource <> "Reports" And GStr_Resource <> "Registrys" Then
                    ' The same value is assigned on every column pass of the row.
                    rs1(str_Hostdomain) = Str_Hostdomainvalue

                End If
                ' Fields are matched by the header text in row 0. A header with no matching field
                ' raises an error, which the check below catches.
                rs1(ParentForm.grd1.Get_TextMatrix(0, mCol)) = ParentForm.grd1.Get_TextMatrix(mRow, mCol)

                If Err.Number <> 0 Then
                    Call mGlob.WriteToLog(Err.Number, Err.Description, "DataHandler", GStr_Tab + "- ExportAsMDB")
                    ErrFound = True
                    Err.Clear()
                Else
                End If
            Next mCol
            ' If any field of the row failed, the whole row is cancelled rather than saved in
            ' part. Each failure has already been logged. A row that the table refuses on Update
            ' is logged and cancelled the same way, so the next row starts clean.
            If ErrFound = False Then
                rs1.Update()
                If Err.Number <> 0 Then
                    Call mGlob.WriteToLog(Err.Number, Err.Description, "DataHandler", GStr_Tab + "- ExportAsMDB")
                    rs1.CancelUpdate()
                    Err.Clear()
                End If
            Else
                rs1.CancelUpdate()
            End If
        Next mRow

        rs1.Close()
        cn.Close()
        rs1 = Nothing
        cn = Nothing
        ExportToMdb = True
    End Function


    ''' <summary>
    ''' Opens in Append mode, so anything already in the file is kept and this table is added after
    ''' it. Returns False only when the file cannot be opened.
    ''' </summary>
    Private Function ExportAsHtml(ByVal IsGrid As Boolean) As Boolean


        On Error Resume Next
        Dim mRow As Integer
        Dim mCol As Short
        Dim Maxi As Short()
        Dim Str_CellText As String
        Dim Str_Path As String 'Report File Name
        Dim file_Ref As Short 'To get the free file number
        ReDim Maxi(ParentForm.grd1.Cols - 1)
        ExportAsHtml = False

        file_Ref = FreeFile()
        Str_Path = Gstr_ExportPath + "\" + GStr_FileName + "." + Gstr_ExportFormat
        Err.Clear()
        FileOpen(file_Ref, Str_Path, OpenMode.Append)
        If Err.Number <> 0 Then
            Exit Function
        Else
        End If
        If GStr_Resource <> "Reports" Then
            ' Writes a bold heading with the domain, or the host when the domain is empty.
            PrintLine(file_Ref, "       <b>" & IIf(Len(GStr_Domain) <> 0, GStr_Domain, GStr_Host) & "</b><br>")
        End If
        ' A grid with one row holds only its header, so the message is written in place of the
        ' table.
        If ParentForm.grd1.Rows = 1 Then
            PrintLine(file_Ref, "     <Font Color='Red'>" & _
              "Report collection was either canceled/no data is available" & _
              "</Font><br><br>")
        Else
            PrintLine(file_Ref, "       <Table border=1 cellspacing=1 Style='Margin-Top:5;Border-Collapse:Collapse'>")
            PrintLine(file_Ref, "       <Tr>")
            For mCol = 1 To ParentForm.grd1.Cols - 1
                PrintLine(file_Ref, "       <Td align=center style='background-color:#d4d0c8;border-style:outset;'>" & ParentForm.grd1.Get_TextMatrix(0, mCol) & "</Td>")
            Next mCol
            PrintLine(file_Ref, "       </Tr>")

            ' Uses the same row limit as ExportToMdb: all rows with IsGrid, otherwise at most ten.
            For mRow = 1 To IIf(IsGrid, ParentForm.grd1.Rows - 1, IIf(ParentForm.grd1.Rows - 1 < 10, ParentForm.grd1.Rows - 1, 10))

                PrintLine(file_Ref, "       <Tr>")

                For mCol = 1 To ParentForm.grd1.Cols - 1
                    ' Only < and > are escaped, so cell text cannot open tags in the page.
                    Str_CellText = Replace(Replace(CStr(ParentForm.grd1.Get_TextMatrix(mRow, mCol)), "<", "&lt;"), ">", "&gt;")
                    If Str_CellText = "" Then
                        ' An empty cell gets &nbsp; so it still renders.
                        Str_CellText = "&nbsp;"
                    End If
                    PrintLine(file_Ref, "       <Td style='background-color:White;'>" & Str_CellText & "</Td>")
                Next mCol

                PrintLine(file_Ref, "       </Tr>")
            Next mRow
            PrintLine(file_Ref, "       </Table>")
            PrintLine(file_Ref, "<br>")
        End If
        FileClose(file_Ref)
        ExportAsHtml = True
    End Function
#End Region

End Class
