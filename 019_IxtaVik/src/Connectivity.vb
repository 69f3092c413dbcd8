' Checks whether a remote server's machine registry can be read and, when it cannot, asks Windows
' to open a network connection to the server so the user can supply credentials.
' IsRegistryAccessAllowed is the probe every path starts with. ShowWindowsConnectionDialog repeats
' that probe and falls back to WNetAddConnection3 on the server's root UNC path, raising any
' nonzero result as a Win32Exception so that one Catch turns every failure into False.
' Checkconnectionstatus and CheckSessionStatusWithHandle use a flag to decide whether that
' fallback is allowed at all.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports ARKWECommon.mGlob


Public Class Connectivity
    'http://www.pinvoke.net/default.aspx/mpr.WNetAddConnection2 for more info

    Const mcModulename As String = "Connectivity"

    ''' <summary>
    ''' Bound to the ANSI entry point: a Declare without Auto or Unicode marshals its strings,
    ''' including the NETRESOURCE fields, as ANSI to match.
    ''' </summary>
    Public Declare Function WNetAddConnection2 Lib "Mpr.dll" Alias _
    "WNetAddConnection2A" (ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, _
    ByVal lpUserName As String, ByVal dwFlags As Int32) As Int32
    ''' <summary>
    ''' hwndOwner becomes the parent of any dialog the interactive flag lets the system show;
    ''' Checkconnectionstatus ends up passing zero here, CheckSessionStatusWithHandle the caller's
    ''' handle.
    ''' </summary>
    Public Declare Function WNetAddConnection3 Lib "Mpr.dll" Alias "WNetAddConnection3A" (ByVal hwndOwner As Int32, ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Int32) As Int32
    Private Declare Auto Function WNetCancelConnection2 Lib "mpr.dll" (ByVal name As String, ByVal flags As Integer, ByVal force As Boolean) As Integer

    Public Enum NETRESOURCEScope As Integer
        RESOURCE_CONNECTED = 1
        RESOURCE_GLOBALNET
        RESOURCE_REMEMBERED
    End Enum


    'http://msdn.microsoft.com/en-us/library/windows/desktop/aa385353(v=vs.85).aspx    
    Public Enum NETRESOURCEType As Integer
        ''' <summary>
        ''' Counting from 0, RESOURCETYPE_DISK is 1, the same value as the RESOURCETYPE_DISK
        ''' constant the connection code actually uses.
        ''' </summary>
        RESOURCETYPE_ANY
        RESOURCETYPE_DISK
        RESOURCETYPE_PRINT
    End Enum


    Public Enum NETRESOURCEUsage As Integer
        RESOURCEUSAGE_CONNECTABLE = 1
        RESOURCEUSAGE_CONTAINER
    End Enum


    Public Enum NETRESOURCEDisplayType As Integer
        RESOURCEDISPLAYTYPE_GENERIC
        RESOURCEDISPLAYTYPE_DOMAIN
        RESOURCEDISPLAYTYPE_SERVER
        RESOURCEDISPLAYTYPE_SHARE
    End Enum

    ''' <summary>
    ''' Passed ByRef to the native calls, which read the fields by position, so their order must
    ''' stay as declared; only dwType and lpRemoteName are set here, and the rest stay 0 or Nothing.
    ''' </summary>
    Public Structure NETRESOURCE
        Public dwScope As Int32
        Public dwType As Int32
        Public dwDisplayType As Int32
        Public dwUsage As Int32
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure

    ''' <summary>
    ''' ShowWindowsConnectionDialog adds these flags instead of Or-ing them; because the bits are
    ''' distinct, &amp;H1 + &amp;H8 gives &amp;H9, the same as Or.
    ''' </summary>
    Public Const CONNECT_UPDATE_PROFILE As Int32 = &H1
    Public Const CONNECT_INTERACTIVE As Int32 = &H8

    Public Const ERROR_ACCESS_DENIED As Int32 = 5
    Public Const ERROR_ALREADY_ASSIGNED As Int32 = 85
    Public Const ERROR_BAD_DEV_TYPE As Int32 = 66
    Public Const ERROR_BAD_DEVICE As Int32 = 1200
    Public Const ERROR_BAD_NET_NAME As Int32 = 67
    Public Const ERROR_BAD_PROFILE As Int32 = 1206
    Public Const ERROR_BAD_PROVIDER As Int32 = 1204
    Public Const ERROR_BUSY As Int32 = 170
    Public Const ERROR_CANCELLED As Int32 = 1223
    Public Const ERROR_CANNOT_OPEN_PROFILE As Int32 = 1205
    Public Const ERROR_DEVICE_ALREADY_REMEMBERED As Int32 = 1202
    Public Const ERROR_EXTENDED_ERROR As Int32 = 1208
    Public Const ERROR_INVALID_PASSWORD As Int32 = 86
    Public Const ERROR_NO_NET_OR_BAD_PATH As Int32 = 1203
    Public Const ERROR_ALREADY_CONNECTED As Integer = 1219
    Public Const NO_ERROR As Int32 = 0
    Public Const RESOURCETYPE_DISK As Int32 = &H1

    Private mlSessionDuration As Long

    Public Shared Function ShowWindowsConnectionDialog(ByVal handle As Integer, ServerName As String) As Boolean
        Dim Connectionstatus As Integer
        Dim lpNetResource As New NETRESOURCE()
        Dim ShowConnectionSuccess As Boolean = False
        Dim myserver As String = String.Empty
        Dim connectionAdded As Boolean = False

        Try
            ' Only the server root is used, e.g. "srv01" gives "\\srv01", and lpLocalName stays
            ' Nothing, so no drive letter is mapped.
            myserver = "\\" & ServerName
            lpNetResource.dwType = RESOURCETYPE_DISK
            lpNetResource.lpRemoteName = myserver

            Dim remotepath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
            ' The connection is only attempted when the probe fails; when it succeeds, True is
            ' returned without touching the connection list.
            If Not IsRegistryAccessAllowed(ServerName, remotepath) Then
                ' Null user name and password let the system use existing credentials or, with
                ' CONNECT_INTERACTIVE, prompt for them; CONNECT_UPDATE_PROFILE keeps the
                ' connection in the user profile.
                Connectionstatus = WNetAddConnection3(handle, lpNetResource, vbNullString, vbNullString, CONNECT_INTERACTIVE + CONNECT_UPDATE_PROFILE)
                connectionAdded = (Connectionstatus = NO_ERROR)
                ' A nonzero result is raised so that the Catch block below returns False.
                ThrowException(Connectionstatus)
                ShowConnectionSuccess = True
            Else
                ShowConnectionSuccess = True
            End If
        Catch ex As Exception
            ' This runs for any exception, but only cancels a connection that this code made. Its
            ' return value is not checked.
            If connectionAdded Then Connectionstatus = WNetCancelConnection2(myserver, 0, True)
            ShowConnectionSuccess = False
        End Try
        Return ShowConnectionSuccess
    End Function

    Private Shared Sub ThrowException(errorCode As Integer)
        If errorCode <> 0 Then
            Throw New Win32Exception(errorCode)
        End If
    End Sub

    Public Shared Function IsRegistryAccessAllowed(ByVal strHostName As String, ByVal Registrypath As String) As Boolean
        Dim MyRegistryaccess As Boolean = False
        Try
            Dim rKey As RegistryKey
            ' This only tests reaching the remote HKLM hive: OpenSubKey returns Nothing for a
            ' missing key and the method still returns True, while an unreachable or refusing host
            ' throws into the Catch.
            Using baseKey As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, strHostName)
                rKey = baseKey.OpenSubKey(Registrypath, False)
                If rKey IsNot Nothing Then rKey.Close()
            End Using
            MyRegistryaccess = True
            Return MyRegistryaccess
        Catch ex As Exception
            Dim Errnum As Long = Err.Number
            Dim ErrDes As String = Err.Description
            ' Security failures get a fixed message naming the host; any other description has the
            ' host name appended before it is logged under "Domain".
            If TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is System.Security.SecurityException Then
                ErrDes = "Access is Denied for" & Space(1) & strHostName
            Else
                ErrDes = ErrDes & strHostName
            End If
            MyRegistryaccess = False

            WriteToLog(Errnum, ErrDes, "Domain", "Remote Registry Access")
            Return MyRegistryaccess

        End Try
    End Function

    Public Function Checkconnectionstatus(ByVal ServerName As String, ByVal ispowerexport As Boolean) As Boolean
        Dim connection As Boolean = False
        Dim Connectionstatus As Integer

        Try
            ' True limits the check to the registry probe, so no dialog can appear; False allows
            ' the connection dialog with no owner window.
            If Not ispowerexport Then

                If IsRegistryAccessAllowed(ServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall") Then
                    connection = True
                Else
                    If ShowWindowsConnectionDialog(0, ServerName) Then
                        connection = True
                    Else
                        connection = False
                    End If
                End If


            Else
                If IsRegistryAccessAllowed(ServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall") Then
                    connection = True
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mcModulename, "Checkconnectionstatus")
        End Try
        Return connection

    End Function


    Public Function CheckSessionStatusWithHandle(ByVal handle As Integer, ByVal ServerName As String, ByVal ispowerexport As String) As Boolean
        Dim connection As Boolean = False
        Dim Connectionstatus As Integer

        Try

            ' Here the flag is a string and the sense is reversed from Checkconnectionstatus: only
            ' exactly "Y" allows the dialog, and any other value, including "y" or Nothing, gives
            ' a probe-only check.
            If ispowerexport = "Y" Then

                If IsRegistryAccessAllowed(ServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall") Then
                    connection = True
                Else
                    If ShowWindowsConnectionDialog(handle, ServerName) Then
                        connection = True
                    Else
                        connection = False
                    End If
                End If


            Else
                If IsRegistryAccessAllowed(ServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall") Then
                    connection = True
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mcModulename, "CheckSessionStatusWithHandle")
        End Try
        Return connection

    End Function


End Class
