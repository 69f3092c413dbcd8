Imports System.Management

' The credential forms of the host and domain look-ups, and the report settings, that the Hyper-V UI uses.
Partial Public Class Utilities

    ''' <summary>The account the last domain enumeration ran under (empty for the logged-on user).</summary>
    Public Shared strUserName As String = ""
    Public Shared strPassword As String = ""

    ''' <summary>
    ''' GetComputersInDomain under the given account: unless the logged-on user's credentials are
    ''' meant (IsLocalCredential), an IPC$ session to the domain is opened with UserName and
    ''' Password first, so the browser list is read as that account.
    ''' </summary>
    Public Shared Function GetComputersInDomain(ByVal DomainName As String, ByVal StrDataBasePath As String, ByVal UserName As String, ByVal Password As String, ByVal IsLocalCredential As Boolean) As Integer
        Dim lErrorCode As Integer
        If IsLocalCredential OrElse String.IsNullOrEmpty(UserName) Then
            strUserName = ""
            strPassword = ""
        Else
            strUserName = UserName
            strPassword = Password
            EstablishSession(DomainName, UserName, Password, lErrorCode)
        End If
        Return GetComputersInDomain(DomainName, StrDataBasePath)
    End Function

    ''' <summary>
    ''' Reads the operating system caption of HostName over WMI (root\cimv2, Win32_OperatingSystem)
    ''' into OSVersion, connecting as UserName when one is given. OSVersion is left as it was when
    ''' the host cannot be read; the result tells whether it was read.
    ''' </summary>
    Public Shared Function GetHostMachineInfo(ByVal HostName As String, ByVal UserName As String, ByVal Password As String, ByRef OSVersion As String) As Boolean
        Try
            Dim options As New ConnectionOptions()
            If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                options.Username = UserName
                options.Password = Password
            End If
            Dim scope As New ManagementScope("\\" & HostName & "\root\cimv2", options)
            scope.Connect()
            Using searcher As New ManagementObjectSearcher(scope, New ObjectQuery("Select Caption from Win32_OperatingSystem"))
                For Each os As ManagementObject In searcher.Get()
                    OSVersion = CStr(os("Caption"))
                    Return True
                Next
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Utilities", "GetHostMachineInfo")
        End Try
        Return False
    End Function

End Class

''' <summary>The host and virtual machine a Hyper-V report was made for, shown in its header.</summary>
Partial Public Class ExportSettingsInfo
    Public Property HostName As String
    Public Property VMName As String
End Class
