' Drives a data-collection scheduling wizard window and the helpers behind it. CalcPeriodicity
' turns task trigger XML into pipe-separated month, week, weekday and day-of-month strings.
' ShowFinishSummary builds a readable schedule sentence from the settings page controls and
' m_DataCollectionInfo, using ConvertTime24To12 for the start time. The validation functions check
' task and run-as names before a task is saved. The step label and description follow m_piPage.
' FindScheduleInterval reads a task's stored interval, unit and startup flag from whichever
' back-end database ADConnectionManager.BackEndDatabase selects.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Xml
Imports Hyper_V_Suite_Common

Partial Public Class DataCollector

    Inherits System.Windows.Window
    ''' <summary>
    ''' Schedule values (repeat flag, repeat count and duration in minutes, selected months) that
    ''' ShowFinishSummary reads; it is read here but never assigned in this class part.
    ''' </summary>
    Dim m_DataCollectionInfo As ScheduleInfo
    ''' <summary>
    ''' Settings page whose controls (task type combo, start time, day checkboxes, up-down counts,
    ''' task name box) provide the wizard's schedule input.
    ''' </summary>
    Dim m_objDataCollectorSettings As PgDataCollectorSettings
    ''' <summary>
    ''' Summary page; ShowFinishSummary writes the whole summary sentence into its TextBox1.
    ''' </summary>
    Dim m_objCollectorSummary As pgCollectorSummary
    ''' <summary>
    ''' Current wizard page number; values 1 to 5 select the step label and description, and any
    ''' other value leaves both unchanged.
    ''' </summary>
    Dim m_piPage As Short

    ''' <summary>
    ''' Fills the four ByRef strings from trigger XML according to strTaskScheduleMode, and only the
    ''' three known modes are parsed. Any exception, such as a non-numeric Day that Integer.Parse
    ''' rejects, is swallowed, so the outputs keep whatever was appended before the failure.
    ''' </summary>
    Private Sub CalcPeriodicity(ByVal strTriggerInfo As String, strTaskScheduleMode As String, ByRef strMultiMonths As String, ByRef strMultiDaysOfWeek As String, ByRef strMultiWeeks As String, ByRef p_strMultiDaysOfMonth As String)

        Try
            ' Outputs are cleared first, so an unknown mode or a parse failure at the very start
            ' leaves all four as empty strings.
            p_strMultiDaysOfMonth = ""
            strMultiMonths = ""
            strMultiDaysOfWeek = ""
            strMultiWeeks = ""
            Dim strXMLStartBoundary As String = strTriggerInfo
            Dim reader As XmlReader = XmlReader.Create(New IO.StringReader(strXMLStartBoundary))


            If strTaskScheduleMode = "ScheduleByMonth" Then
                Dim xmlDocScheduleByMonth As XDocument = XDocument.Load(reader)
                ' Every ScheduleByMonth element in the document is processed, and its results are
                ' appended to the same output strings.
                Dim xmlDocScheduleByMonths = From node In xmlDocScheduleByMonth.Descendants("ScheduleByMonth")
                For Each p_varNode In xmlDocScheduleByMonths
                    ' Each matched node is re-read through its own reader so that the streaming
                    ' Read and ReadStartElement calls below start at that element's root.
                    reader = XmlReader.Create(New StringReader(p_varNode.ToString))

                    reader.Read()
                    reader.ReadStartElement("ScheduleByMonth")

                    ' The loop runs while the reader sits on a child element, and the Select
                    ' dispatches on its name; child elements with other names are not matched
                    ' here.
                    While reader.MoveToContent() = XmlNodeType.Element
                        Select Case reader.LocalName
                            Case "DaysOfMonth"
                                reader.Read()
                                Dim daysOfMonths As New List(Of Integer)
                                While reader.MoveToContent = XmlNodeType.Element
                                    If reader.LocalName = "Day" Then
                                        Dim strDay As String = reader.ReadElementContentAsString()
                                        ' "Last" and numbers outside 1 to 31 are skipped. For
                                        ' example, Day values 5, Last and 12 give "5 | 12 | ".
                                        If Not strDay.Equals("Last", StringComparison.InvariantCultureIgnoreCase) Then
                                            Dim Day As Integer = Integer.Parse(strDay)
                                            If (Day >= 1 And Day <= 31) Then
                                                p_strMultiDaysOfMonth = p_strMultiDaysOfMonth & CStr(Day) & " | "
                                            End If
                                        End If
                                    End If

                                End While
                                reader.ReadEndElement()
                            Case "Months"
                                ' Appends the name of every start element until the reader is
                                ' exhausted, e.g. "January | March | ". Because this consumes the
                                ' rest of the node, Months must come last among the handled
                                ' children.
                                While reader.Read()
                                    If reader.IsStartElement() Then
                                        strMultiMonths = strMultiMonths & reader.Name & " | "
                                    End If
                                End While
                        End Select
                    End While
                Next
            ElseIf strTaskScheduleMode = "ScheduleByMonthDayOfWeek" Then

                Dim xmlDocScheduleByMonth As XDocument = XDocument.Load(reader)
                Dim xmlDocScheduleByMonths = From node In xmlDocScheduleByMonth.Descendants("ScheduleByMonthDayOfWeek")
                For Each p_varNode In xmlDocScheduleByMonths
                    reader = XmlReader.Create(New StringReader(p_varNode.ToString))

                    reader.Read()
                    reader.ReadStartElement("ScheduleByMonthDayOfWeek")

                    While reader.MoveToContent() = XmlNodeType.Element
                        Select Case reader.LocalName
                            Case "Weeks"
                                reader.Read()
                                Dim weeks As New List(Of Integer)
                                While reader.MoveToContent = XmlNodeType.Element
                                    If reader.LocalName = "Week" Then
                                        Dim strWeek As String = reader.ReadElementContentAsString()
                                        ' Week values are joined with a bare "|" and no spaces,
                                        ' unlike the other outputs, so "1" and "3" become "1|3|".
                                        strMultiWeeks = strMultiWeeks & strWeek & "|"

                                    End If
                                End While
                                reader.ReadEndElement()
                            Case "DaysOfWeek"
                                ' Reads weekday elements until it reaches a Months element, then
                                ' stops there so the outer loop's MoveToContent lands on Months
                                ' and the Months case runs next.
                                While reader.Read
                                    If reader.LocalName = "Months" Then
                                        Exit While
                                    ElseIf reader.LocalName = "Monday" Or reader.LocalName = "Tuesday" Or reader.LocalName = "Wednesday" Or reader.LocalName = "Thursday" Or reader.LocalName = "Friday" Or reader.LocalName = "Saturday" Or reader.LocalName = "Sunday" Then
                                        If reader.IsStartElement Then
                                            ' Only start tags are counted, so each weekday's end
                                            ' tag does not add its name a second time.
                                            strMultiDaysOfWeek = strMultiDaysOfWeek & reader.Name & " | "
                                        End If
                                    End If

                                End While

                            Case "Months"
                                While reader.Read()
                                    If reader.IsStartElement() Then
                                        strMultiMonths = strMultiMonths & reader.Name & " | "
                                    End If
                                End While

                        End Select
                    End While
                Next
            ElseIf strTaskScheduleMode = "ScheduleByWeek" Then

                Dim xmlDocScheduleByMonth As XDocument = XDocument.Load(reader)
                Dim xmlDocScheduleByMonths = From node In xmlDocScheduleByMonth.Descendants("ScheduleByWeek")
                For Each p_varNode In xmlDocScheduleByMonths
                    reader = XmlReader.Create(New StringReader(p_varNode.ToString))
                    ' The whole ScheduleByWeek subtree is scanned without regard to nesting, and
                    ' any element named after a weekday adds its name, e.g. "Monday | Friday | ".
                    While reader.Read
                        If reader.LocalName = "Monday" Or reader.LocalName = "Tuesday" Or reader.LocalName = "Wednesday" Or reader.LocalName = "Thursday" Or reader.LocalName = "Friday" Or reader.LocalName = "Saturday" Or reader.LocalName = "Sunday" Then
                            If reader.IsStartElement Then
                                strMultiDaysOfWeek = strMultiDaysOfWeek & reader.Name & " | "
                            End If
                        End If

                    End While
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Parses a month/day/year string separated by "/" or, failing that, "-", and returns day-full
    ''' month name-year. For example, "3/15/2024" becomes "15-March-2024".
    ''' </summary>
    Private Function ConvertToDate(ByVal strDate As String) As String
        ' Errors do not throw. A missing separator makes Mid get a negative length, and that
        ' raised error is what switches parsing to the "-" form.
        On Error Resume Next

        Dim lngMonth As Short
        Dim lngDay As Short
        Dim lngYear As Short
        Err().Clear()

        lngMonth = CShort(Mid(strDate, 1, InStr(strDate, "/") - 1))

        If Err().Number = 0 Then
            strDate = Mid(strDate, InStr(strDate, "/") + 1)
            lngDay = CShort(Mid(strDate, 1, InStr(strDate, "/") - 1))
            strDate = Mid(strDate, InStr(strDate, "/") + 1)
            lngYear = CShort(strDate)
        Else
            ' The error from the "/" attempt is cleared before the "-" attempt, so the check after
            ' it sees only the new attempt's result.
            Err().Clear()
            lngMonth = CShort(Mid(strDate, 1, InStr(strDate, "-") - 1))
            If Err().Number = 0 Then

                strDate = Mid(strDate, InStr(strDate, "-") + 1)
                lngDay = CShort(Mid(strDate, 1, InStr(strDate, "-") - 1))
                strDate = Mid(strDate, InStr(strDate, "-") + 1)
                lngYear = CShort(strDate)
            End If
        End If

        ConvertToDate = CStr(lngDay) & "-" & MonthName(lngMonth, False) & "-" & CStr(lngYear)

    End Function

    ''' <summary>
    ''' Rebuilds TextBox1 of the summary page from scratch: first an optional time phrase, then a
    ''' phrase chosen by the task type's text.
    ''' </summary>
    Private Sub ShowFinishSummary()
        Dim lngIndex As Short
        Dim odi As ScheduleInfo
        Dim sValues() As String

        Dim strMonth As String

        odi = m_DataCollectionInfo

        m_objCollectorSummary.TextBox1.Text = ""


        ' Only the first four task-type entries get a time prefix. The startup, logon and idle
        ' cases below replace the whole text anyway.
        If m_objDataCollectorSettings.cmbTask.SelectedIndex < 4 Then
            If odi.m_blnRepeat = True Then
                m_objCollectorSummary.TextBox1.Text = "Every "

                ' Repeat counts that divide evenly by 60 are shown in hours: 120 gives "Every 2
                ' hour(s)", while 90 gives "Every 90 minute(s)".
                If odi.m_varRepeatCnt Mod 60 = 0 Then
                    m_objCollectorSummary.TextBox1.Text = Me.m_objCollectorSummary.TextBox1.Text & (odi.m_varRepeatCnt / 60) & " hour(s)"
                Else
                    m_objCollectorSummary.TextBox1.Text = Me.m_objCollectorSummary.TextBox1.Text & odi.m_varRepeatCnt & " minute(s)"
                End If

                m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & " from "
                m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & ConvertTime24To12(m_objDataCollectorSettings.txtStartTime.Value) & " for "


                ' The repeat duration uses the same hours-or-minutes rule, so 480 gives " for 8
                ' hour(s)".
                If odi.m_varRepeatDur Mod 60 = 0 Then
                    m_objCollectorSummary.TextBox1.Text = Me.m_objCollectorSummary.TextBox1.Text & (odi.m_varRepeatDur / 60) & " hour(s)"
                Else
                    m_objCollectorSummary.TextBox1.Text = Me.m_objCollectorSummary.TextBox1.Text & odi.m_varRepeatDur & " minute(s)"
                End If

            Else
                m_objCollectorSummary.TextBox1.Text = "At "
                m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & ConvertTime24To12(m_objDataCollectorSettings.txtStartTime.Value)
            End If
        End If

        Select Case m_objDataCollectorSettings.cmbTask.Text
            Case "Daily"
                m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & " every "
                ' The up-down text is compared as a number, so "1" gives the singular "day" and
                ' anything else gives e.g. " every 3 days".
                If m_objDataCollectorSettings.UDDay.Text = 1 Then
                    m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & "day"
                Else
                    m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & m_objDataCollectorSettings.UDDay.Text & " days"
                End If
            Case "Weekly"
                Dim sDay As String = ""

                If m_objDataCollectorSettings.Monday.IsChecked Then
                    ' Each checked day contributes the first three characters of its checkbox
                    ' content, so Monday and Friday give "Mon, Fri, " before trimming.
                    sDay = sDay & Microsoft.VisualBasic.Left(CStr(m_objDataCollectorSettings.Monday.Content), 3) & ", "
                End If
                If m_objDataCollectorSettings.Tuesday.IsChecked Then
                    sDay = sDay & Microsoft.VisualBasic.Left(CStr(m_objDataCollectorSettings.Tuesday.Content), 3) & ", "
                End If
                If m_objDataCollectorSettings.Wednesday.IsChecked Then
                    sDay = sDay & Microsoft.VisualBasic.Left(CStr(m_objDataCollectorSettings.Wednesday.Content), 3) & ", "
                End If
                If m_objDataCollectorSettings.Thursday.IsChecked Then
                    sDay = sDay & Microsoft.VisualBasic.Left(CStr(m_objDataCollectorSettings.Thursday.Content), 3) & ", "
                End If
                If m_objDataCollectorSettings.Friday.IsChecked Then
                    sDay = sDay & Microsoft.VisualBasic.Left(CStr(m_objDataCollectorSettings.Friday.Content), 3) & ", "
                End If
                If m_objDataCollectorSettings.Saturday.IsChecked Then
                    sDay = sDay & Microsoft.VisualBasic.Left(CStr(m_objDataCollectorSettings.Saturday.Content), 3) & ", "
                End If
                If m_objDataCollectorSettings.Sunday.IsChecked Then
                    sDay = sDay & Microsoft.VisualBasic.Left(CStr(m_objDataCollectorSettings.Sunday.Content), 3) & ", "
                End If

                ' With no day checked, nothing is appended for Weekly. Otherwise the trailing ", "
                ' is cut off before the sentence continues.
                If sDay <> "" Then
                    sDay = Microsoft.VisualBasic.Left(sDay, Len(sDay) - 2)
                    m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & " every " & sDay & " of every "
                    If m_objDataCollectorSettings.UDWeek.Text = 1 Then
                        m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & "week"
                    Else
                        m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & m_objDataCollectorSettings.UDWeek.Text & " weeks"
                    End If
                End If
            Case "Monthly"
                m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & " on "
                If m_objDataCollectorSettings.optDay.IsChecked Then
                    m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & "day " & m_objDataCollectorSettings.UDMonthDay.Text

                Else
                    If m_objDataCollectorSettings.optThe.IsChecked = True Then
                        ' For the "the" option the week combo text is lowercased and the day is
                        ' cut to three letters, e.g. " on the second Tue".
                        m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & "the " & LCase(m_objDataCollectorSettings.cboWeek.Text) & " " & Microsoft.VisualBasic.Left(m_objDataCollectorSettings.cboday.Text, 3)
                    End If
                End If
                strMonth = "every month"
                ' The selected months are split on "|". Exactly twelve pieces (upper bound 11) are
                ' taken to mean all months, and the text stays "every month".
                sValues = Split(CStr(odi.m_varMonthsSel), "|")


                If UBound(sValues) <> 11 Then ' if not all months selected
                    strMonth = ""
                    For lngIndex = 0 To UBound(sValues)
                        sValues(lngIndex) = Trim(sValues(lngIndex))
                        ' Each piece is trimmed and reduced to three letters in title case, so "
                        ' january " becomes "Jan".
                        strMonth = strMonth & UCase(Microsoft.VisualBasic.Left(sValues(lngIndex), 1)) & LCase(Microsoft.VisualBasic.Mid(sValues(lngIndex), 2, 2)) & ", "
                    Next

                    ' A non-zero length counts as True here, and then the trailing ", " is
                    ' removed.
                    If Len(strMonth) Then
                        strMonth = Microsoft.VisualBasic.Left(strMonth, Len(strMonth) - 2)
                    End If
                End If
                m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & " of " & strMonth

            Case "Once"
                ' The Once date uses the date picker's default string conversion, so its format
                ' follows the current culture.
                m_objCollectorSummary.TextBox1.Text = m_objCollectorSummary.TextBox1.Text & " on " & CStr(m_objDataCollectorSettings.DtpOnce.SelectedDate)
            Case "At System startup"
                m_objCollectorSummary.TextBox1.Text = "Run at system startup"
            Case "At Logon"
                m_objCollectorSummary.TextBox1.Text = "Run at user logon"
            Case "When idle"
                m_objCollectorSummary.TextBox1.Text = "Run When idle"
        End Select
        ' Clearing odi only drops the local reference; m_DataCollectionInfo itself is unchanged.
        odi = Nothing
    End Sub

    ''' <summary>
    ''' Formats the hour and minute of a DateTime as a zero-padded 12-hour time with AM or PM;
    ''' seconds are dropped.
    ''' </summary>
    Private Function ConvertTime24To12(ByVal dtmTime As DateTime) As String
        Dim stime As String
        Dim intAMPM As Short
        Dim sm As Short
        Dim strResult As String

        intAMPM = CShort(Hour(dtmTime))
        sm = CShort(Minute(dtmTime))


        ' Hours 0 to 11 are AM and 12 to 23 are PM. Hours above 12 are reduced by 12, so 13:05
        ' gives "01:05 PM" and 12:30 gives "12:30 PM".
        stime = CStr(IIf(intAMPM <= 11, "AM", "PM"))

        If intAMPM > 12 Then intAMPM = intAMPM - 12

        strResult = Format(intAMPM, "0#") & ":" & Format(sm, "0#") & " " & stime
        ConvertTime24To12 = strResult

    End Function


    ''' <summary>
    ''' Returns True only when mGlob.IsTaskNameValid accepts the name for the given database. On
    ''' failure, focus is moved back to the task name box.
    ''' </summary>
    Private Function IsValidRunTask(ByVal strTaskName As String, ByVal m_strDataBaseName As String) As Boolean

        Dim blnRetValue As Boolean
        Dim myVBObject As Object

        IsValidRunTask = False
        blnRetValue = False

        ' The name is handed over as an Object variable and read back after the call.
        myVBObject = strTaskName
        blnRetValue = (mGlob.IsTaskNameValid(myVBObject, m_strDataBaseName))

        strTaskName = myVBObject

        If Not blnRetValue Then

            ' Focus is requested only when the task name box is both enabled and visible, since
            ' the settings page may hide or disable it.
            If m_objDataCollectorSettings.txtTaskName.IsEnabled = True And m_objDataCollectorSettings.txtTaskName.IsVisible = True Then
                m_objDataCollectorSettings.txtTaskName.Focus()
            End If
        Else
            blnRetValue = True
            IsValidRunTask = blnRetValue

        End If

    End Function

    ''' <summary>
    ''' Returns True only for a non-empty name that Hyper_V_Suite_Common.mGlob.IsValidAccountName accepts. Every other
    ''' case shows a message and returns False. An exception is logged, and the result stays False.
    ''' </summary>
    Public Function IsValidRunAsName(ByVal strRunAsUserName As String) As Boolean

        Dim blnRetValue As Boolean

        Try
            IsValidRunAsName = False

            blnRetValue = False

            If Not String.IsNullOrEmpty(strRunAsUserName) Then
                If Hyper_V_Suite_Common.mGlob.IsValidAccountName(strRunAsUserName) Then
                    blnRetValue = True
                    IsValidRunAsName = blnRetValue
                Else
                    blnRetValue = False

                    MessageBox.Show("Enter a valid user name in domain\username format.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            Else
                blnRetValue = False
                MessageBox.Show("Enter a value for 'Run As'.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch ex As Exception
            ' Inside a Catch block Err() is populated from the caught exception, so the logged
            ' number and description describe it.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err().Number, Err().Description, "Hyper-V_Suite-Main-DataCollector", "IsValidRunAsName")
        End Try

    End Function


    ''' <summary>
    ''' Pages 1 to 3 show a three-step count, while pages 4 and 5 report their own totals.
    ''' </summary>
    Private Sub ShowWizardStepName()

        If m_piPage = 1 Then
            lblwizardname.Content = "Step 1 of 3: Select Host and configure counters"

        ElseIf m_piPage = 2 Then
            lblwizardname.Content = "Step 2 of 3: Schedule data collection"

        ElseIf m_piPage = 3 Then
            lblwizardname.Content = "Step 3 of 3:  Summary"

        ElseIf m_piPage = 4 Then
            lblwizardname.Content = "Step 4 of 4: Summary"

        ElseIf m_piPage = 5 Then
            lblwizardname.Content = "Step 5 of 5: Summary"

        End If

    End Sub


    Private Sub ShowWizardStepDescription()

        If m_piPage = 1 Then
            tbwizarddesc.Text = "Select a host from the list of configured hosts. Select the desired counters using the checkboxes. Click ‘Add’ to add the selected counters for the selected host/VMs."
        ElseIf m_piPage = 2 Then
            tbwizarddesc.Text = "Enter a unique name for the data collection task and schedule the task."
        ElseIf m_piPage = 3 Then
            tbwizarddesc.Text = "Click Finish to save the task details."

        ElseIf m_piPage = 4 Then
            tbwizarddesc.Text = " Click Finish to save the task details."

        ElseIf m_piPage = 5 Then
            tbwizarddesc.Text = " Click Finish to save the task details."

        End If
    End Sub

    ''' <summary>
    ''' Looks up the stored schedule for strTaskName and returns it through the ByRef interval, unit
    ''' and startup arguments. Errors are logged and not rethrown.
    ''' </summary>
    Public Sub FindScheduleInterval(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef strIntervals As Integer, ByRef strUnits As String, ByRef startup As String)
        Dim blnSuccess As Boolean
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing

        Dim strTableName As String
        Dim strCondition As String
        Dim blnOpenRecordSet As Boolean
        Dim strBackEndDatabaseType As String

        strTableName = String.Empty
        strCondition = String.Empty
        blnSuccess = False
        blnOpenRecordSet = False
        strBackEndDatabaseType = String.Empty

        Try
            ' Back end 1 puts "MonitorInfo" before the table name; back end 0 uses the bare name
            ' after the prefix from GetSQLTablesName.
            If ADConnectionManager.BackEndDatabase = 1 Then

                strBackEndDatabaseType = "MonitorInfo"
            End If

            ' The prefix, optional "MonitorInfo" and table name are wrapped in one pair of
            ' brackets. With an empty prefix on back end 1 this is
            ' "[MonitorInfotblScheduleInterval]".
            strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strBackEndDatabaseType & "tblScheduleInterval" & "]"
            strCondition = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)

            ' Back end 0 uses an ADODB connection opened through mGloblive, and back end 1 uses
            ' mGlob.OpenDBConnectionEx. Any other value leaves blnSuccess False, so nothing is
            ' read.
            If ADConnectionManager.BackEndDatabase = 0 Then
                cn = CreateObject("ADODB.Connection")
                blnSuccess = mGloblive.OpenConnection(cn, strDatabaseName)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                blnSuccess = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cn, strDatabaseName)
            End If

            If blnSuccess Then

                If ADConnectionManager.BackEndDatabase = 0 Then
                    rs = CreateObject("ADODB.Recordset")
                    ' A forward-only, read-only, client-side recordset is enough, because the rows
                    ' are read once in order.
                    blnOpenRecordSet = ARKWECommon.mGlob.OpenRecordSet(rs, "Select [Interval],[Unit],[IsSystemStartup] FROM" & strTableName & strCondition, cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)

                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    blnOpenRecordSet = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(cn, rs, "Select [Interval],[Unit],[IsSystemStartup] FROM" & strTableName & strCondition)

                End If

                If blnOpenRecordSet Then

                    ' Each row overwrites the outputs, so with several matching rows the last one
                    ' wins. With no rows the caller's values are left as they were.
                    While Not rs.EOF
                        ' The field value goes to an Integer output through implicit conversion,
                        ' so a non-numeric Interval would raise and be logged by the Catch below.
                        strIntervals = rs("Interval").Value
                        strUnits = rs("Unit").Value
                        startup = rs("IsSystemStartup").Value
                        rs.MoveNext()
                    End While

                End If

            End If


        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err().Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "FindScheduleInterval")
        End Try

    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Appends the nine fixed counter categories (four host, five VM) to the caller's list in
    ''' display order. The list is not cleared first, so a second call adds duplicates.
    ''' </summary>
    Private Sub InitalCounter(ByRef strCounter As List(Of String))
        Try
            strCounter.Add("Host Memory")
            strCounter.Add("Host Processor")
            strCounter.Add("Host Network")
            strCounter.Add("Host Storage")
            strCounter.Add("VM Memory")
            strCounter.Add("VM Processor")
            strCounter.Add("VM Network")
            strCounter.Add("VM Storage")
            strCounter.Add("VM Summary")

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err().Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "InitalCounter")
        End Try
    End Sub
End Class
