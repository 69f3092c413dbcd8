Imports System.Data.OleDb
Imports System.Data.SqlClient

' Helpers of the live report: the instance names a counter table holds for the period on show,
' the refresh period, and the panels shown once the data is in.
Partial Public Class LiveReport

    ''' <summary>
    ''' Runs strQuery (one column, e.g. [Instance Name]) on the collector store of strTable and adds
    ''' each distinct, non-empty value to lstNames.
    ''' </summary>
    Private Sub LiveBackEndInstanceNames(ByVal strDataSource As String, ByVal strTable As String, ByRef lstNames As List(Of String), ByVal strQuery As String)
        Dim con As OleDbConnection = Nothing
        Dim sqlCon As SqlConnection = Nothing
        Dim dt As New DataTable
        Try
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                If Not mGlob.OpenOLEDBConnection(con, strDataSource) Then Exit Sub
                Using da As New OleDbDataAdapter(strQuery, con)
                    da.Fill(dt)
                End Using
            Else
                If Not Hyper_V_Suite_Common.mGlob.OpenSQLConnection(sqlCon, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) Then Exit Sub
                Using da As New SqlDataAdapter(strQuery, sqlCon)
                    da.Fill(dt)
                End Using
            End If
            For Each row As DataRow In dt.Rows
                If Not IsDBNull(row(0)) AndAlso CStr(row(0)) <> "" AndAlso Not lstNames.Contains(CStr(row(0))) Then lstNames.Add(CStr(row(0)))
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, strSourceFile, "LiveBackEndInstanceNames " & strTable)
        Finally
            If con IsNot Nothing Then mGlob.CloseOLEDBConnection(con)
            If sqlCon IsNot Nothing Then Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sqlCon, True)
        End Try
    End Sub

    ''' <summary>The refresh period of the schedule in milliseconds: 5 and "Minutes" give 300000.</summary>
    Private Sub GetValueForTimePeriod(ByVal intInterval As Integer, ByVal strUnit As String, ByRef dblMilliseconds As Double)
        Select Case strUnit
            Case "Seconds" : dblMilliseconds = intInterval * 1000.0
            Case "Minutes" : dblMilliseconds = intInterval * 60000.0
            Case "Hours" : dblMilliseconds = intInterval * 3600000.0
        End Select
    End Sub

    ''' <summary>The loading note goes once the hosts and VMs are in.</summary>
    Private Sub ShowHide()
        Loadingtxt.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>With only virtual machines monitored, their tab comes to the front.</summary>
    Private Sub AutoAssignVMLastSelectedCounter()
        If DHost.Count = 0 AndAlso DVM.Count > 0 Then tabControlhostandvm.SelectedItem = tbtmParentVM
    End Sub

    ''' <summary>The VM summary list shows only when VM summary counters are monitored.</summary>
    Private Sub UpdateGrpVMSummaryVisibility()
        lstv2.Visibility = If(lstVMSummary.Count > 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

End Class
