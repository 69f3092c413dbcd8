Imports Hyper_V_Suite_Common

Partial Public Class VMSnapshotsInfo

    ''' <summary>
    ''' Show All for a whole host: the single-VM routine runs once for each VM of mstrHostName,
    ''' with mstrVMName set to that VM, until the collection is cancelled.
    ''' </summary>
    Private Sub ShowAllMode_Host(ByVal strDatabaseName As String)
        Dim strWinVersion As String
        Dim dicVMState As Dictionary(Of String, String)
        Try
            strWinVersion = HostUtilities.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
            dicVMState = HostUtilities.GetVMState(mstrHostName, mstrUserName, mstrPassword, strWinVersion, "", Nothing)
            If dicVMState Is Nothing Then Exit Sub
            For Each strVMName As String In dicVMState.Keys
                If mblnReportCollectionCanceled Then Exit For
                mstrVMName = strVMName
                GetSnapshotsAllInfoForVM(strDatabaseName)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "ShowAllMode_Host")
        End Try
    End Sub

End Class
