Imports System.Windows

''' <summary>
''' Check Names of the delivery page: every ";"-separated entry of the To box that is not a mail
''' address is looked up in the directory and replaced by the mail address found there.
''' </summary>
Partial Public Class pgExport

    Private Sub btncheckname_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim lstAddresses As New List(Of String)
        Dim ADObject As Pelvera.DirectoryServices.ActiveDirectory = Nothing
        Try
            For Each strEntry As String In txtToAddress.Text.Split(";"c)
                Dim strAddress As String = strEntry.Trim()
                If strAddress = "" Then Continue For
                If Not strAddress.Contains("@") Then
                    Dim strFound As String = String.Empty
                    If ADObject Is Nothing Then ADObject = New Pelvera.DirectoryServices.ActiveDirectory("Pelvera HyperV Management Suite", "ARKWEHyper-V", CurrentPath("ARKWEHyperVErrorLog.Log", True))
                    ADObject.GetEMailAddressForADObjects(strAddress, strFound)
                    If Not String.IsNullOrEmpty(strFound) Then strAddress = strFound
                End If
                lstAddresses.Add(strAddress)
            Next
            txtToAddress.Text = String.Join(";", lstAddresses)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "pgExport", "btncheckname_Click")
        End Try
    End Sub

End Class
