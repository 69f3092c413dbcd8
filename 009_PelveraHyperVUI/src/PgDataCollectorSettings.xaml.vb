' Code-behind for a WPF page that gathers a task schedule and an interval with units. The schedule
' combo's handler shows the matching detail frame and turns the start time and Advanced button on
' or off, and the interval combo's handler sets the numeric range and the Units text. Start time,
' start date and month choices go into objScheduleInfo, which the advanced and months dialogs also
' receive. The up-down lists have no items to select until PageLoaded has filled them.
Imports System.Windows.Controls

Public Class PgDataCollectorSettings
    ''' <summary>
    ''' Shared schedule state: the start-time and start-date handlers write into it, and both
    ''' dialogs below are handed it.
    ''' </summary>
    Public objScheduleInfo As New ScheduleInfo
    Private m_UserPassword As String
    Private m_Units As String
    Private m_Interval As Integer

    ' The page's one frequency combo and one start time, under the other names the wizard reads them by.
    Friend ReadOnly Property cmbFrequency As ComboBox
        Get
            Return cboScheduleTask
        End Get
    End Property
    Friend ReadOnly Property cmbTask As ComboBox
        Get
            Return cboScheduleTask
        End Get
    End Property
    Friend ReadOnly Property cboRepeatSchedule As ComboBox
        Get
            Return cboScheduleTask
        End Get
    End Property
    Friend ReadOnly Property txtStartTime As System.Windows.Forms.DateTimePicker
        Get
            Return dtpStartTime
        End Get
    End Property

    Public Property [userPassword]() As String
        Get
            userPassword = m_UserPassword
        End Get
        Set(ByVal value As String)
            m_UserPassword = value
        End Set
    End Property

    Public Property Units() As String
        Get
            Units = m_Units
        End Get
        Set(ByVal value As String)
            m_Units = value
        End Set
    End Property

    Public Property Intervals() As Integer
        Get
            Intervals = m_Interval
        End Get
        Set(ByVal value As Integer)
            m_Interval = value
        End Set
    End Property

    ''' <summary>
    ''' Each frame is visible only for its own index, for example index 5 shows FrmScheduleInfo4 and
    ''' hides the rest, so indices 4 and 6 show no frame. Hidden keeps the frames' layout space, so
    ''' the page does not reflow.
    ''' </summary>
    Private Sub CboScheduleTaskSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboScheduleTask.SelectionChanged

        If Me.cboScheduleTask.SelectedIndex = 0 Then
            Me.FrmScheduleInfo0.Visibility = System.Windows.Visibility.Visible
        Else
            Me.FrmScheduleInfo0.Visibility = System.Windows.Visibility.Hidden
        End If

        If Me.cboScheduleTask.SelectedIndex = 1 Then
            Me.FrmScheduleInfo1.Visibility = System.Windows.Visibility.Visible
        Else
            Me.FrmScheduleInfo1.Visibility = System.Windows.Visibility.Hidden
        End If

        If Me.cboScheduleTask.SelectedIndex = 2 Then
            Me.FrmScheduleInfo2.Visibility = System.Windows.Visibility.Visible
        Else
            Me.FrmScheduleInfo2.Visibility = System.Windows.Visibility.Hidden
        End If

        If Me.cboScheduleTask.SelectedIndex = 3 Then
            Me.FrmScheduleInfo3.Visibility = System.Windows.Visibility.Visible
        Else
            Me.FrmScheduleInfo3.Visibility = System.Windows.Visibility.Hidden
        End If

        If Me.cboScheduleTask.SelectedIndex = 5 Then
            Me.FrmScheduleInfo4.Visibility = System.Windows.Visibility.Visible
        Else
            Me.FrmScheduleInfo4.Visibility = System.Windows.Visibility.Hidden
        End If

        ' Indices 0 to 3 turn on the start time and Advanced button, and 4 to 6 turn them off; any
        ' other index, such as -1 when nothing is selected, leaves both as they were.
        Select Case Me.cboScheduleTask.SelectedIndex
            Case 0, 1, 2, 3
                Me.dtpStartTime.Enabled = True
                Me.cmdAdvanced.IsEnabled = True
            Case 4, 5, 6
                Me.dtpStartTime.Enabled = False
                Me.cmdAdvanced.IsEnabled = False
        End Select

    End Sub

    Private Sub PageLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not IsNothing(userPassword) Then
            If userPassword.Trim() <> String.Empty Then
            End If
        End If
        ' Int16 is wide enough for every bound used here, the largest being 999.
        Dim intMinCounter As Int16
        For intMinCounter = 1 To 31
            UDMonthDay.Items.Add(intMinCounter.ToString())
        Next
        Me.UDMonthDay.SelectedItem = Me.UDMonthDay.Items.Item(0)

        Dim intCounter As Int16
        For intCounter = 1 To 999
            UDDay.Items.Add(intCounter.ToString())
            UDWeek.Items.Add(intCounter.ToString())
        Next
        Me.UDDay.SelectedItem = Me.UDDay.Items.Item(0)
        Me.UDWeek.SelectedItem = Me.UDWeek.Items.Item(0)
        ' The minutes list starts at 10, so its first and default entry is "10", not "1".
        For intCounter = 10 To 999
            UDMin.Items.Add(intCounter.ToString())
        Next
        Me.UDMin.SelectedItem = Me.UDMin.Items.Item(0)

        ' Clearing and refilling leaves the month-day list with exactly the 31 entries "1" to
        ' "31", with "1" selected.
        UDMonthDay.Items.Clear()
        For intMinCounter = 1 To 31
            UDMonthDay.Items.Add(intMinCounter.ToString())
        Next
        Me.UDMonthDay.SelectedItem = Me.UDMonthDay.Items.Item(0)
    End Sub

    Private Sub btnadvncd(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAdvanced.Click
        Dim objfrmADTaskSetting As New frmADTaskSetting
        ' The dialog gets the page's schedule object and is shown modally, and unlike the months
        ' dialog, nothing is read back from it afterwards.
        objfrmADTaskSetting.m_AdvTaskInfo = objScheduleInfo
        objfrmADTaskSetting.ShowDialog()
        objfrmADTaskSetting = Nothing
    End Sub

    Private Sub BtnMonthsClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMonths.Click
        Dim objfrmMonthsSelection As New frmMonthsSelection
        objfrmMonthsSelection.m_TaskMonthsSel = objScheduleInfo
        objfrmMonthsSelection.ShowDialog()
        ' After the modal dialog closes, whatever it left in m_TaskMonthsSel replaces the page's
        ' schedule object.
        objScheduleInfo = objfrmMonthsSelection.m_TaskMonthsSel
    End Sub

    ''' <summary>
    ''' Choosing the "the" option turns on the week and weekday combos, and clearing it turns them
    ''' off, so at most one monthly mode is editable at a time.
    ''' </summary>
    Private Sub RdoMonthTheChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optThe.Checked
        Me.cboWeek.IsEnabled = True
        Me.cboday.IsEnabled = True
        Me.lblMonth.IsEnabled = True
    End Sub

    Private Sub RdoMonthTheUnchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optThe.Unchecked
        Me.cboWeek.IsEnabled = False
        Me.cboday.IsEnabled = False
        Me.lblMonth.IsEnabled = False
    End Sub


    Private Sub RdoMonthChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optDay.Checked
        Me.UDMonthDay.IsEnabled = True
        Me.lblMonthDay.IsEnabled = True
    End Sub

    Private Sub RdoMonthUnChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optDay.Unchecked
        Me.UDMonthDay.IsEnabled = False
        Me.lblMonthDay.IsEnabled = False
    End Sub

    Private Sub NumericUpDown1ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpNumericValue.ValueChanged
        ' Keeps Intervals in step with the numeric control, with the value converted implicitly to
        ' Integer.
        Me.Intervals = Me.dtpNumericValue.Value
    End Sub

    Private Sub DtpStartTimeValueChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpStartTime.ValueChanged
        ' The 24-hour "HH:mm" format stores, for example, 2:05 PM as "14:05".
        objScheduleInfo.m_strStartTime = Me.dtpStartTime.Value.ToString("HH:mm")
    End Sub

    Private Sub btnShowClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim x1 As New ToolTip
        x1.Content = "HI"
        x1.IsOpen = True


    End Sub

    Private Sub cmbUnits_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboInterval.SelectionChanged
        ' Index 0 allows 1 to 60 and indices 1 and 2 allow 1 to 24, each resetting the value to 1
        ' after the bounds are set; other indices keep the current range.
        Select Case Me.cboInterval.SelectedIndex
            Case 0
                Me.dtpNumericValue.Minimum = 1
                Me.dtpNumericValue.Maximum = 60
                Me.dtpNumericValue.Value = 1
            Case 1
                Me.dtpNumericValue.Minimum = 1
                Me.dtpNumericValue.Maximum = 24
                Me.dtpNumericValue.Value = 1
            Case 2
                Me.dtpNumericValue.Minimum = 1
                Me.dtpNumericValue.Maximum = 24
                Me.dtpNumericValue.Value = 1
        End Select

        ' Units takes the text content of the chosen ComboBoxItem.
        Dim selectedItem As ComboBoxItem = Me.cboInterval.SelectedValue
        Me.Units = selectedItem.Content
    End Sub


    Private Sub DatePickerMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkStartUp.Checked, chkStartUp.Unchecked
        ' Checking or unchecking chkStartUp opens the RunStartup popup.
        Me.RunStartup.IsOpen = True
    End Sub

    Private Sub DatePicker2SelectedDateChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            ' When no date is selected or the text cannot be converted, the exception is caught
            ' and m_strStartDate keeps its previous value.
            Dim date1 As String = Me.DtpOnce.SelectedDate.ToString
            objScheduleInfo.m_strStartDate = CDate(date1)
        Catch ex As Exception

        End Try
    End Sub


    Private Sub ImgOpenMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' Opening on mouse enter and closing on mouse leave keeps RunStartup open only while the
        ' pointer is over the image.
        Me.RunStartup.IsOpen = True
    End Sub

    Private Sub ImgOpenMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Me.RunStartup.IsOpen = False
    End Sub


End Class
