Imports System.Text.RegularExpressions

' The test project reads the field list of a report query (ReportInfo.QueryFields).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("PelveraHyperVUI.Tests")>

''' <summary>
''' Customise a report: the columns of the report on show (resource and tab of the data handler)
''' for the selected domain and host. The choice is kept as the field list (SFields) of tblCustomView, the
''' row that the report classes read through GetCustom; with every column ticked the row is
''' removed and the report shows its default columns again.
''' </summary>
Public Class CustomizeReports
    Inherits System.Windows.Forms.Form

    Public Property SelectedDom As String = ""
    Public Property SelectedHos As String = ""

    Protected WithEvents lstFields As New CheckedListBox With {.Left = 10, .Top = 10, .Width = 300, .Height = 260, .CheckOnClick = True}
    Protected WithEvents btnOK As New Button With {.Text = "OK", .Left = 150, .Top = 280, .Width = 75}
    Protected WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 235, .Top = 280, .Width = 75, .DialogResult = System.Windows.Forms.DialogResult.Cancel}
    Private mFields As New List(Of String)

    Public Sub New()
        Text = "Customize Report"
        ClientSize = New System.Drawing.Size(320, 315)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Controls.AddRange(New Control() {lstFields, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Private Sub CustomizeReports_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim strCustom As String = ReportInfo.ReadValue("tblCustomView", "SFields", SelectedDom, SelectedHos)
        mFields = ReportInfo.DefaultFields()
        For Each strField As String In mFields
            lstFields.Items.Add(ReportInfo.FieldCaption(strField), String.IsNullOrEmpty(strCustom) OrElse strCustom.Contains(strField))
        Next
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If lstFields.CheckedIndices.Count = 0 Then
            MessageBox.Show("Select at least one column.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim lstChosen As New List(Of String)
        For Each intIndex As Integer In lstFields.CheckedIndices
            lstChosen.Add(mFields(intIndex))
        Next
        ReportInfo.WriteRows("tblCustomView", SelectedDom, SelectedHos, If(lstChosen.Count = mFields.Count, New String() {}, New String() {String.Join(", ", lstChosen)}))
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
End Class

''' <summary>
''' Filter a report for the selected domain and host: conditions on its columns, joined with
''' And/Or, kept as the rows (Sno, Conditions) of tblFilter that the report classes read through
''' GetFilter. No condition removes the filter.
''' </summary>
Public Class CustomizeReportsbyhost
    Inherits System.Windows.Forms.Form

    Public Property SelectedDom As String = ""
    Public Property SelectedHos As String = ""

    Protected WithEvents cboJoin As New ComboBox With {.Left = 10, .Top = 10, .Width = 55, .DropDownStyle = ComboBoxStyle.DropDownList}
    Protected WithEvents cboField As New ComboBox With {.Left = 70, .Top = 10, .Width = 150, .DropDownStyle = ComboBoxStyle.DropDownList}
    Protected WithEvents cboOperator As New ComboBox With {.Left = 225, .Top = 10, .Width = 80, .DropDownStyle = ComboBoxStyle.DropDownList}
    Protected WithEvents txtValue As New TextBox With {.Left = 310, .Top = 10, .Width = 120}
    Protected WithEvents btnAdd As New Button With {.Text = "Add", .Left = 435, .Top = 9, .Width = 60}
    Protected WithEvents lstConditions As New ListBox With {.Left = 10, .Top = 40, .Width = 420, .Height = 200}
    Protected WithEvents btnRemove As New Button With {.Text = "Remove", .Left = 435, .Top = 40, .Width = 60}
    Protected WithEvents btnOK As New Button With {.Text = "OK", .Left = 340, .Top = 250, .Width = 75}
    Protected WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 420, .Top = 250, .Width = 75, .DialogResult = System.Windows.Forms.DialogResult.Cancel}
    Private mFields As New List(Of String)

    Public Sub New()
        Text = "Filter Report"
        ClientSize = New System.Drawing.Size(505, 285)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        cboJoin.Items.AddRange(New Object() {"And", "Or"})
        cboOperator.Items.AddRange(New Object() {"=", "<>", ">", "<", "Like"})
        Controls.AddRange(New Control() {cboJoin, cboField, cboOperator, txtValue, btnAdd, lstConditions, btnRemove, btnOK, btnCancel})
        CancelButton = btnCancel
    End Sub

    Private Sub CustomizeReportsbyhost_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        mFields = ReportInfo.DefaultFields()
        For Each strField As String In mFields
            cboField.Items.Add(ReportInfo.FieldCaption(strField))
        Next
        For Each strCondition As String In ReportInfo.ReadConditions(SelectedDom, SelectedHos)
            lstConditions.Items.Add(strCondition)
        Next
        cboJoin.SelectedIndex = 0
        cboOperator.SelectedIndex = 0
        If cboField.Items.Count > 0 Then cboField.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The condition in SQL: the first one has no And/Or in front; text values are quoted, so
    ''' "it's" is stored as 'it''s'.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
        If cboField.SelectedIndex < 0 Then Exit Sub
        Dim strCondition As String = ReportInfo.FieldExpression(mFields(cboField.SelectedIndex)) & " " & cboOperator.Text & " " & Quotes(txtValue.Text)
        If lstConditions.Items.Count > 0 Then strCondition = " " & cboJoin.Text & " " & strCondition
        lstConditions.Items.Add(strCondition)
        txtValue.Clear()
    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemove.Click
        If lstConditions.SelectedIndex >= 0 Then lstConditions.Items.RemoveAt(lstConditions.SelectedIndex)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Dim lstRows As New List(Of String)
        For Each objItem As Object In lstConditions.Items
            lstRows.Add(CStr(objItem))
        Next
        ' A first condition that lost its predecessor drops its leading And/Or.
        If lstRows.Count > 0 Then lstRows(0) = Regex.Replace(lstRows(0), "^\s*(And|Or)\s+", "")
        ReportInfo.WriteRows("tblFilter", SelectedDom, SelectedHos, lstRows.ToArray())
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
End Class

''' <summary>
''' The customise and filter store of the report on show: tblCustomView and tblFilter of the
''' data handler's CustomView/Filter databases (Access), or the "Info" tables of the SQL Server
''' database, keyed by resource (RLevel), tab (STab), domain and host.
''' </summary>
Friend Module ReportInfo

    ''' <summary>The columns of the tab's default query, as written in its field list.</summary>
    Public Function DefaultFields() As List(Of String)
        Try
            Dim objInfo As Object = CreateObjectForHyperVManager(GObj_DataHandler.GStr_Resource)
            objInfo.GObj_DataHandler = GObj_DataHandler
            Return QueryFields(CStr(objInfo.DefaultQuery))
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "CustomizeReports", "DefaultFields")
        End Try
        Return New List(Of String)
    End Function

    ''' <summary>The fields of a query's field list; the report queries write no space before From ("...]From tbl...").</summary>
    Public Function QueryFields(ByVal strQuery As String) As List(Of String)
        Dim lstFields As New List(Of String)
        Dim m As Match = Regex.Match(strQuery, "^\s*Select\s+(.*?)\s*From\s", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            ' Commas inside brackets or parentheses belong to one field.
            Dim intDepth As Integer = 0, intStart As Integer = 0, strList As String = m.Groups(1).Value
            For i As Integer = 0 To strList.Length - 1
                Select Case strList(i)
                    Case "["c, "("c : intDepth += 1
                    Case "]"c, ")"c : intDepth -= 1
                    Case ","c
                        If intDepth = 0 Then lstFields.Add(strList.Substring(intStart, i - intStart).Trim()) : intStart = i + 1
                End Select
            Next
            lstFields.Add(strList.Substring(intStart).Trim())
        End If
        Return lstFields
    End Function

    ''' <summary>The name a field shows under: its alias, or its last bracketed name.</summary>
    Public Function FieldCaption(ByVal strField As String) As String
        Dim objMatches As MatchCollection = Regex.Matches(strField, "\[([^\]]+)\]")
        If objMatches.Count = 0 Then Return strField
        Return objMatches(objMatches.Count - 1).Groups(1).Value
    End Function

    ''' <summary>The field without its alias, for a condition.</summary>
    Public Function FieldExpression(ByVal strField As String) As String
        Return Regex.Replace(strField, "\s+as\s+\[[^\]]+\]\s*$", "", RegexOptions.IgnoreCase)
    End Function

    Public Function ReadValue(ByVal strTable As String, ByVal strColumn As String, ByVal strDomain As String, ByVal strHost As String) As String
        Dim lstValues As List(Of String) = ReadColumn(strTable, strColumn, strDomain, strHost, "")
        Return If(lstValues.Count = 0, "", lstValues(0))
    End Function

    Public Function ReadConditions(ByVal strDomain As String, ByVal strHost As String) As List(Of String)
        Return ReadColumn("tblFilter", "Conditions", strDomain, strHost, " Order By Sno")
    End Function

    Private Function ReadColumn(ByVal strTable As String, ByVal strColumn As String, ByVal strDomain As String, ByVal strHost As String, ByVal strOrder As String) As List(Of String)
        Dim lstValues As New List(Of String)
        Dim objCn As Object = Nothing
        Try
            If Not OpenStore(strTable, objCn) Then Return lstValues
            Dim objRs As Object = Run(objCn, "Select [" & strColumn & "] from [" & TableName(strTable) & "] Where RLevel=? And STab=? And DomainName=? And [Host Name]=?" & strOrder, strDomain, strHost)
            Do Until objRs.EOF
                lstValues.Add(CStr(objRs(strColumn).Value))
                objRs.MoveNext()
            Loop
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "CustomizeReports", "ReadColumn")
        Finally
            CloseConnection(objCn)
        End Try
        Return lstValues
    End Function

    ''' <summary>Replaces the rows of this report in strTable with arrValues (SFields, or the numbered Conditions).</summary>
    Public Sub WriteRows(ByVal strTable As String, ByVal strDomain As String, ByVal strHost As String, ByVal arrValues() As String)
        Dim objCn As Object = Nothing
        Try
            If Not OpenStore(strTable, objCn) Then Exit Sub
            Run(objCn, "Delete from [" & TableName(strTable) & "] Where RLevel=? And STab=? And DomainName=? And [Host Name]=?", strDomain, strHost)
            For i As Integer = 0 To arrValues.Length - 1
                If strTable = "tblFilter" Then
                    Run(objCn, "Insert into [" & TableName(strTable) & "] (RLevel, STab, DomainName, [Host Name], Sno, Conditions) Values (?, ?, ?, ?, ?, ?)", strDomain, strHost, i + 1, arrValues(i))
                Else
                    Run(objCn, "Insert into [" & TableName(strTable) & "] (RLevel, STab, DomainName, [Host Name], SFields) Values (?, ?, ?, ?, ?)", strDomain, strHost, arrValues(i))
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "CustomizeReports", "WriteRows")
        Finally
            CloseConnection(objCn)
        End Try
    End Sub

    Private Function TableName(ByVal strTable As String) As String
        If ADConnectionManager.BackEndDatabase = 0 Then Return strTable
        Return ADConnectionManager.GetSQLTablesName() & "Info" & strTable
    End Function

    Private Function OpenStore(ByVal strTable As String, ByRef objCn As Object) As Boolean
        If ADConnectionManager.BackEndDatabase = 0 Then
            Return Hyper_V_Suite_Common.mGlob.OpenConnection(objCn, GObj_DataHandler.DbName(If(strTable = "tblFilter", "Filter", "CustomView")))
        End If
        Return OpenDBConnectionEx(objCn, ADConnectionManager.GetSQLDBName())
    End Function

    ' Runs strSql with the resource and tab of the report on show, then arrValues, bound in order
    ' to its "?" marks; returns the recordset.
    Private Function Run(ByVal objCn As Object, ByVal strSql As String, ByVal ParamArray arrValues() As Object) As Object
        Dim objCmd As Object = CreateObject("ADODB.Command")
        objCmd.ActiveConnection = objCn
        objCmd.CommandText = strSql
        Dim lstValues As New List(Of Object) From {GObj_DataHandler.GStr_Resource, GObj_DataHandler.GStr_Tab}
        lstValues.AddRange(arrValues)
        For Each objValue As Object In lstValues
            objCmd.Parameters.Append(objCmd.CreateParameter("", IIf(TypeOf objValue Is Integer, 3, 202), 1, 4000, If(objValue, "")))
        Next
        Return objCmd.Execute()
    End Function
End Module
