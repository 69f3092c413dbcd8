' Collects a domain or host name, an account name and a password, checks them, then connects and
' records the connection. The OK click validates the fields and asks the Updater to start a named
' process. The Updater's ProcessStart event lands in MakeConnection, which routes by that name to
' the domain or host connect method. Each connect method binds with the credentials, updates the
' stored profile, makes sure the ConnectionDetails.xml settings file exists and saves the
' connection. It closes the dialog with OK only when every step succeeds, and IsHost picks the
' labels, the banner and which path runs.
Imports Pelvera.Windows.Application.Security
Imports Pelvera.Windows.Application.UI
Imports System.IO


Public Class frmConnectAs
    '----------------------------------------------------------------------------------------------
    'Description   : To perform connect as operations
    '----------------------------------------------------------------------------------------------


    Public Const MODULE_NAME As String = "Common-ConnectAs"
    ''' <summary>
    ''' This is the banner text for domain mode, and HOST_DESCRIPTION is the host-mode text;
    ''' frmConnectAs_Load picks between them from IsHost.
    ''' </summary>
    Public Const DESCRIPTION As String = "Specify an account name that has admin privileges to the selected " _
     & "domain. The specified credentials will be used to retrieve all host in the domain."
    Public Const HOST_DESCRIPTION As String = "Specify an account name to connect to the selected host. The " _
     & "specified credentials will be used to retrieve the list of VMs for the selected host."


    Private _IsHost As Boolean

    ''' <summary>
    ''' Declared WithEvents so MakeConnection can handle its ProcessStart event; the connect methods
    ''' also post status text through it and pass its UpdaterUI to the binding and save calls.
    ''' </summary>
    Private WithEvents Updater As New ProcessStatusUpdater(False)

    Private _mstrDomainToProcess As String = String.Empty

    Public Property IsHost() As Boolean
        Get
            Return _IsHost
        End Get
        Set(ByVal Value As Boolean)
            _IsHost = Value
        End Set
    End Property

    Public Property DomainToProcess() As String
        Get
            Return _mstrDomainToProcess
        End Get
        Set(ByVal Value As String)
            _mstrDomainToProcess = Value
        End Set
    End Property

    ''' <summary>
    ''' When validation fails, only a tip appears and the dialog stays open for correction;
    ''' exceptions are logged, not shown.
    ''' </summary>
    Private Sub cmkOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Try
            If ValidateConnectionDetails() = True Then
                If IsHost = True Then
                    ' These process names must match the Case labels in MakeConnection exactly,
                    ' because that Select has no Case Else and an unmatched name starts no
                    ' connection.
                    Updater.StartProcess(Nothing, "MakeConnectionToHost", Nothing)
                Else
                    Updater.StartProcess(Nothing, "MakeConnectionToDomain", Nothing)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmkOK_Click")
        End Try
    End Sub

    Private Sub frmConnectAs_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' IsHost is read only here at load, so it must be set before the form is shown for the
        ' labels to agree with the path the OK button takes.
        If IsHost = True Then
            lblDomain.Text = "Host Name:"
            lblBanner.Text = HOST_DESCRIPTION
        Else
            lblDomain.Text = "Domain Name:"
            lblBanner.Text = DESCRIPTION
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the name field is non-blank and ValidateContextDetails also passes;
    ''' each failed check shows a tip beside its control.
    ''' </summary>
    Private Function ValidateConnectionDetails() As Boolean
        Dim isValid As Boolean = False
        Try
            ' Trimming first means a name of only spaces counts as empty, so "   " becomes "" and
            ' the method returns False before the account checks run.
            If String.IsNullOrEmpty(lblDomainName.Text.Trim.ToString) Then
                ShowTip(StatusTip, "Enter a domain/host name.", lblDomainName, GStr_MsgCap, ToolTipIcon.Info)
                Return False
            Else
                isValid = True
            End If
            ' The account checks' result replaces the True set above, so this call decides the
            ' final value.
            If ValidateContextDetails() = True Then
                isValid = True
            Else
                isValid = False
            End If
        Catch ex As Exception
            ' After a logged exception the method returns whatever isValid held at that moment.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        End Try
        Return isValid
    End Function

    ''' <summary>
    ''' Checks the user name for presence, then its form through IsValidAccountName, then the
    ''' password, stopping at the first failure so only one tip shows at a time.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        Dim isvalid As Boolean = False
        Try
            If String.IsNullOrEmpty(txtUserName.Text.Trim.ToString) Then
                ShowTip(StatusTip, "Enter a valid user name in domain\username format.", txtUserName, GStr_MsgCap, ToolTipIcon.Info)
                Return False
            End If
            If IsValidAccountName(txtUserName.Text.Trim.ToString) = True Then
                isvalid = True
                ' The password is trimmed only for this test, so an all-space password is rejected
                ' here even though the connect methods pass the untrimmed text to the binding.
                If String.IsNullOrEmpty(txtPassword.Text.Trim.ToString) Then
                    ShowTip(StatusTip, "Password field cannot be empty.", txtPassword, GStr_MsgCap, ToolTipIcon.Info)
                    Return False
                Else
                    isvalid = True
                End If
            Else
                isvalid = False
                ShowTip(StatusTip, "Enter a valid user name in domain\username format.", txtUserName, GStr_MsgCap, ToolTipIcon.Info)
                Return False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        End Try
        Return isvalid
    End Function

    ''' <summary>
    ''' Runs when the Updater raises ProcessStart for a name given to StartProcess; it turns on a
    ''' marquee progress bar and hands off to the matching connect method.
    ''' </summary>
    Private Sub MakeConnection(ByVal o As Object, ByVal e As ProcessStartEventArgs) Handles Updater.ProcessStart
        ' Makes the connection to domain or host and saves the details in the connectiondetail.xml file.

        Updater.MarqueeStyle = True
        Updater.ShowProgressBar = True

        Select Case e.ProcessName

            Case "MakeConnectionToDomain"
                ConnectToDomainWithUpdater()

            Case "MakeConnectionToHost"
                ConnectToHostWithUpdater()
        End Select
    End Sub


    Public Sub ConnectToDomainWithUpdater()
        ' Makes the connection to domain and saves the details in the connectiondetail.xml file.
        Dim strDomainName As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim strOU As String = String.Empty
        Dim strDomainController As String = String.Empty
        Dim isForest As Boolean = False
        ''<Connection table related variables
        Dim ConnectionID As Integer = 0
        Dim DefaultConnection As Boolean = False
        Dim isSQL2005Connected As Boolean = False
        Try

            Updater.OnProcessStatusUpdate("Initializing connection...")

            Updater.OnProcessStatusUpdate("Validating...")

            strDomainName = lblDomainName.Text.Trim
            strUserName = txtUserName.Text.Trim
            ' The password is used as typed, so leading and trailing spaces are kept when it is
            ' bound, stored in the profile and saved.
            strPassword = txtPassword.Text
            ' Starts as "Not Connected" but becomes "Connected" before any save call, because the
            ' saves sit inside the binding-success branch.
            strOU = "Not Connected"

            Updater.OnProcessStatusUpdate("Connecting domain:" & Space(1) & strDomainName)

            ' When binding fails, nothing is stored or saved and the dialog stays open; any
            ' message comes from MakeBinding through the UI passed in.
            If MakeBinding(strDomainName, strUserName, strPassword, False, Updater.UpdaterUI, strDomainController, isForest) = True Then
                strOU = "Connected"

                ' isSQL2005Connected stays False in this method, so the first branch is not taken
                ' here. The profile is stored only when one already exists for this user name and
                ' the password is non-empty, and only then is the domain's temp-table entry
                ' removed.
                If isSQL2005Connected = True And Not String.IsNullOrEmpty(strPassword) Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    RemoveEntryFromTempTable(strDomainName)
                ElseIf Not String.IsNullOrEmpty(strPassword) Then
                    If ProfileManagment.IsProfileExists(strUserName) Then
                        ProfileManagment.AddProfile(strUserName, strPassword)
                        RemoveEntryFromTempTable(strDomainName)
                    End If
                End If

                Updater.OnProcessStatusUpdate("Saving connection details....")

                ' This check only ensures the settings file exists; the connection itself is
                ' written by SaveInConnectionTable.
                If CheckandCreateConnectionSettings(Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"), strDomainName, ConnectionID, DefaultConnection, strUserName, isSQL2005Connected, strOU) = True Then
                    If SaveInConnectionTable(Updater.UpdaterUI, strDomainName, strDomainController, ConnectionID, DefaultConnection, strUserName, isSQL2005Connected, strOU, strPassword, True, False) = True Then
                        ' The dialog closes with OK only when both the settings check and the save
                        ' return True; otherwise it stays open and this method reports nothing
                        ' further.
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                        Me.Close()
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToDomainWithUpdater")
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same steps as ConnectToDomainWithUpdater, with three differences:
    ''' isSQL2005Connected is True, the binding's last argument is IsDomain, and
    ''' SaveInConnectionTable gets True rather than False as its last argument.
    ''' </summary>
    Public Sub ConnectToHostWithUpdater()
        Dim strDomainName As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim strOU As String = String.Empty
        Dim strDomainController As String = String.Empty
        ''<Connection table related variables
        Dim ConnectionID As Integer = 0
        Dim DefaultConnection As Boolean = False
        Dim IsDomain As Boolean
        Dim isSQL2005Connected As Boolean = False
        Try

            Updater.OnProcessStatusUpdate("Initializing connection...")

            Updater.OnProcessStatusUpdate("Validating...")

            strDomainName = lblDomainName.Text.Trim
            strUserName = txtUserName.Text.Trim.ToString
            ' With this True, any non-empty password is stored as a profile for the user name and
            ' the host's temp-table entry is removed, whether or not a profile existed before.
            isSQL2005Connected = True
            strPassword = txtPassword.Text

            Updater.OnProcessStatusUpdate("Connecting host:" & Space(1) & strDomainName)
            If MakeBinding(strDomainName, strUserName, strPassword, False, Updater.UpdaterUI, strDomainController, IsDomain) = True Then

                ' strOU stays empty until here, so only "Connected" reaches the save calls.
                strOU = "Connected"

                If isSQL2005Connected = True And Not String.IsNullOrEmpty(strPassword) Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    RemoveEntryFromTempTable(strDomainName)
                ElseIf Not String.IsNullOrEmpty(strPassword) Then
                    If ProfileManagment.IsProfileExists(strUserName) Then
                        ProfileManagment.AddProfile(strUserName, strPassword)
                        RemoveEntryFromTempTable(strDomainName)
                    End If
                End If

                Updater.OnProcessStatusUpdate("Saving connection details....")

                If CheckandCreateConnectionSettings(Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"), strDomainName, ConnectionID, DefaultConnection, strUserName, isSQL2005Connected, strOU) = True Then
                    If SaveInConnectionTable(Updater.UpdaterUI, strDomainName, strDomainController, ConnectionID, DefaultConnection, strUserName, isSQL2005Connected, strOU, strPassword, True, True) = True Then
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                        Me.Close()
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToHostWithUpdater")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the file already exists or was just created, and False only when writing
    ''' it throws, which is logged.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal strFileName As String, ByVal strDomainName As String, ByVal ConnectionID As Integer, ByVal DefaultConnection As Boolean, ByVal strUserName As String, ByVal isSQL2005Connected As Boolean, ByVal strOU As String) As Boolean
        ' Checks whether the connectiondetails.xml is available in settings folder.

        Dim dsConnectionDetails As New System.Data.DataSet("CONNECTIONPROFILE")
        CheckandCreateConnectionSettings = False
        Try
            If File.Exists(strFileName) = False Then
                ' A new file holds the empty DataSet written under the root name
                ' CONNECTIONPROFILE; an existing file is left untouched, so its saved connections
                ' survive.
                dsConnectionDetails.WriteXml(strFileName)
                CheckandCreateConnectionSettings = True
            Else
                CheckandCreateConnectionSettings = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateConnectionSettings")
        Finally
            dsConnectionDetails = Nothing
        End Try

    End Function

End Class
