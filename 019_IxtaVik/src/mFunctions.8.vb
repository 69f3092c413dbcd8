' Binds to a WMI namespace on a remote host in three variants of one routine, each optionally
' pinging the host first and then calling WMIOpenObjectEx. Results go back through ByRef
' parameters: the bound object, the ping flag, the connection status, whether credentials were
' registered with the connection manager, and a two-element error array with a code at index 0 and
' text at index 1. When the bind fails and a window handle is given, ConnectToComputer_TEmp and
' ConnectToComputer_WMIRegistry read stored credentials from the late-bound connection manager.
' They may then show the ConnectTo dialog and pass the entered credentials to
' AddUserContextInfoOfDomainToConnMGR. Every variant logs runtime errors through WriteToLog and
' returns the connected flag as it stood when the error occurred.
Imports IxtaVik
Imports System.DirectoryServices.AccountManagement
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports ARKWECommon
Imports ARKWECommon.modPublic
Imports ARKWECommon.modCommon
Imports ARKWECommon.mGlob
Imports System.DirectoryServices

Partial Module mFunctions

    ''' <summary>
    ''' Returns the bind result, or True when the dialog path sets blnConnected;
    ''' ConnectionStatusValue is read as the fallback status and written only on the dialog path.
    ''' </summary>
    Public Function ConnectToComputer_TEmp(ByRef objConnMGR As Object, _
                                           ByVal strDomainName As String, _
                                           ByVal strHostName As String, _
                                           ByVal strWMINameSpace As String, _
                                           ByVal strUserName As String, _
                                           ByVal strPassword As String, _
                                           ByRef objBindedObjectReference As Object, _
                                           ByRef blnCanPingHost As Boolean, _
                                           ByVal lngWndHandle As Integer, _
                                           ByRef ConnectionStatusValue As ConnectionStatus, _
                                           ByRef blnConnectionObjectAdded As Boolean, _
                                           ByRef varErrorInfo As Object) As Boolean

        ' A runtime error anywhere, including the late-bound calls on objConnMGR and the
        ' connection info object, jumps to PROC_ERR, so ByRef outputs may be left partly updated.
        On Error GoTo PROC_ERR

        Dim blnConnected As Boolean
        Dim lngStatus As Integer
        Dim objConnectionInfo As Object
        Dim intDomainIndex As Integer
        Dim userName As String
        Dim password As String
        Dim errorMessage As String
        Dim connectionStatusValueTemp As ConnectionStatus
        blnConnected = False
        intDomainIndex = -1
        ' Seeding from the caller's status means that, when the manager holds no entry for the
        ' domain, the caller's value alone decides whether the dialog is shown.
        connectionStatusValueTemp = ConnectionStatusValue
        ' Reset on entry so the flag is True only when this call itself registered credentials.
        blnConnectionObjectAdded = False
        'do ping
        If blnCanPingHost Then
            ' IsHostAvailable replaces the ping flag with its result and writes an index by
            ' reference; without a ping the index stays at -1.
            blnCanPingHost = IsHostAvailable(strHostName, intDomainIndex, varErrorInfo)
            If Not blnCanPingHost Then
                If Not IsNothing(varErrorInfo) Then
                    WriteToLog(varErrorInfo(0), varErrorInfo(1) & " - pinged " & strHostName, "DataCom-mFunctions", "ConnectToComputer")
                    ' Cleared after logging so the ping failure is not handed back to the caller
                    ' as if it came from the bind.
                    varErrorInfo = Nothing
                End If
            End If
        End If

        ' Binding runs whenever blnCanPingHost is False, either because no ping was requested or
        ' because it failed, or when the ping left the index at 0. For example, a successful ping
        ' that sets the index to 3 skips the bind and reports code 3.
        If (Not blnCanPingHost) Or (intDomainIndex = 0) Then
            'bind object if ping OK or ping not enabled
            blnConnected = WMIOpenObjectEx(strHostName, strWMINameSpace, strUserName, strPassword, objBindedObjectReference, varErrorInfo)
            ' The handle is only tested against zero; a zero handle keeps the call silent and
            ' returns the plain bind result.
            If lngWndHandle <> 0 Then
                If Not (blnConnected) Then
                    If Not IsNothing(varErrorInfo) Then
                        If (varErrorInfo(0) = -2147024896) Or (varErrorInfo(0) = -2147217405) Or -2147024896 Then
                            If objConnMGR IsNot Nothing Then
                                ' GetConnectionObject fills objConnectionInfo by reference; the
                                ' stored status, user name and password are copied out and the
                                ' object is released before a new one may be built.
                                If objConnMGR.GetConnectionObject(strDomainName, objConnectionInfo) Then
                                    connectionStatusValueTemp = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyConnectionStatus)
                                    userName = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyUserName)
                                    password = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyPassword)
                                    'add the info to the connect dlg and run it
                                    objConnectionInfo = Nothing
                                End If
                                ' The dialog appears only for NotConnected, whether that status
                                ' came from the manager's entry or from the caller's value.
                                If connectionStatusValueTemp = ConnectionStatus.ConMGRConnectionStatusNotConnected Then
                                    ' A fresh ConnectAsInfo carries the domain and host into the
                                    ' dialog. The dialog writes its results back into the same
                                    ' object, and they are read after the modal call returns.
                                    objConnectionInfo = New ConnectAsInfo
                                    objConnectionInfo.SetInfo(ConMGRProperty.ConMGRPropertyDomainName, strDomainName)
                                    objConnectionInfo.SetInfo(ConMGRProperty.ConMGRPropertyHostName, strHostName)
                                    Dim f1 As New ConnectTo
                                    f1.ConnectAsInfoObject = objConnectionInfo
                                    f1.ShowDialog()
                                    If objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyLoginCanceled) = False Then
                                        userName = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyUserName)
                                        password = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyPassword)
                                        'add the info to the connect dlg and run it
                                        errorMessage = AddUserContextInfoOfDomainToConnMGR(objConnMGR, strDomainName, strHostName, userName, password, ConnectionStatus.ConMGRConnectionStatusConnected)
                                        If Not (ISEmpty(errorMessage)) Then
                                            blnConnectionObjectAdded = True
                                            ConnectionStatusValue = ConnectionStatus.ConMGRConnectionStatusConnected
                                            blnConnected = True
                                        End If
                                    Else
                                        ' On cancel, the dialog's last connection error decides
                                        ' between NotConnected with the dialog's own error text
                                        ' and Cancelled.
                                        lngStatus = objConnectionInfo.GetInfo(ConMGRProperty.ConMgrPropertyLastConnectionError)
                                        If (lngStatus <> 0) Then
                                            ' Only this one code keeps the dialog's error
                                            ' description; any other nonzero code falls through to
                                            ' the cancel message below.
                                            If (lngStatus = -2147221164) Then
                                                ConnectionStatusValue = ConnectionStatus.ConMGRConnectionStatusNotConnected
                                                ReDim varErrorInfo(1)
                                                varErrorInfo(0) = lngStatus
                                                varErrorInfo(1) = objConnectionInfo.GetInfo(ConMGRProperty.ConMgrPropertyLastConnectionErrorDesc)
                                            Else
                                                ConnectionStatusValue = ConnectionStatus.ConMGRConnectionStatusCancelled
                                                ReDim varErrorInfo(1)
                                                varErrorInfo(0) = 1223S
                                                varErrorInfo(1) = "The operation was canceled by the user."
                                            End If
                                        Else
                                            ' A zero error code is treated the same as a plain
                                            ' cancel: status Cancelled, code 1223 and the fixed
                                            ' cancel text.
                                            ConnectionStatusValue = ConnectionStatus.ConMGRConnectionStatusCancelled
                                            ReDim varErrorInfo(1)
                                            varErrorInfo(0) = 1223S
                                            varErrorInfo(1) = "The operation was canceled by the user."
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' Reached only when a requested ping succeeded but left a nonzero index, which becomes
            ' the error code at index 0.
            blnConnected = False
            ReDim varErrorInfo(1)
            varErrorInfo(0) = intDomainIndex
            varErrorInfo(1) = "Unable to Bind to computer"
        End If

' Both normal flow and the error handler end here, so the info object is always released and the
' function always returns blnConnected.
PROC_EXIT:
        objConnectionInfo = Nothing
        ConnectToComputer_TEmp = blnConnected
        Exit Function

PROC_ERR:
        ' Resume PROC_EXIT clears the error state and returns False unless blnConnected had
        ' already been set True before the failure.
        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "ConnectToComputer_Temp")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Uses the same ping-then-bind sequence but never opens a dialog or touches the connection
    ''' manager, so the result depends only on the ping and on WMIOpenObjectEx.
    ''' blnConnectionObjectAdded is always False on return.
    ''' </summary>
    Public Function ConnectToComputer(ByRef objConnMGR As Object, _
                                      ByVal strDomainName As String, _
                                      ByVal strHostName As String, _
                                      ByVal strWMINameSpace As String, _
                                      ByVal strUserName As String, _
                                      ByVal strPassword As String, _
                                      ByRef objBindedObjectReference As Object, _
                                      ByRef blnCanPingHost As Boolean, _
                                      ByVal lngWndHandle As Integer, _
                                      ByRef ConnectionStatusValue As ConnectionStatus, _
                                      ByRef blnConnectionObjectAdded As Boolean, _
                                      ByRef varErrorInfo As Object) As Boolean

        On Error GoTo PROC_ERR

        Dim blnConnected As Boolean
        Dim objConnectionInfo As Object
        Dim strUserNameTemp As String
        Dim strPasswordTemp As String
        Dim intHostAvailable As Integer
        strUserNameTemp = String.Empty
        strPasswordTemp = String.Empty
        blnConnected = False
        ' Starting at -1 means that, with the ping disabled, the index test below fails and the
        ' bind runs only because blnCanPingHost is False.
        intHostAvailable = -1
        blnConnectionObjectAdded = False
        'do ping
        If blnCanPingHost Then
            blnCanPingHost = IsHostAvailable(strHostName, intHostAvailable, varErrorInfo)
            If Not blnCanPingHost Then
                If Not IsNothing(varErrorInfo) Then
                    WriteToLog(varErrorInfo(0), varErrorInfo(1) & " - pinged " & strHostName, "DataCom-mFunctions", "ConnectToComputer")
                    varErrorInfo = Nothing
                End If
            End If
        End If

        ' Same rule as in ConnectToComputer_TEmp: a successful ping must leave the index at 0 for
        ' the bind to run.
        If (Not blnCanPingHost) Or (intHostAvailable = 0) Then
            'bind object if ping OK or ping not enabled
            blnConnected = WMIOpenObjectEx(strHostName, strWMINameSpace, strUserName, strPassword, objBindedObjectReference, varErrorInfo)
            If lngWndHandle <> 0 Then
                If Not (blnConnected) Then
                    If Not IsNothing(varErrorInfo) Then
                        If (varErrorInfo(0) = -2147024896) Or (varErrorInfo(0) = -2147217405) Or -2147024896 Then
                        End If
                    End If
                End If
            End If
        Else
            blnConnected = False
            ' Builds a fresh two-element array, replacing whatever the ping stored in the error
            ' info.
            ReDim varErrorInfo(1)
            varErrorInfo(0) = intHostAvailable
            varErrorInfo(1) = "Unable to Bind to computer"
        End If

PROC_EXIT:
        objConnectionInfo = Nothing
        ConnectToComputer = blnConnected
        Exit Function

PROC_ERR:
        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "ConnectToComputer")
        Resume PROC_EXIT
    End Function


    ''' <summary>
    ''' Follows ConnectToComputer_TEmp but parents the credential dialog to currentowner. It also
    ''' reports an already Connected manager entry through blnConnectionObjectAdded without showing
    ''' the dialog.
    ''' </summary>
    Public Function ConnectToComputer_WMIRegistry(ByRef objConnMGR As Object, _
                                                 ByVal strDomainName As String, _
                                                 ByVal strHostName As String, _
                                                 ByVal strWMINameSpace As String, _
                                                 ByVal strUserName As String, _
                                                 ByVal strPassword As String, _
                                                 ByRef objBindedObjectReference As Object, _
                                                 ByRef blnCanPingHost As Boolean, _
                                                 ByVal lngWndHandle As Integer, _
                                                 ByRef ConnectionStatusValue As ConnectionStatus, _
                                                 ByRef blnConnectionObjectAdded As Boolean, _
                                                 ByRef varErrorInfo As Object, _
                                                 Optional currentowner As System.Windows.Forms.Form = Nothing) As Boolean

        On Error GoTo PROC_ERR

        Dim blnConnected As Boolean
        Dim lngStatus As Integer
        Dim objConnectionInfo As Object
        Dim intDomainIndex As Integer
        Dim userName As String
        Dim password As String
        Dim errorMessage As String
        Dim connectionStatusValueTemp As ConnectionStatus
        blnConnected = False
        intDomainIndex = -1
        ' The caller's status is the fallback whenever the manager has no entry for strDomainName.
        connectionStatusValueTemp = ConnectionStatusValue
        blnConnectionObjectAdded = False
        'do ping
        If blnCanPingHost Then
            blnCanPingHost = IsHostAvailable(strHostName, intDomainIndex, varErrorInfo)
            If Not blnCanPingHost Then
                If Not IsNothing(varErrorInfo) Then
                    WriteToLog(varErrorInfo(0), varErrorInfo(1) & " - pinged " & strHostName, "DataCom-mFunctions", "ConnectToComputer")
                    varErrorInfo = Nothing
                End If
            End If
        End If

        ' Example: if the ping is disabled, the index stays at -1 and the bind still runs; if the
        ' ping succeeds with an index of 2, the function returns False with code 2.
        If (Not blnCanPingHost) Or (intDomainIndex = 0) Then
            'bind object if ping OK or ping not enabled
            blnConnected = WMIOpenObjectEx(strHostName, strWMINameSpace, strUserName, strPassword, objBindedObjectReference, varErrorInfo)
            If lngWndHandle <> 0 Then
                If Not (blnConnected) Then
                    If Not IsNothing(varErrorInfo) Then
                        If (varErrorInfo(0) = -2147024896) Or (varErrorInfo(0) = -2147217405) Or -2147024896 Then
                            If objConnMGR IsNot Nothing Then
                                If objConnMGR.GetConnectionObject(strDomainName, objConnectionInfo) Then
                                    connectionStatusValueTemp = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyConnectionStatus)
                                    userName = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyUserName)
                                    password = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyPassword)
                                    'add the info to the connectg dlg and run it
                                    objConnectionInfo = Nothing
                                End If
                                If connectionStatusValueTemp = ConnectionStatus.ConMGRConnectionStatusNotConnected Then
                                    objConnectionInfo = New ConnectAsInfo
                                    objConnectionInfo.SetInfo(ConMGRProperty.ConMGRPropertyDomainName, strDomainName)
                                    objConnectionInfo.SetInfo(ConMGRProperty.ConMGRPropertyHostName, strHostName)
                                    Dim f1 As New ConnectTo
                                    f1.ConnectAsInfoObject = objConnectionInfo
                                    ' With currentowner left as Nothing this behaves like the
                                    ' parameterless ShowDialog call.
                                    f1.ShowDialog(currentowner)

                                    If objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyLoginCanceled) = False Then
                                        userName = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyUserName)
                                        password = objConnectionInfo.GetInfo(ConMGRProperty.ConMGRPropertyPassword)
                                        'add the info to the connect dlg and run it
                                        errorMessage = AddUserContextInfoOfDomainToConnMGR(objConnMGR, strDomainName, strHostName, userName, password, ConnectionStatus.ConMGRConnectionStatusConnected)
                                        If Not (ISEmpty(errorMessage)) Then
                                            ' blnConnectionObjectAdded and the Connected status
                                            ' are set together, so a caller can rely on both after
                                            ' a dialog login.
                                            blnConnectionObjectAdded = True
                                            ConnectionStatusValue = ConnectionStatus.ConMGRConnectionStatusConnected
                                            blnConnected = True
                                        End If
                                    Else
                                        lngStatus = objConnectionInfo.GetInfo(ConMGRProperty.ConMgrPropertyLastConnectionError)
                                        If (lngStatus <> 0) Then
                                            If (lngStatus = -2147221164) Then
                                                ConnectionStatusValue = ConnectionStatus.ConMGRConnectionStatusNotConnected
                                                ReDim varErrorInfo(1)
                                                varErrorInfo(0) = lngStatus
                                                varErrorInfo(1) = objConnectionInfo.GetInfo(ConMGRProperty.ConMgrPropertyLastConnectionErrorDesc)
                                            Else
                                                ConnectionStatusValue = ConnectionStatus.ConMGRConnectionStatusCancelled
                                                ReDim varErrorInfo(1)
                                                varErrorInfo(0) = 1223S
                                                varErrorInfo(1) = "The operation was canceled by the user."
                                            End If
                                        Else
                                            ConnectionStatusValue = ConnectionStatus.ConMGRConnectionStatusCancelled
                                            ReDim varErrorInfo(1)
                                            varErrorInfo(0) = 1223S
                                            varErrorInfo(1) = "The operation was canceled by the user."
                                        End If
                                    End If
                                ElseIf connectionStatusValueTemp = ConnectionStatus.ConMGRConnectionStatusConnected Then

                                    blnConnectionObjectAdded = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            blnConnected = False
            ' The error array is rebuilt here, so a caller always gets a code and a message when
            ' the bind is skipped.
            ReDim varErrorInfo(1)
            varErrorInfo(0) = intDomainIndex
            varErrorInfo(1) = "Unable to Bind to computer"
        End If

PROC_EXIT:
        objConnectionInfo = Nothing
        ConnectToComputer_WMIRegistry = blnConnected
        Exit Function

PROC_ERR:
        ' The log entry uses the routine name "ConnectToComputer", so failures from this variant
        ' and from ConnectToComputer are logged under the same name.
        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "ConnectToComputer")
        Resume PROC_EXIT
    End Function
End Module
