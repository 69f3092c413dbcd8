Imports System.Windows

''' <summary>
''' The connection test of the connection manager page: the Connect button binds to the selected
''' domain with the user's stored profile and records the outcome in the connection table.
''' </summary>
Partial Public Class pgConMGR

    Private Sub ShowProcessStatusForWPFUI(ByVal strJob As String, ByVal strDomain As String, ByVal strUser As String, ByRef blnStatus As Boolean)
        Dim strPassword As String = String.Empty
        Dim strError As String = String.Empty
        Dim strServer As String = String.Empty
        Try
            If ProfileManagment.IsProfileExists(strUser) Then strPassword = ProfileManagment.GetPasswordForProfile(strUser)
            blnStatus = ADConnectionManager.MakeDomainBindingForPopupWindow(strDomain, strUser, strPassword, strError, False, strServer, False)
            For Each dr As DataRow In ADConnectionManager.ConnectionTable.Select("[Domain Name] = '" & strDomain.Replace("'", "''") & "'")
                dr("Connection Status") = IIf(blnStatus, "Connected", "Not Connected")
            Next
            If Not blnStatus AndAlso Not String.IsNullOrEmpty(strError) Then
                MessageBox.Show(strError, Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "pgConMGR", strJob)
        End Try
    End Sub

End Class
