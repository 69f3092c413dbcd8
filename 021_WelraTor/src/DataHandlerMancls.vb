' Writes the rows of ParentForm.grd1 to an XML or CSV file, and offers helpers for grid runs,
' collection keys, Jet tables, OS lookup and copying settings. Both exports append to the file at
' Gstr_ExportPath\GStr_FileName.Gstr_ExportFormat. They treat grid row 0 as the header and read
' GStr_Resource, GStr_Host and GStr_Domain to decide how to wrap or prefix the output.
' CollectionKey maps GStr_Resource and GStr_Tab to a key, and Copy moves these shared fields
' between handlers so a second instance sees the same grid and target.
Option Explicit On

Imports SELLETO.SELLETOCom.Utils.ETLMode
Imports SELLETO
Imports Utilities

Partial Public Class DataHandler

    Public IsDC As Boolean = False

    ''' <summary>
    ''' When e is True every data row is written; otherwise at most the first 10 are. Returns False
    ''' only if the file cannot be opened.
    ''' </summary>
    Private Function ExportXmlReport(ByVal e As Boolean) As Boolean
        ' Only the FileOpen error is checked; later write errors are skipped silently and the
        ' function still returns True.
        On Error Resume Next
        Dim iRow As Integer, iGCol As Short, lFPtr As Short
        Dim arrGrid(ParentForm.grd1.Cols - 1) As Short
        Dim lCnt As Integer

        ExportXmlReport = False

        lFPtr = FreeFile()
        Err.Clear()
        ' Append mode means repeated exports to the same name accumulate in one file rather than
        ' overwrite it.
        FileOpen(lFPtr, Gstr_ExportPath & "\" & GStr_FileName & "." & Gstr_ExportFormat, OpenMode.Append)

        If Err.Number <> 0 Then Exit Function
        '------------------------------------------------------
        '   Write the file
        '------------------------------------------------------
        If GStr_Resource <> "Reports" Then
            ' The wrapping element is named after the domain, or after the host when the domain is
            ' empty; Reports output has no wrapper.
            PrintLine(lFPtr, "<" & IIf(Len(GStr_Domain) = 0, GStr_Host, GStr_Domain) & ">")
        End If
        ' A single row means only the header exists, so a message line replaces the data.
        If ParentForm.grd1.Rows = 1 Then
            PrintLine(lFPtr, "Report collection was either canceled/no data is available.")
        Else
            ' With 25 grid rows and e False, 24 data rows cap to 10; with 5 rows all 4 are
            ' written.
            lCnt = IIf(e, ParentForm.grd1.Rows - 1, IIf(ParentForm.grd1.Rows - 1 < 10, ParentForm.grd1.Rows - 1, 10))
            For iRow = 1 To lCnt
                PrintLine(lFPtr, "   <Properties>")
                ' Column 0 is skipped, and each property takes its Name from the header text in
                ' row 0.
                For iGCol = 1 To ParentForm.grd1.Cols - 1
                    Print(lFPtr, "       <Property Name=" & DatabaseHelpers.Quotes(ParentForm.grd1.Get_TextMatrix(0, iGCol)) & ">")
                    ' The ampersand is escaped first, so the & in the later &lt; and &gt; entities
                    ' is not escaped again.
                    PrintLine(lFPtr, Replace(Replace(Replace(ParentForm.grd1.Get_TextMatrix(iRow, iGCol), "&", "&amp;"), "<", "&lt;"), ">", "&gt;") & "</Property>")
                Next
                PrintLine(lFPtr, "   </Properties>")
            Next
        End If
        If GStr_Resource <> "Reports" Then
            PrintLine(lFPtr, "</" & IIf(Len(GStr_Domain) = 0, GStr_Host, GStr_Domain) & ">")
        End If
        FileClose(lFPtr)
        ExportXmlReport = True
    End Function

    ''' <summary>
    ''' Writes one quoted, comma-terminated line per data row with no header line, using the same
    ''' 10-row cap as the XML export when e is False. Returns False only if the file cannot be
    ''' opened.
    ''' </summary>
    Private Function ExportCsvReport(ByVal e As Boolean) As Boolean
        On Error Resume Next
        Dim iRow As Integer, iGCol As Short, lFPtr As Short, lCnt As Integer

        Dim GStr_Text1 As String, GStr_Str As String, strHost As String = ""

        ExportCsvReport = False
        GStr_Text1 = Gstr_ExportPath & "\" & GStr_FileName & "." & Gstr_ExportFormat
        lFPtr = FreeFile()
        Err.Clear()
        FileOpen(lFPtr, GStr_Text1, OpenMode.Append)
        If Err.Number <> 0 Then Exit Function

        ' With only the header row, the file is still opened and closed, so it is created empty
        ' and True is returned.
        If ParentForm.grd1.Rows <> 1 Then

            If GStr_Resource <> "Reports" And GStr_Resource <> "Registrys" Then
                strHost = IIf(Len(GStr_Domain) = 0, GStr_Host, GStr_Domain)
            End If
            lCnt = IIf(e, ParentForm.grd1.Rows - 1, IIf(ParentForm.grd1.Rows - 1 < 10, ParentForm.grd1.Rows - 1, 10))
            For iRow = 1 To lCnt
                For iGCol = 0 To ParentForm.grd1.Cols - 1
                    ' Column 0 is replaced by the host or domain, or is dropped entirely for
                    ' Reports and Registrys.
                    If iGCol = 0 Then
                        If GStr_Resource <> "Reports" And GStr_Resource <> "Registrys" Then
                            GStr_Str = strHost
                            Print(lFPtr, DatabaseHelpers.DoubleQuotes(Replace(GStr_Str, ",", ";")) & ",")
                        End If
                    Else
                        ' Line breaks become spaces so each record stays on one line; commas
                        ' become semicolons before quoting.
                        GStr_Str = Replace(ParentForm.grd1.Get_TextMatrix(iRow, iGCol), vbCrLf, " ")
                        Print(lFPtr, DatabaseHelpers.DoubleQuotes(Replace(GStr_Str, ",", ";")) & ",")
                    End If
                Next
                PrintLine(lFPtr, "")
            Next

        End If
        FileClose(lFPtr)
        ExportCsvReport = True
    End Function

    ''' <summary>
    ''' Counts consecutive rows from iRow whose text in column iCol equals that row's text. For
    ''' column values A, A, B starting at the A, the result is 2. The result is at least 1 while
    ''' iRow is a valid row.
    ''' </summary>
    Private Function CountMatchingRows(ByVal objGrid As Object, ByVal iCol As Short, ByRef iRow As Integer) As Integer
        Dim lRow As Integer, GStr_Str1 As String, iCotr As Integer


        GStr_Str1 = objGrid.Get_TextMatrix(iRow, iCol)

        For lRow = iRow To objGrid.Rows - 1
            If objGrid.Get_TextMatrix(lRow, iCol) <> GStr_Str1 Then Exit For
            iCotr += 1
        Next
        CountMatchingRows = iCotr
    End Function

    Private Sub ResetInteractive()
        GStr_Interactive = "Y"
    End Sub

    Public Sub New()
        MyBase.New()
        ResetInteractive()
    End Sub

    ''' <summary>
    ''' Services and Applications map directly, and Applications also rewrites GStr_Tab as a side
    ''' effect. Other tabs use a fixed table or the text after the first hyphen. For example,
    ''' "SystemInfos-Drivers" gives "Drivers", and a tab with no hyphen comes back whole because
    ''' InStr returns 0.
    ''' </summary>
    Public Function CollectionKey() As String
        Select Case GStr_Resource
            Case "Services"
                CollectionKey = "Services"
                GoTo Exit_For
            Case "Applications"
                GStr_Tab = "Applications-Installed" 'This is to hack the Category type value
                CollectionKey = "Applications"
                GoTo Exit_For
            Case Else
                Select Case GStr_Tab
                    Case "Users-General", "Users-Status", "Users-Logon"
                        CollectionKey = "General"
                    Case "Users-User-Groups"
                        CollectionKey = "User-Groups"
                    Case "Users-Group-Members"
                        CollectionKey = "Group-Members"
                    Case "Resources-Shares", "Resources-Disks", "Resources-Others"
                        CollectionKey = "Resources"
                    Case "SystemInfos-Components-Audio Codecs", "SystemInfos-Components-Video Codecs"
                        CollectionKey = "Components-Codecs"
                    Case Else
                        CollectionKey = Mid(GStr_Tab, InStr(GStr_Tab, "-") + 1)
                End Select
                GoTo Exit_For
        End Select
Exit_For:
    End Function

    ''' <summary>
    ''' No error trap here, so if any Create Table fails, for example because the table exists, the
    ''' remaining statements are skipped and the error reaches the caller.
    ''' </summary>
    Public Sub MakeDefaultTables(ByRef AObj_Cn As Object)
        AObj_Cn.execute("Create Table [tblError]  (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)", , adExecuteNoRecords)
        AObj_Cn.execute("Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2),[ReportDate] Text(100))", , adExecuteNoRecords)
        AObj_Cn.execute("Create Table [tblComparison] (Category Text(255), Property Text(255), Value1 Memo, Value2 Memo, Value3 Memo, Value4 Memo, Value5 Memo, Value6 Memo, Sno Integer)", , adExecuteNoRecords)
    End Sub

    ''' <summary>
    ''' Late-bound COM call; the component logs its errors to a file under GStr_Path.
    ''' </summary>
    Public Function GetOs(ByVal Astr_ServerName As String) As String
        Dim pGl_ObjARKInfo As Object
        pGl_ObjARKInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
        pGl_ObjARKInfo.ErrorLogFileName = GStr_Path & "SELLETOErrorLog.Log"
        GetOs = pGl_ObjARKInfo.GetOs(Astr_ServerName)
        pGl_ObjARKInfo = Nothing
    End Function

    ''' <summary>
    ''' ParentForm and GGrid are object references, so both handlers then work on the same form and
    ''' grid.
    ''' </summary>
    Public Sub Copy(ByRef SrcObj As DataHandler)
        Me.ParentForm = SrcObj.ParentForm
        Me.GGrid = SrcObj.GGrid
        Me.GStr_Domain = SrcObj.GStr_Domain
        Me.GStr_Host = SrcObj.GStr_Host
        Me.GStr_Interactive = SrcObj.GStr_Interactive
        Me.GStr_Resource = SrcObj.GStr_Resource
        Me.GStr_Tab = SrcObj.GStr_Tab
        Me.GStr_Path = SrcObj.GStr_Path
    End Sub

    ''' <summary>
    ''' AStr_Hostname is used as the Jet database file path; an empty value returns False without
    ''' opening a connection. Only entries of type TABLE are compared, and the loop keeps scanning
    ''' after a match.
    ''' </summary>
    Private Function TableExists(ByVal AStr_Hostname As String, ByRef AStr_Rptname As String) As Boolean
        Dim xCatalog As Object, xTable As Object, xCon As Object
        TableExists = False
        If Len(AStr_Hostname) Then
            xCatalog = CreateObject("ADOX.Catalog")
            xTable = CreateObject("ADOX.Table")
            xCon = CreateObject("ADODB.Connection")
            xCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_Hostname)
            xCatalog.ActiveConnection = xCon
            For Each xTable In xCatalog.Tables
                If xTable.Type = "TABLE" Then
                    If xTable.Name = AStr_Rptname Then
                        TableExists = True
                    End If
                End If
            Next
            xCatalog = Nothing
            xTable = Nothing
            DatabaseHelpers.CloseConnection(xCon)
            xCon = Nothing
        End If
    End Function
End Class
