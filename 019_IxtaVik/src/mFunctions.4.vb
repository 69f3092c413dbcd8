' Queries a local or remote Windows computer over WMI for single facts: the latest interactive
' logon start, CPU load, display refresh rate, OS version, domain, system drive and processor
' count. Each function follows one pattern: open a root\cimv2 connection through WMIOpenObjectEx,
' run one ExecQuery, walk the returned collection into a ByRef output, and return True on success.
' Failures come back as False plus varErrorInfo, a two-element array of error code and message;
' the exception path also logs through WriteToLog. Every exit goes through ClearError_Handler,
' which sets the result and drops the COM references.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Management
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ARKWECommon
Imports System.ServiceProcess
Imports System.Diagnostics
Imports System.Net.NetworkInformation

Partial Module mFunctions
    ''' <summary>
    ''' Returns True with the newest StartTime among interactive and remote-interactive logon
    ''' sessions on the host. The query is not filtered by user, so the newest session across all
    ''' returned sessions wins.
    ''' </summary>
    Public Function GetLogonSessionStartTimeForUserEx(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strCurrentlyLoggedonUser As String, ByRef dtLogonSessionStartTime As DateTime, ByRef varErrorInfo As Object) As Boolean
        'Get the LogonSessionStartTime for a target computer
        On Error GoTo Error_Handler
        '------------------------------
        Dim strQuery As String
        Dim WMIObject As Object
        Dim colMainCollection As Object
        Dim objItem As Object
        Dim dtCurrentDate As Date
        Dim dtLatestLogonSessionStartTime As Date 'You can get many logon for a single user. Pick the latest one available
        ' 1/1/1601 is the floor for the comparison. If no returned session has a StartTime, the
        ' caller receives this value while the function still returns True.
        dtCurrentDate = #1/1/1601#
        dtLatestLogonSessionStartTime = #1/1/1601#
        Dim blnResult As Boolean = False
        Dim lngErrNumber As Integer
        Dim strErrorDescription As String

        'Continue with WMI query. Get handle to winmgmt
        If Not WMIOpenObjectEx(strHostName, "root\cimv2", strUserName, strPassword, WMIObject, varErrorInfo) Then GoTo ClearError_Handler

        ' The concatenation yields "Select * from Win32_LogonSession Where LogonType = 2 OR
        ' LogonType = 10". In WMI, type 2 is an interactive logon and 10 is a remote interactive
        ' one.
        strQuery = "Select * from Win32_LogonSession Where LogonType = " & 2 & " OR LogonType = " & 10

        ' This is a late-bound call on the COM object. Option Strict Off is what lets member calls
        ' and property reads on Object compile throughout this module.
        colMainCollection = WMIObject.ExecQuery(strQuery)
        '------------------------------
        'Process information returned
        '------------------------------
        If Not colMainCollection Is Nothing Then
            ' An empty collection is reported as an error with code -1. A Nothing collection falls
            ' straight through and returns False without touching varErrorInfo.
            If colMainCollection.Count > 0 Then
                For Each objItem In colMainCollection
                    ' WMI leaves unset properties as DBNull, so sessions without a start time are
                    ' skipped instead of being converted.
                    If Not IsDBNull(objItem.StartTime) Then
                        ' The result of WMIDateToString is implicitly converted into a Date under
                        ' Option Strict Off. A value that cannot convert raises, and control goes
                        ' to Error_Handler.
                        dtCurrentDate = WMIDateToString(objItem.StartTime)
                        ' This keeps a running maximum. With sessions starting at 08:00 and 13:30
                        ' on the same day, the 13:30 one is kept, whatever order WMI returns them
                        ' in.
                        If dtCurrentDate > dtLatestLogonSessionStartTime Then 'You can get multiple sessions for a logon. Get the latest one
                            dtLatestLogonSessionStartTime = dtCurrentDate
                        End If
                    End If
                Next
                dtLogonSessionStartTime = dtLatestLogonSessionStartTime
                blnResult = True
            Else
                'No information available or WMI returned an error
                'Return an object to the calling procedure which contains error information
                blnResult = False
                ' varErrorInfo has the same layout in every function: index 0 holds the code (-1
                ' for an empty result, otherwise Err.Number) and index 1 holds the message.
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = -1 ' Error occured
                varErrorInfo(1) = "No Logon Session information available or WMI returned an error."
            End If
        End If
' This is the shared exit. It is reached on success, after a failed WMIOpenObjectEx (whose error
' info is passed through as that call set it), and via Resume from the handler.
ClearError_Handler:
        GetLogonSessionStartTimeForUserEx = blnResult
        ' Dropping the late-bound references here releases the WMI connection and item objects on
        ' every exit path.
        WMIObject = Nothing
        objItem = Nothing
        colMainCollection = Nothing
        Exit Function

Error_Handler:
        ' Number and description are captured into locals before any further call, so the same
        ' values go to both the log and varErrorInfo.
        lngErrNumber = Err.Number
        strErrorDescription = Err.Description
        WriteToLog(lngErrNumber, strErrorDescription, "DataCom-mFunctions", "GetLogonSessionStartTimeForUserEx")
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrNumber ' Error occured
        varErrorInfo(1) = strErrorDescription
        blnResult = False
        ' Resume clears the active error and continues at the shared exit. The function therefore
        ' returns normally with False instead of raising to the caller.
        Resume ClearError_Handler
    End Function

    ''' <summary>
    ''' Reads Win32_Processor.LoadPercentage. If no processor reports a value, -1 is left in
    ''' lngCPUBusy, even though the function then returns True.
    ''' </summary>
    Public Function GetCPULoadPercentageForComputer(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef lngCPUBusy As Integer, ByRef varErrorInfo As Object) As Boolean
        'Get CPU load percentage for a specific computer
        On Error GoTo Error_Handler
        '------------------------------
        Dim WMIObject As Object
        Dim colMainCollection As Object
        Dim objItem As Object
        Dim blnResult As Boolean = False
        Dim lngErrNumber As Integer
        Dim strErrorDescription As String

        ' The sentinel is set before connecting, so a failed connection or an empty result also
        ' leaves -1 for the caller.
        lngCPUBusy = -1

        'Continue with WMI query
        If Not WMIOpenObjectEx(strHostName, "root\cimv2", strUserName, strPassword, WMIObject, varErrorInfo) Then GoTo ClearError_Handler

        colMainCollection = WMIObject.ExecQuery("SELECT * FROM Win32_Processor")

        '------------------------------
        'Process information returned
        '------------------------------
        If Not colMainCollection Is Nothing Then
            If colMainCollection.Count > 0 Then
                For Each objItem In colMainCollection
                    If Not IsDBNull(objItem.LoadPercentage) Then
                        ' Each processor row overwrites the previous value. With two rows
                        ' reporting 20 and 70, the caller gets whichever came last, not a sum or
                        ' an average.
                        lngCPUBusy = objItem.LoadPercentage
                    End If
                Next
                blnResult = True
            Else
                'No information available or WMI returned an error
                'Return an object to the calling procedure which contains error information
                blnResult = False
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = -1 ' Error occured
                varErrorInfo(1) = "No Processor information available or WMI returned an error."
            End If
        End If
ClearError_Handler:
        GetCPULoadPercentageForComputer = blnResult
        WMIObject = Nothing
        objItem = Nothing
        colMainCollection = Nothing
        Exit Function

Error_Handler:
        lngErrNumber = Err.Number
        strErrorDescription = Err.Description
        WriteToLog(lngErrNumber, strErrorDescription, "DataCom-mFunctions", "GetCPULoadPercentageForComputer")
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrNumber ' Error occured
        varErrorInfo(1) = strErrorDescription
        blnResult = False
        Resume ClearError_Handler
    End Function


    ''' <summary>
    ''' Turns Win32_VideoController.CurrentRefreshRate into display text. strRefreshRate stays
    ''' Nothing if no controller reports a rate.
    ''' </summary>
    Public Function GetVideoControllerRefreshRate(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strRefreshRate As String, ByRef varErrorInfo As Object, Optional ByVal blnCancelbtnClicked As Boolean = False) As Boolean
        'Get Refresh rate for an incoming computer
        On Error GoTo Error_Handler
        '------------------------------
        Dim WMIObject As Object
        Dim colMainCollection As Object
        Dim objItem As Object
        Dim dblRefreshRate As Double
        Dim blnResult As Boolean = False
        Dim lngErrNumber As Integer
        Dim strErrorDescription As String

        ' The output is cleared up front, so every False return leaves Nothing in it.
        strRefreshRate = Nothing

        'Continue with WMI query
        If Not WMIOpenObjectEx(strHostName, "root\cimv2", strUserName, strPassword, WMIObject, varErrorInfo) Then GoTo ClearError_Handler

        colMainCollection = WMIObject.ExecQuery("SELECT * FROM Win32_VideoController")

        '------------------------------
        'Process information returned
        '------------------------------
        If Not colMainCollection Is Nothing Then
            If colMainCollection.Count > 0 Then
                For Each objItem In colMainCollection
                    ' blnCancelbtnClicked is passed ByVal and cannot change during the loop. When
                    ' it is True, the loop exits on its first item, and the function returns True
                    ' with strRefreshRate still Nothing.
                    If Not blnCancelbtnClicked Then
                        If Not IsDBNull(objItem.CurrentRefreshRate) Then
                            dblRefreshRate = objItem.CurrentRefreshRate
                            ' 0 and 1 map to the default text and -1 to the optimal text. Any
                            ' other value is shown as a frequency; for example, 60 becomes "60
                            ' Hertz".
                            If dblRefreshRate = 0 Or dblRefreshRate = 1 Then
                                strRefreshRate = "Default Hardware Setting"
                            ElseIf dblRefreshRate = -1 Then
                                strRefreshRate = "Optimal Hardware Setting"
                            Else
                                ' With several controllers, the last one that reports a rate
                                ' decides the text.
                                strRefreshRate = CStr(dblRefreshRate) & " Hertz"
                            End If
                        End If
                    Else
                        Exit For
                    End If
                Next
                blnResult = True
            Else
                'No information available or WMI returned an error
                'Return an object to the calling procedure which contains error information
                blnResult = False
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = -1 ' Error occured
                varErrorInfo(1) = "No Video Controller information available or WMI returned an error."
            End If
        End If
ClearError_Handler:
        GetVideoControllerRefreshRate = blnResult
        WMIObject = Nothing
        objItem = Nothing
        colMainCollection = Nothing
        Exit Function

Error_Handler:
        lngErrNumber = Err.Number
        strErrorDescription = Err.Description
        WriteToLog(lngErrNumber, strErrorDescription, "DataCom-mFunctions", "GetVideoControllerRefreshRate")
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrNumber ' Error occured
        varErrorInfo(1) = strErrorDescription
        blnResult = False
        Resume ClearError_Handler
    End Function
    ''' <summary>
    ''' Shortens Win32_OperatingSystem.Version to its leading component. strOSVersion comes after
    ''' varErrorInfo in this signature, unlike the CPU and refresh-rate functions.
    ''' </summary>
    Public Function GetOSVersion(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef varErrorInfo As Object, ByRef strOSVersion As String) As Boolean
        'Get OS Version
        On Error GoTo Error_Handler
        '------------------------------
        Dim WMIObject As Object
        Dim colMainCollection As Object
        Dim objItem As Object
        Dim blnResult As Boolean = False
        Dim lngErrNumber As Integer
        Dim strErrorDescription As String
        Dim strVersion As String = ""

        'Continue with WMI query
        If Not WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, WMIObject, varErrorInfo) Then GoTo ClearError_Handler

        ' This is the same query GetSystemDriveInfo runs; only the property read from each row
        ' differs.
        colMainCollection = WMIObject.ExecQuery("SELECT * FROM Win32_OperatingSystem")

        '------------------------------
        'Process information returned
        '------------------------------
        If Not colMainCollection Is Nothing Then
            If colMainCollection.Count > 0 Then
                For Each objItem In colMainCollection
                    ' The output is reset for each row, so a row that yields nothing does not keep
                    ' a previous row's text.
                    strOSVersion = Nothing
                    ' Clearing Err here means the check below sees only errors raised while
                    ' handling this row.
                    Err.Clear()
                    If Not IsDBNull(objItem.SystemDrive) Then
                        strOSVersion = objItem.Version
                        ' The first cut ends at the last dot, so "10.0.19045" becomes "10.0". A
                        ' version with no dot makes InStrRev return 0 and the length -1, which Mid
                        ' rejects; that error goes to Error_Handler.
                        strOSVersion = Mid(strOSVersion, 1, InStrRev(strOSVersion, ".") - 1)

                        ' The second cut trims again: "10.0" becomes "10", and "6.1" becomes "6".
                        ' A result without a dot is left as it is.
                        If strOSVersion.Contains(".") Then
                            strOSVersion = Mid(strOSVersion, 1, InStrRev(strOSVersion, ".") - 1)
                        End If
                    End If
                    If Err.Number <> 0 Then
                        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetOSInfoOfComputer-System Drive")
                    End If
                Next
                ' The function returns True even if no row produced a version; strOSVersion is
                ' then Nothing.
                blnResult = True
            Else
                'No information available or WMI returned an error
                'Return an object to the calling procedure which contains error information
                blnResult = False
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = -1 ' Error occured
                varErrorInfo(1) = "No Operating System Information available or WMI returned an error."
            End If
        End If
ClearError_Handler:
        GetOSVersion = blnResult
        WMIObject = Nothing
        objItem = Nothing
        colMainCollection = Nothing
        Exit Function
Error_Handler:
        lngErrNumber = Err.Number
        strErrorDescription = Err.Description
        WriteToLog(lngErrNumber, strErrorDescription, "DataCom-mFunctions", "GetOSVersion Information- Version")
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrNumber ' Error occured
        varErrorInfo(1) = strErrorDescription
        blnResult = False
        Resume ClearError_Handler
    End Function
    ''' <summary>
    ''' Reads Win32_ComputerSystem.Domain. For a domain-joined computer this is the domain name;
    ''' otherwise WMI gives the workgroup name.
    ''' </summary>
    Public Function GetUserDNSDomain(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strUserDNSDomain As String, ByRef varErrorInfo As Object) As Boolean
        'Get User DNS Domain Suffix
        On Error GoTo Error_Handler
        '------------------------------
        Dim WMIObject As Object
        Dim colMainCollection As Object
        Dim objItem As Object
        Dim blnResult As Boolean = False
        Dim lngErrNumber As Integer
        Dim strErrorDescription As String
        'Continue with WMI query
        If Not WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, WMIObject, varErrorInfo) Then GoTo ClearError_Handler

        colMainCollection = WMIObject.ExecQuery("SELECT * FROM Win32_ComputerSystem")

        '------------------------------
        'Process information returned
        '------------------------------
        If Not colMainCollection Is Nothing Then
            If colMainCollection.Count > 0 Then
                For Each objItem In colMainCollection
                    ' The output is reset for each row, so the last computer-system row decides
                    ' the output.
                    strUserDNSDomain = Nothing
                    Err.Clear()
                    If Not IsDBNull(objItem.Domain) Then
                        strUserDNSDomain = objItem.Domain
                    End If
                    If Err.Number <> 0 Then
                        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetComputerSystemProperties - User DNS Domain Name")
                    End If
                Next
                blnResult = True
            Else
                'No information available or WMI returned an error
                'Return an object to the calling procedure which contains error information
                blnResult = False
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = -1 ' Error occured
                varErrorInfo(1) = "No Computer System Information available or WMI returned an error."
            End If
        End If
ClearError_Handler:
        GetUserDNSDomain = blnResult
        WMIObject = Nothing
        objItem = Nothing
        colMainCollection = Nothing
        Exit Function
Error_Handler:
        lngErrNumber = Err.Number
        strErrorDescription = Err.Description
        WriteToLog(lngErrNumber, strErrorDescription, "DataCom-mFunctions", "GetUserDNSDOMAIN")
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrNumber ' Error occured
        varErrorInfo(1) = strErrorDescription
        blnResult = False
        Resume ClearError_Handler
    End Function
    ''' <summary>
    ''' Returns Win32_OperatingSystem.SystemDrive, such as "C:", through strSytemDrive. It follows
    ''' the same rules as the domain lookup: the output is reset per row and the last row wins.
    ''' </summary>
    Public Function GetSystemDriveInfo(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef varErrorInfo As Object, ByRef strSytemDrive As String) As Boolean
        'Get Sytem Drive details
        On Error GoTo Error_Handler
        '------------------------------
        Dim WMIObject As Object
        Dim colMainCollection As Object
        Dim objItem As Object
        Dim blnResult As Boolean = False
        Dim lngErrNumber As Integer
        Dim strErrorDescription As String
        Dim strVersion As String = ""


        'Continue with WMI query
        If Not WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, WMIObject, varErrorInfo) Then GoTo ClearError_Handler

        colMainCollection = WMIObject.ExecQuery("SELECT * FROM Win32_OperatingSystem")

        '------------------------------
        'Process information returned
        '------------------------------
        If Not colMainCollection Is Nothing Then
            If colMainCollection.Count > 0 Then
                For Each objItem In colMainCollection
                    strSytemDrive = Nothing
                    Err.Clear()
                    If Not IsDBNull(objItem.SystemDrive) Then
                        strSytemDrive = objItem.SystemDrive
                    End If
                    If Err.Number <> 0 Then
                        WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetOSInfoOfComputer-System Drive")
                    End If
                Next
                blnResult = True
            Else
                'No information available or WMI returned an error
                'Return an object to the calling procedure which contains error information
                blnResult = False
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = -1 ' Error occured
                varErrorInfo(1) = "No Operating System Information available or WMI returned an error."
            End If
        End If
ClearError_Handler:
        GetSystemDriveInfo = blnResult
        WMIObject = Nothing
        objItem = Nothing
        colMainCollection = Nothing
        Exit Function
Error_Handler:
        lngErrNumber = Err.Number
        strErrorDescription = Err.Description
        WriteToLog(lngErrNumber, strErrorDescription, "DataCom-mFunctions", "GetSytemDrive Information")
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrNumber ' Error occured
        varErrorInfo(1) = strErrorDescription
        blnResult = False
        Resume ClearError_Handler
    End Function

    ''' <summary>
    ''' Reads Win32_ComputerSystem.NumberOfProcessors into an Int16. If the property is DBNull, 0
    ''' stays in the output and the function still returns True.
    ''' </summary>
    Public Function GetNumberOfProcessors(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef iNoOfProcessors As Int16, ByRef varErrorInfo As Object) As Boolean
        'Get Number of processors for an incoming computer
        On Error GoTo Error_Handler
        '------------------------------
        Dim WMIObject As Object
        Dim colMainCollection As Object
        Dim objItem As Object
        Dim blnResult As Boolean = False
        Dim lngErrNumber As Integer
        Dim strErrorDescription As String

        ' Zero is set before connecting, so any False return also leaves 0 in the output.
        iNoOfProcessors = 0
        'Continue with WMI query
        If Not WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, WMIObject, varErrorInfo) Then GoTo ClearError_Handler

        colMainCollection = WMIObject.ExecQuery("SELECT * FROM Win32_ComputerSystem")

        '------------------------------
        'Process information returned
        '------------------------------
        If Not colMainCollection Is Nothing Then
            If colMainCollection.Count > 0 Then
                For Each objItem In colMainCollection
                    If Not IsDBNull(objItem.NumberOfProcessors) Then
                        ' The WMI value is implicitly narrowed into Int16 under Option Strict Off.
                        ' A value above 32767 would raise an overflow, which Error_Handler
                        ' handles.
                        iNoOfProcessors = objItem.NumberOfProcessors
                    End If
                Next
                ' Any non-empty collection counts as success, whether or not a value was found.
                blnResult = True
            Else
                'No information available or WMI returned an error
                'Return an object to the calling procedure which contains error information
                blnResult = False
                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = -1 ' Error occured
                varErrorInfo(1) = "No Computer System information available or WMI returned an error."
            End If
        End If
ClearError_Handler:
        GetNumberOfProcessors = blnResult
        WMIObject = Nothing
        objItem = Nothing
        colMainCollection = Nothing
        Exit Function

Error_Handler:
        lngErrNumber = Err.Number
        strErrorDescription = Err.Description
        WriteToLog(lngErrNumber, strErrorDescription, "DataCom-mFunctions", "GetNumberOfProcessors")
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrNumber ' Error occured
        varErrorInfo(1) = strErrorDescription
        blnResult = False
        Resume ClearError_Handler
    End Function
End Module
