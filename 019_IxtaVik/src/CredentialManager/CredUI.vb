' Wraps the Windows credential UI and network-connection calls in managed methods.
' PromptForCredentials and ParseUserName hand fixed-capacity StringBuilder buffers to the Unicode
' CredUI exports and copy them back into ByRef strings; ConfirmCredentials passes its arguments
' straight through. ShowConnectionDialog follows the same probe-then-connect sequence as the
' Connectivity class, but with Auto-marshalled declarations and a prompt flag. It and its helpers
' are instance methods, so they need a CredUI object, while the CredUI wrappers are Shared.
Imports System
Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace CredentialManager
''' <summary>
''' P/Invoke of CredUI API.
''' </summary>
Public Class CredUI
    ''' <summary>
    ''' The StringBuilders are created with CredentialsMaximumLength while the prompt reports this
    ''' value as their size; both are 100, so they must be changed together.
    ''' </summary>
    Private Const CredUiMaximumCredentialLength As Integer = 100
    Private Const NameMaximumLength As Integer = 100
    Private Const CredentialsMaximumLength As Integer = 100

    ''' <summary>
    ''' Declared Unicode so strings marshal as UTF-16 to the W export; the StringBuilder arguments
    ''' are filled in place by the call.
    ''' </summary>
    Private Declare Unicode Function CredUIPromptForCredentialsW Lib "credui" ( _
                            ByRef creditUR As CREDUI_INFO, _
                            ByVal targetName As [String], _
                            ByVal reserved1 As IntPtr, _
                            ByVal iError As Integer, _
                            ByVal userName As StringBuilder, _
                            ByVal maxUserName As Integer, _
                            ByVal password As StringBuilder, _
                            ByVal maxPassword As Integer, _
                            ByRef iSave As Integer, _
                            ByVal flags As CREDUI_FLAGS) _
                            As CredUIReturnCodes

    Public Shared Function PromptForCredentials(ByRef creditUI As CREDUI_INFO, _
                                                ByVal targetName As [String], _
                                                ByVal netError As Integer, _
                                                ByRef userName As [String], _
                                                ByRef password As [String], _
                                                ByRef save As Boolean, _
                                                ByVal flags As CREDUI_FLAGS) _
                                                As CredUIReturnCodes
        Dim usernameBuf As New StringBuilder(CredentialsMaximumLength)
        Dim passwordBuf As New StringBuilder(CredentialsMaximumLength)

        ' The Boolean crosses as an Integer: True goes in as 1 and False as 0, and any nonzero
        ' value written back becomes True.
        Dim iSave As Integer = Convert.ToInt32(save)

        'Setup the flags and variables
        creditUI.cbSize = Marshal.SizeOf(creditUI)

        ' cbSize, set just above from the marshalled size, must be filled before this call.
        ' userName, password and save are copied back even when the result reports an error or
        ' cancellation, so callers must check it first.
        Dim result As CredUIReturnCodes = _
            CredUIPromptForCredentialsW(creditUI, targetName, IntPtr.Zero, netError, _
            usernameBuf, CredUiMaximumCredentialLength, passwordBuf, CredUiMaximumCredentialLength, _
            iSave, flags)

        save = Convert.ToBoolean(iSave)

        ' Convert the Username and password to a .Net String variable
        userName = usernameBuf.ToString()
        password = passwordBuf.ToString()

        Return result
    End Function

    Private Declare Unicode Function CredUIParseUserNameW Lib "credui" ( _
                            ByVal userName As [String], _
                            ByVal user As StringBuilder, _
                            ByVal userMaxChars As Integer, _
                            ByVal domain As StringBuilder, _
                            ByVal domainMaxChars As Integer) _
                            As CredUIReturnCodes

    Public Shared Function ParseUserName(ByVal userName As String, ByRef userPart As String, ByRef domainPart As String) As CredUIReturnCodes
        Dim usernameBuf As New StringBuilder(CredentialsMaximumLength)
        ' Despite its name, this buffer receives the domain part, which is copied into domainPart.
        Dim passwordBuf As New StringBuilder(CredentialsMaximumLength)

        Dim result As CredUIReturnCodes = CredUIParseUserNameW(userName, _
            usernameBuf, CredentialsMaximumLength, passwordBuf, CredentialsMaximumLength)

        'Now convert the strings to .Net Strings for the human readable UserName and domain
        userPart = usernameBuf.ToString()
        domainPart = passwordBuf.ToString()

        Return result
    End Function

    Private Declare Unicode Function CredUIConfirmCredentialsW Lib "credui" ( _
                            ByVal targetName As [String], _
                            ByVal confirm As Boolean) _
                            As CredUIReturnCodes

    ''' <summary>
    ''' Tells CredUI whether the credentials stored for target proved valid, so it can keep or
    ''' discard them; the native code comes back unchanged.
    ''' </summary>
    Public Shared Function ConfirmCredentials(ByVal target As [String], ByVal confirm As Boolean) As CredUIReturnCodes
        Dim result As CredUIReturnCodes = CredUIConfirmCredentialsW(target, confirm)
        Return result
    End Function

    Public Declare Auto Function DeleteObject Lib "Gdi32" (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' LPTStr fields follow the Auto character set of the declarations below, so the strings match
    ''' whichever WNet export is selected.
    ''' </summary>
    Private Structure NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public lpLocalName As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public lpRemoteName As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public lpComment As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public lpProvider As String
    End Structure

    ''' <summary>
    ''' Unlike the Connectivity version, this takes an IntPtr owner and is Auto, so the call goes to
    ''' the Unicode or ANSI export the platform selects.
    ''' </summary>
    Private Declare Auto Function WNetAddConnection3 Lib "mpr.dll" (ByVal hwndOwner As IntPtr, <MarshalAs(UnmanagedType.Struct)> ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer
    Private Declare Auto Function WNetCancelConnection2 Lib "mpr.dll" (ByVal name As String, ByVal flags As Integer, ByVal force As Boolean) As Integer
    Private Const CONNECT_INTERACTIVE As Integer = &H8
    Private Const CONNECT_PROMPT As Integer = &H10
    Private Const RESOURCETYPE_DISK As Integer = 1
    Private Const CREDUI_FLAGS_NONE As Integer = &H0


    Public Function ShowConnectionDialog(ByVal handle As Integer, ByVal ServerName As String) As Boolean
        Dim Connectionstatus As Integer
        Dim lpNetResource As New NETRESOURCE()
        Dim ShowConnectionSuccess As Boolean = False
        Dim myserver As String = String.Empty

        Try
            myserver = "\\" & ServerName
            lpNetResource.dwType = RESOURCETYPE_DISK
            lpNetResource.lpRemoteName = myserver

            Dim remotepath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
            If Not IsRegistryAccessAllowed(ServerName, remotepath) Then
                ' INTERACTIVE Or PROMPT is &H18, so the user is offered a chance to enter other
                ' credentials even when defaults exist. Without CONNECT_UPDATE_PROFILE the
                ' connection is not remembered in the profile. The Integer handle is wrapped in an
                ' IntPtr.
                Connectionstatus = WNetAddConnection3(New IntPtr(handle), lpNetResource, vbNullString, vbNullString, CONNECT_INTERACTIVE Or CONNECT_PROMPT)
                ThrowException(Connectionstatus)
                ShowConnectionSuccess = True
            Else
                ShowConnectionSuccess = True
            End If

        Catch ex As Exception
            ' No connection was made when this runs, so none is cancelled: a failed or cancelled
            ' add must not drop a connection the user already had to the server.
            ShowConnectionSuccess = False
        End Try
        Return ShowConnectionSuccess

    End Function

    Private Sub ThrowException(errorCode As Integer)
        If errorCode <> 0 Then
            Throw New Win32Exception(errorCode)
        End If
    End Sub

    ''' <summary>
    ''' Same probe as Connectivity.IsRegistryAccessAllowed: True once the remote HKLM hive opens,
    ''' whether or not the subkey exists; any exception gives False, and unlike that version nothing
    ''' is logged.
    ''' </summary>
    Public Function IsRegistryAccessAllowed(ByVal strHostName As String, ByVal Registrypath As String) As Boolean
        Dim MyRegistryaccess As Boolean = False
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, strHostName)
                Dim rKey As RegistryKey
                rKey = baseKey.OpenSubKey(Registrypath, False)
                If rKey IsNot Nothing Then rKey.Close()
            End Using
            MyRegistryaccess = True
            Return MyRegistryaccess
        Catch ex As Exception
            Dim Errnum As Long = Err.Number
            Dim ErrDes As String = Err.Description
            If Err.Number = 5 Then
                ErrDes = "Access is Denied for" & Space(1) & strHostName
            Else
                ErrDes = ErrDes & strHostName
            End If
            MyRegistryaccess = False
            Return MyRegistryaccess
        End Try
    End Function


End Class
End Namespace
