Imports System.Runtime.InteropServices

''' <summary>
''' Service control manager declarations read by the Service and Domains collectors: service
''' type, start, state and error-control values, and the advapi32 calls that open a service and
''' read its configuration.
''' </summary>
Public Class ServiceBaseInfo

    'Service types
    Public Const SERVICE_KERNEL_DRIVER As UInteger = &H1
    Public Const SERVICE_FILE_SYSTEM_DRIVER As UInteger = &H2
    Public Const SERVICE_ADAPTER As UInteger = &H4
    Public Const SERVICE_RECOGNIZER_DRIVER As UInteger = &H8
    Public Const SERVICE_WIN32_OWN_PROCESS As UInteger = &H10
    Public Const SERVICE_WIN32_SHARE_PROCESS As UInteger = &H20
    Public Const SERVICE_INTERACTIVE_PROCESS As UInteger = &H100

    'Start types
    Public Const SERVICE_BOOT_START As UInteger = 0
    Public Const SERVICE_SYSTEM_START As UInteger = 1
    Public Const SERVICE_AUTO_START As UInteger = 2
    Public Const SERVICE_DEMAND_START As UInteger = 3
    Public Const SERVICE_DISABLED As UInteger = 4

    'Current states
    Public Const SERVICE_STOPPED As UInteger = 1
    Public Const SERVICE_START_PENDING As UInteger = 2
    Public Const SERVICE_STOP_PENDING As UInteger = 3
    Public Const SERVICE_RUNNING As UInteger = 4
    Public Const SERVICE_CONTINUE_PENDING As UInteger = 5
    Public Const SERVICE_PAUSE_PENDING As UInteger = 6
    Public Const SERVICE_PAUSED As UInteger = 7

    'Error control
    Public Const SERVICE_ERROR_IGNORE As UInteger = 0
    Public Const SERVICE_ERROR_NORMAL As UInteger = 1
    Public Const SERVICE_ERROR_SEVERE As UInteger = 2
    Public Const SERVICE_ERROR_CRITICAL As UInteger = 3

    Public Const ERROR_INSUFFICIENT_BUFFER As Integer = 122

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure QUERY_SERVICE_CONFIG
        Public dwServiceType As UInteger
        Public dwStartType As UInteger
        Public dwErrorControl As UInteger
        Public lpBinaryPathName As String
        Public lpLoadOrderGroup As String
        Public dwTagId As UInteger
        Public lpDependencies As String
        Public lpServiceStartName As String
        Public lpDisplayName As String
    End Structure

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function OpenSCManager(ByVal lpMachineName As String, ByVal lpDatabaseName As String, ByVal dwDesiredAccess As Integer) As IntPtr
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function OpenService(ByVal hSCManager As IntPtr, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As IntPtr
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function QueryServiceConfig(ByVal hService As IntPtr, ByVal lpServiceConfig As IntPtr, ByVal cbBufSize As Integer, ByRef pcbBytesNeeded As Integer) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CloseServiceHandle(ByVal hSCObject As IntPtr) As Boolean
    End Function

End Class
