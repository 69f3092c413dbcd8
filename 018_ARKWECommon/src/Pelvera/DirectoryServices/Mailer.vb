Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Text
Imports System.Windows.Forms

Namespace Global.Pelvera.DirectoryServices

    ''' <summary>
    ''' Mails a report: runs the report's query (SQL Server, Access through ADODB, or SQLite),
    ''' writes the rows to a file in the export folder (HTML, CSV or XLSX, zipped on request) and
    ''' sends it with System.Net.Mail through the SMTP server of the e-mail settings, given as
    ''' "host" or "host:port". In evaluation mode only the first MaxRecords rows are exported.
    ''' The dialog variants ask for the recipients first and return 0 when the mail was sent,
    ''' 1 when cancelled and 2 when sending failed; the schedule variants return True when sent
    ''' and give the reason of a failure in ErrorMessage.
    ''' </summary>
    Public Class Mailer
        Private ReadOnly m_AppName As String
        Private ReadOnly m_ProductCode As String
        Private ReadOnly m_Version As String
        Private ReadOnly m_ReportTitle As String
        Private ReadOnly m_ExportFolder As String
        Private ReadOnly m_ErrorLogPath As String
        Private ReadOnly m_IsEvaluation As Boolean
        Private ReadOnly m_MaxRecords As Long
        Private ReadOnly m_Headers As New List(Of KeyValuePair(Of String, String))

        Public Property SMTPServerName As String
        Public Property FromAddress As String

        Public Sub New(ByVal AppName As String, ByVal ProductCode As String, ByVal Version As String, ByVal ReportTitle As String,
                       ByVal ExportFolder As String, ByVal ErrorLogPath As String, ByVal IsEvaluation As Boolean, ByVal MaxRecords As Long,
                       ByRef SMTPServerName As String, ByRef FromAddress As String)
            m_AppName = AppName
            m_ProductCode = ProductCode
            m_Version = Version
            m_ReportTitle = ReportTitle
            m_ExportFolder = ExportFolder
            m_ErrorLogPath = ErrorLogPath
            m_IsEvaluation = IsEvaluation
            m_MaxRecords = MaxRecords
            Me.SMTPServerName = SMTPServerName
            Me.FromAddress = FromAddress
        End Sub

        ''' <summary>A "Name: Value" line shown above the report and in the mail.</summary>
        Public Sub AddReportHeader(ByVal Name As String, ByVal Value As String)
            m_Headers.Add(New KeyValuePair(Of String, String)(Name, Value))
        End Sub

        ''' <summary>One query returning the rows of all the given queries.</summary>
        Public Function MakeQueryForMultiple(ByVal Queries As IEnumerable(Of String)) As String
            Return String.Join(" UNION ALL ", Queries)
        End Function

#Region "Dialog mode"
        Public Function ShowEmailDialog(ByVal Query As String, ByVal AuthenticationMode As Object, ByVal DBName As String, ByVal SQLServerName As String,
                                        ByVal SQLUserName As String, ByVal SQLPassword As String, ByVal IsAttributeReport As Boolean, ByVal Option1 As Object,
                                        ByVal AttributeColumn As String, ByVal Option2 As Object, ByVal Option3 As Object, ByVal Option4 As Object,
                                        ByVal Option5 As Boolean, ByVal AttributeColors As Dictionary(Of String, String), ByVal Option6 As String,
                                        ByVal Option7 As String, ByVal LicenseType As String) As Integer
            Return ShowDialog(Function() ReadSQLServer(Query, AuthenticationMode, DBName, SQLServerName, SQLUserName, SQLPassword),
                              IsAttributeReport, AttributeColumn, AttributeColors)
        End Function

        Public Function ShowEmailDialogForMDB(ByVal Query As String, ByVal DBPath As String, ByVal IsAttributeReport As Boolean, ByVal Option1 As Object,
                                              ByVal AttributeColumn As String, ByVal Option2 As Object, ByVal Option3 As Object, ByVal Option4 As Object,
                                              ByVal Option5 As Boolean, ByVal AttributeColors As Dictionary(Of String, String), ByVal Option6 As String,
                                              ByVal Option7 As String, ByVal Queries As Object, ByVal LicenseType As String) As Integer
            Return ShowDialog(Function() ReadAccess(Query, DBPath), IsAttributeReport, AttributeColumn, AttributeColors)
        End Function

        Public Function ShowEmailDialogForSQLite(ByVal Query As String, ByVal DBPath As String, ByVal IsAttributeReport As Boolean, ByVal Option1 As Object,
                                                 ByVal AttributeColumn As String, ByVal Option2 As Object, ByVal Option3 As Object, ByVal Option4 As Object,
                                                 ByVal Option5 As Boolean, ByVal AttributeColors As Dictionary(Of String, String), ByVal Option6 As String,
                                                 ByVal Option7 As String, ByVal LicenseType As String) As Integer
            Return ShowDialog(Function() ReadSQLite(Query, DBPath), IsAttributeReport, AttributeColumn, AttributeColors)
        End Function

        Private Function ShowDialog(ByVal ReadRows As Func(Of DataTable), ByVal IsAttributeReport As Boolean, ByVal AttributeColumn As String,
                                    ByVal AttributeColors As Dictionary(Of String, String)) As Integer
            Dim fields() As String = {"SMTP server:", "From:", "To:", "Subject:"}
            Using dlg As New Form()
                dlg.Text = m_AppName & " - E-mail Report"
                dlg.FormBorderStyle = FormBorderStyle.FixedDialog
                dlg.MinimizeBox = False : dlg.MaximizeBox = False
                dlg.StartPosition = FormStartPosition.CenterParent
                dlg.ClientSize = New Size(420, 300)
                Dim boxes As New List(Of TextBox)
                For i As Integer = 0 To fields.Length - 1
                    dlg.Controls.Add(New Label() With {.Text = fields(i), .Location = New Point(10, 14 + i * 28), .AutoSize = True})
                    Dim box As New TextBox() With {.Location = New Point(100, 10 + i * 28), .Width = 310}
                    dlg.Controls.Add(box)
                    boxes.Add(box)
                Next
                boxes(0).Text = SMTPServerName
                boxes(1).Text = FromAddress
                boxes(3).Text = m_ReportTitle
                Dim body As New TextBox() With {.Multiline = True, .Location = New Point(100, 122), .Size = New Size(310, 100)}
                Dim format As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(100, 232), .Width = 100}
                format.Items.AddRange(New Object() {"HTML", "CSV", "XLSX"})
                format.SelectedIndex = 0
                Dim zip As New CheckBox() With {.Text = "Compress (zip)", .Location = New Point(220, 232), .AutoSize = True}
                Dim sendButton As New Button() With {.Text = "Send", .Location = New Point(254, 266), .DialogResult = DialogResult.OK}
                Dim cancel As New Button() With {.Text = "Cancel", .Location = New Point(335, 266), .DialogResult = DialogResult.Cancel}
                dlg.Controls.AddRange(New Control() {New Label() With {.Text = "Message:", .Location = New Point(10, 126), .AutoSize = True}, body,
                                                     New Label() With {.Text = "Format:", .Location = New Point(10, 236), .AutoSize = True}, format, zip, sendButton, cancel})
                dlg.AcceptButton = sendButton
                dlg.CancelButton = cancel
                If dlg.ShowDialog() <> DialogResult.OK Then Return 1
                SMTPServerName = boxes(0).Text.Trim()
                FromAddress = boxes(1).Text.Trim()
                Try
                    Cursor.Current = Cursors.WaitCursor
                    Send(boxes(2).Text, boxes(3).Text, body.Text, ExportReport(ReadRows(), format.Text, zip.Checked, IsAttributeReport, AttributeColumn, AttributeColors))
                    Return 0
                Catch ex As Exception
                    WriteLog("ShowEmailDialog", ex.Message)
                    MessageBox.Show("The report could not be mailed." & vbCrLf & ex.Message, m_ProductCode, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return 2
                Finally
                    Cursor.Current = Cursors.Default
                End Try
            End Using
        End Function
#End Region

#Region "Schedule mode"
        Public Function SendMailInScheduleMode(ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal ExportFormat As String,
                                               ByVal IsZip As Boolean, ByVal Query As String, ByVal AuthenticationMode As Object, ByVal DBName As String,
                                               ByVal SQLServerName As String, ByVal SQLUserName As String, ByVal SQLPassword As String, ByRef ErrorMessage As String,
                                               ByVal IsAttributeReport As Boolean, ByVal Option1 As Object, ByVal AttributeColumn As String, ByVal Option2 As Object,
                                               ByVal Option3 As Object, ByVal Option4 As Object, ByVal Option5 As Boolean,
                                               ByVal AttributeColors As Dictionary(Of String, String), ByVal Option6 As String, ByVal Option7 As String,
                                               ByVal LicenseType As String) As Boolean
            Return SendReport(ToAddress, Subject, Body, ExportFormat, IsZip, Query, ErrorMessage,
                              Function() ReadSQLServer(Query, AuthenticationMode, DBName, SQLServerName, SQLUserName, SQLPassword),
                              IsAttributeReport, AttributeColumn, AttributeColors)
        End Function

        ''' <summary>Without a query the file named by the report title in the export folder is mailed as it is.</summary>
        Public Function SendMailInScheduleMode(ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal ExportFormat As String,
                                               ByVal AuthenticationMode As Object, ByVal Query As String, ByVal DBName As String,
                                               ByVal SQLServerName As String, ByVal SQLUserName As String, ByVal SQLPassword As String) As Boolean
            Return SendReport(ToAddress, Subject, Body, ExportFormat, False, Query, "",
                              Function() ReadSQLServer(Query, AuthenticationMode, DBName, SQLServerName, SQLUserName, SQLPassword), False, "", Nothing)
        End Function

        Public Function SendMailInScheduleModeUsingMDB(ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal ExportFormat As String,
                                                       ByVal IsZip As Boolean, ByVal Query As String, ByVal DBPath As String, ByRef ErrorMessage As String,
                                                       ByVal IsAttributeReport As Boolean, ByVal Option1 As Object, ByVal AttributeColumn As String, ByVal Option2 As Object,
                                                       ByVal Option3 As Object, ByVal Option4 As Object, ByVal Option5 As Boolean,
                                                       ByVal AttributeColors As Dictionary(Of String, String), ByVal Option6 As String, ByVal Option7 As String,
                                                       ByVal Queries As Object, ByVal LicenseType As String) As Boolean
            Return SendReport(ToAddress, Subject, Body, ExportFormat, IsZip, Query, ErrorMessage, Function() ReadAccess(Query, DBPath),
                              IsAttributeReport, AttributeColumn, AttributeColors)
        End Function

        Public Function SendMailInScheduleModeUsingSQLite(ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal ExportFormat As String,
                                                          ByVal IsZip As Boolean, ByVal Query As String, ByVal DBPath As String, ByRef ErrorMessage As String,
                                                          ByVal IsAttributeReport As Boolean, ByVal Option1 As Object, ByVal AttributeColumn As String, ByVal Option2 As Object,
                                                          ByVal Option3 As Object, ByVal Option4 As Object, ByVal Option5 As Boolean,
                                                          ByVal AttributeColors As Dictionary(Of String, String), ByVal Option6 As String, ByVal Option7 As String,
                                                          ByVal Queries As Object, ByVal LicenseType As String) As Boolean
            Return SendReport(ToAddress, Subject, Body, ExportFormat, IsZip, Query, ErrorMessage, Function() ReadSQLite(Query, DBPath),
                              IsAttributeReport, AttributeColumn, AttributeColors)
        End Function

        Private Function SendReport(ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal ExportFormat As String, ByVal IsZip As Boolean,
                                    ByVal Query As String, ByRef ErrorMessage As String, ByVal ReadRows As Func(Of DataTable), ByVal IsAttributeReport As Boolean,
                                    ByVal AttributeColumn As String, ByVal AttributeColors As Dictionary(Of String, String)) As Boolean
            ErrorMessage = ""
            Try
                Dim attachment As String = Path.Combine(m_ExportFolder, m_ReportTitle)
                If Not String.IsNullOrEmpty(Query) Then
                    attachment = ExportReport(ReadRows(), ExportFormat, IsZip, IsAttributeReport, AttributeColumn, AttributeColors)
                ElseIf Not File.Exists(attachment) Then
                    attachment = ""
                End If
                Send(ToAddress, Subject, Body, attachment)
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                WriteLog("SendMailInScheduleMode", ex.Message)
                Return False
            End Try
        End Function
#End Region

#Region "Report rows"
        Private Function ReadSQLServer(ByVal Query As String, ByVal AuthenticationMode As Object, ByVal DBName As String, ByVal SQLServerName As String,
                                       ByVal SQLUserName As String, ByVal SQLPassword As String) As DataTable
            Dim builder As New SqlConnectionStringBuilder() With {.DataSource = SQLServerName, .InitialCatalog = DBName}
            Dim mode As String = Convert.ToString(AuthenticationMode)
            If mode.IndexOf("Windows", StringComparison.OrdinalIgnoreCase) >= 0 OrElse mode = "0" Then
                builder.IntegratedSecurity = True
            Else
                builder.UserID = SQLUserName
                builder.Password = SQLPassword
            End If
            Using connection As New SqlConnection(builder.ConnectionString)
                connection.Open()
                Return Fill(New SqlCommand(Query, connection))
            End Using
        End Function

        Private Function ReadAccess(ByVal Query As String, ByVal DBPath As String) As DataTable
            Dim connection As Object = CreateObject("ADODB.Connection")
            connection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath)
            Try
                Dim rs As Object = connection.Execute(Query)
                Dim table As New DataTable("ResultTable")
                For i As Integer = 0 To rs.Fields.Count - 1
                    table.Columns.Add(CStr(rs.Fields(i).Name), GetType(Object))
                Next
                Do While Not rs.EOF AndAlso Not Limited(table)
                    Dim row As DataRow = table.NewRow()
                    For i As Integer = 0 To table.Columns.Count - 1
                        row(i) = If(IsDBNull(rs.Fields(i).Value), CObj(DBNull.Value), rs.Fields(i).Value)
                    Next
                    table.Rows.Add(row)
                    rs.MoveNext()
                Loop
                rs.Close()
                Return table
            Finally
                connection.Close()
            End Try
        End Function

        Private Function ReadSQLite(ByVal Query As String, ByVal DBPath As String) As DataTable
            Dim connectionType As Type = Type.GetType("System.Data.SQLite.SQLiteConnection, System.Data.SQLite", True)
            Using connection As IDbConnection = CType(Activator.CreateInstance(connectionType, "Data Source=" & DBPath), IDbConnection)
                connection.Open()
                Dim command As IDbCommand = connection.CreateCommand()
                command.CommandText = Query
                Return Fill(command)
            End Using
        End Function

        Private Function Fill(ByVal Command As IDbCommand) As DataTable
            Dim table As New DataTable("ResultTable")
            Using reader As IDataReader = Command.ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    table.Columns.Add(reader.GetName(i), GetType(Object))
                Next
                Do While Not Limited(table) AndAlso reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    table.Rows.Add(values)
                Loop
            End Using
            Return table
        End Function

        ''' <summary>True once an evaluation copy has read as many rows as it may show.</summary>
        Private Function Limited(ByVal Table As DataTable) As Boolean
            Return m_IsEvaluation AndAlso m_MaxRecords >= 0 AndAlso Table.Rows.Count >= m_MaxRecords
        End Function
#End Region

#Region "Export"
        ''' <summary>Writes the rows to "&lt;report title&gt;.&lt;format&gt;" in the export folder and returns the file to attach.</summary>
        Private Function ExportReport(ByVal Table As DataTable, ByVal ExportFormat As String, ByVal IsZip As Boolean, ByVal IsAttributeReport As Boolean,
                                      ByVal AttributeColumn As String, ByVal AttributeColors As Dictionary(Of String, String)) As String
            Directory.CreateDirectory(m_ExportFolder)
            Dim format As String = UCase(Trim(ExportFormat))
            Dim file As String
            Select Case format
                Case "CSV"
                    file = Path.Combine(m_ExportFolder, m_ReportTitle & ".csv")
                    WriteCsv(Table, file)
                Case "XLS", "XLSX"
                    file = Path.Combine(m_ExportFolder, m_ReportTitle & ".xlsx")
                    WriteXlsx(Table, file)
                Case Else
                    file = Path.Combine(m_ExportFolder, m_ReportTitle & ".html")
                    WriteHtml(Table, file, If(IsAttributeReport, AttributeColumn, ""), AttributeColors)
            End Select
            If Not IsZip Then Return file
            Dim zipFile As String = Path.ChangeExtension(file, ".zip")
            Using archive As New ZipArchive(System.IO.File.Create(zipFile), ZipArchiveMode.Create), source As FileStream = System.IO.File.OpenRead(file)
                Using entry As Stream = archive.CreateEntry(Path.GetFileName(file)).Open()
                    source.CopyTo(entry)
                End Using
            End Using
            Return zipFile
        End Function

        Private Sub WriteCsv(ByVal Table As DataTable, ByVal File As String)
            Dim text As New StringBuilder()
            Dim quote As Func(Of Object, String) = Function(v) """" & Convert.ToString(v).Replace("""", """""") & """"
            text.AppendLine(String.Join(",", Table.Columns.Cast(Of DataColumn)().Select(Function(c) quote(c.ColumnName))))
            For Each row As DataRow In Table.Rows
                text.AppendLine(String.Join(",", row.ItemArray.Select(quote)))
            Next
            System.IO.File.WriteAllText(File, text.ToString(), Encoding.UTF8)
        End Sub

        ''' <summary>Rows whose attribute column names a key of AttributeColors get that background colour.</summary>
        Private Sub WriteHtml(ByVal Table As DataTable, ByVal File As String, ByVal AttributeColumn As String, ByVal AttributeColors As Dictionary(Of String, String))
            Dim enc As Func(Of Object, String) = Function(v) System.Net.WebUtility.HtmlEncode(Convert.ToString(v))
            Dim html As New StringBuilder()
            html.AppendLine("<html><head><meta charset=""utf-8""><title>" & enc(m_ReportTitle) & "</title></head><body>")
            For Each header As KeyValuePair(Of String, String) In m_Headers
                html.AppendLine("<div><b>" & enc(header.Key) & ":</b> " & enc(header.Value) & "</div>")
            Next
            If m_IsEvaluation AndAlso m_MaxRecords >= 0 Then
                html.AppendLine("<div><i>" & enc(m_AppName & " " & m_Version & " evaluation: at most " & m_MaxRecords & " records are shown.") & "</i></div>")
            End If
            html.AppendLine("<table border=""1"" cellspacing=""0"" cellpadding=""3""><tr>" &
                            String.Concat(Table.Columns.Cast(Of DataColumn)().Select(Function(c) "<th>" & enc(c.ColumnName) & "</th>")) & "</tr>")
            For Each row As DataRow In Table.Rows
                Dim color As String = Nothing
                If AttributeColors IsNot Nothing AndAlso Table.Columns.Contains(AttributeColumn) Then
                    AttributeColors.TryGetValue(Convert.ToString(row(AttributeColumn)), color)
                End If
                html.AppendLine(If(color Is Nothing, "<tr>", "<tr style=""background-color:" & enc(color) & """>") &
                                String.Concat(row.ItemArray.Select(Function(v) "<td>" & enc(v) & "</td>")) & "</tr>")
            Next
            html.AppendLine("</table></body></html>")
            System.IO.File.WriteAllText(File, html.ToString(), Encoding.UTF8)
        End Sub

        ''' <summary>A one-sheet workbook with the values as text.</summary>
        Private Sub WriteXlsx(ByVal Table As DataTable, ByVal File As String)
            Dim enc As Func(Of Object, String) = Function(v) System.Security.SecurityElement.Escape(Convert.ToString(v))
            Dim cells As Func(Of IEnumerable(Of Object), String) =
                Function(values) "<row>" & String.Concat(values.Select(Function(v) "<c t=""inlineStr""><is><t>" & enc(v) & "</t></is></c>")) & "</row>"
            Dim sheet As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
            sheet.Append(cells(Table.Columns.Cast(Of DataColumn)().Select(Function(c) CObj(c.ColumnName))))
            For Each row As DataRow In Table.Rows
                sheet.Append(cells(row.ItemArray))
            Next
            sheet.Append("</sheetData></worksheet>")
            Dim parts As New Dictionary(Of String, String) From {
                {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
                {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
                {"xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Report"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
                {"xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
                {"xl/worksheets/sheet1.xml", sheet.ToString()}}
            Using archive As New ZipArchive(System.IO.File.Create(File), ZipArchiveMode.Create)
                For Each part As KeyValuePair(Of String, String) In parts
                    Using writer As New StreamWriter(archive.CreateEntry(part.Key).Open(), New UTF8Encoding(False))
                        writer.Write(part.Value)
                    End Using
                Next
            End Using
        End Sub
#End Region

#Region "Sending"
        ''' <summary>Recipients are separated by ";" or ","; SMTPServerName is "host" or "host:port" (port 25 by default).</summary>
        Private Sub Send(ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal AttachmentFile As String)
            Dim host As String = Trim(SMTPServerName)
            Dim port As Integer = 25
            Dim colon As Integer = host.LastIndexOf(":"c)
            If colon > 0 Then
                port = CInt(host.Substring(colon + 1))
                host = host.Substring(0, colon)
            End If
            Dim text As New StringBuilder()
            For Each header As KeyValuePair(Of String, String) In m_Headers
                text.AppendLine(header.Key.Trim() & ": " & header.Value)
            Next
            If text.Length > 0 Then text.AppendLine()
            text.Append(Body)
            Using message As New MailMessage()
                message.From = New MailAddress(FromAddress)
                For Each address As String In ToAddress.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    message.To.Add(address.Trim())
                Next
                message.Subject = If(String.IsNullOrEmpty(Subject), m_AppName & " - " & m_ReportTitle, Subject)
                message.Body = text.ToString()
                If AttachmentFile <> "" Then message.Attachments.Add(New Attachment(AttachmentFile))
                Using client As New SmtpClient(host, port)
                    client.Send(message)
                End Using
            End Using
        End Sub

        Private Sub WriteLog(ByVal Method As String, ByVal Message As String)
            Try
                System.IO.File.AppendAllText(m_ErrorLogPath, Now.ToString() & vbTab & m_ProductCode & vbTab & "Mailer" & vbTab & Method & vbTab & Message & vbCrLf)
            Catch ex As IOException
            End Try
        End Sub
#End Region

    End Class

End Namespace
