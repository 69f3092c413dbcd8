Imports System.Windows
Imports Pelvera.Windows.Application.UI

Partial Public Class AddHost

    ''' <summary>
    ''' Checks the sign-in entered for the new host (the dialogs of ValidateContextDetails), then
    ''' adds the host through the status updater, whose ProcessStart does the connecting.
    ''' </summary>
    Private Sub ValidateHostDetails()
        If Not ValidateContextDetails() Then Exit Sub
        objStatusUpdater.StartProcess(Nothing, "AddHost", Nothing)
    End Sub

    ''' <summary>
    ''' "AddHost": a host that answers as a Hyper-V host is saved in the connection table and the
    ''' connection file; any other is reported and not added.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Try
            Select Case e.ProcessName
                Case "AddHost"
                    objStatusUpdater.OnProcessStatusUpdate("Connecting to '" & strNewHostName & "'...")
                    If IsHostingComputerSystem(strNewHostName, strNewUserName, strNewPassword, "", blnIsConnectAsProviderCredentialForNewHost) Then
                        AddHostIntoConnectionTable(strNewHostName, strNewUserName, strNewPassword, blnIsConnectAsProviderCredentialForNewHost, blnIsStoreCredentialInProfileForNewHost)
                        mGlob.WriteExistingConnection(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"))
                    Else
                        Dispatcher.Invoke(Sub() MessageBox.Show("'" & strNewHostName & "' is not a Hyper-V host, or it cannot be reached with the given credentials.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Error))
                    End If
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "objStatusUpdater_ProcessStart")
        End Try
    End Sub

End Class
