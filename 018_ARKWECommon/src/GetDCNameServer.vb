' Finds the domain controller for a domain name through the Windows DsGetDcName API. The native
' DOMAIN_CONTROLLER_INFO block is copied into a managed structure and the native buffer is
' released with NetApiBufferFree. Both public functions follow the same path and return the
' controller name, and they set the ByRef flag to True when the address type is an internet
' address. GetDCNameforSelectedServer logs the buffer release and any errors through WriteToLog,
' while GetDCNameforSelectedServer1 discards them. On empty input or a nonzero API result the
' structure stays at its defaults, so Nothing is returned.
Imports System.Runtime.InteropServices.Marshal, System.Runtime.InteropServices
Imports System
Imports System.Diagnostics.Debug

Public Class GetDCNameServer

    ''' <summary>
    ''' PtrToStructure copies fields in declaration order, so the order, the LPWStr pointers and the
    ''' U4 fields must match the native layout.
    ''' </summary>
    Private Structure _DOMAIN_CONTROLLER_INFO
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainControllerAddress As String
        <MarshalAs(UnmanagedType.U4)> Public DomainControllerAddressType As DSGETDC_FLAGS
        Public DomainGuid As System.Guid
        <MarshalAs(UnmanagedType.LPWStr)> Public DomainName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public DnsForestName As String
        <MarshalAs(UnmanagedType.U4)> Public Flags As DSGETDC_STATUS_FLAGS
        <MarshalAs(UnmanagedType.LPWStr)> Public DcSiteName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public ClientSiteName As String

    End Structure

    ''' <summary>
    ''' Compared by equality against DomainControllerAddressType; any value other than
    ''' DS_INET_ADDRESS, such as DS_NETBIOS_ADDRESS (2), makes the DNS flag False.
    ''' </summary>
    Private Enum DSGETDC_FLAGS As UInteger
        DS_INET_ADDRESS = &H1
        DS_NETBIOS_ADDRESS = &H2

    End Enum

    ''' <summary>
    ''' Flags for DsGetDcName; both callers pass only DS_FLAGS_NONE, so discovery is not restricted
    ''' to any controller role.
    ''' </summary>
    Private Enum DSGETDC_STATUS_FLAGS
        DS_FLAGS_NONE = 0
        DS_FORCE_REDISCOVERY = &H1
        DS_DIRECTORY_SERVICE_REQUIRED = &H10
        DS_DIRECTORY_SERVICE_PREFERRED = &H20
        DS_GC_SERVER_REQUIRED = &H40
        DS_PDC_REQUIRED = &H80
        DS_BACKGROUND_ONLY = &H100
        DS_IP_REQUIRED = &H200
        DS_KDC_REQUIRED = &H400
        DS_TIMESERV_REQUIRED = &H800
        DS_WRITABLE_REQUIRED = &H1000
        DS_GOOD_TIMESERV_PREFERRED = &H2000
        DS_AVOID_SELF = &H4000
        DS_ONLY_LDAP_NEEDED = &H8000
        DS_IS_FLAT_NAME = &H10000
        DS_IS_DNS_NAME = &H20000
        DS_RETURN_DNS_NAME = &H40000000
        DS_RETURN_FLAT_NAME = &H80000000

    End Enum

    ''' <summary>
    ''' Unicode makes String arguments marshal as wide strings. A zero return means success and
    ''' ppDomainControllerInfo then points to an API-allocated buffer that must be released with
    ''' NetApiBufferFree.
    ''' </summary>
    Private Declare Unicode Function DsGetDcName Lib "Netapi32.dll" (ByVal ComputerName As String, _
        ByVal DomainName As String, _
        ByVal DomainGUID As Int32, _
        ByVal SiteName As String, _
        ByVal Flags As DSGETDC_STATUS_FLAGS, _
        ByRef ppDomainControllerInfo As IntPtr) As Integer

    Private Declare Function NetApiBufferFree Lib "Netapi32.dll" (ByVal pBuffer As IntPtr) As Integer

    Private MODULE_NAME As String = "mGlob-Common-GetDCNameServer"
    ''' <summary>
    ''' The flag is Optional ByRef with a default of Nothing, which is False for Boolean; it is
    ''' written only on a successful lookup.
    ''' </summary>
    Public Function GetDCNameforSelectedServer1(ByVal strInputtedDomainName As String, Optional ByRef blnIsDNS As Boolean = Nothing) As String
        Dim ptrDomainControllerInfo As IntPtr = IntPtr.Zero
        Dim objDomainControllerInfo As New _DOMAIN_CONTROLLER_INFO

        Dim iTmp As Integer
        Try
            If Not String.IsNullOrEmpty(strInputtedDomainName) Then


                iTmp = DsGetDcName("", strInputtedDomainName, 0, "", DSGETDC_STATUS_FLAGS.DS_FLAGS_NONE, ptrDomainControllerInfo)
                If iTmp = 0 Then
                    ' The structure is copied before the buffer is freed, so its strings become
                    ' managed copies; reading after the free would touch released memory.
                    objDomainControllerInfo = CType(PtrToStructure(ptrDomainControllerInfo, GetType(_DOMAIN_CONTROLLER_INFO)), _DOMAIN_CONTROLLER_INFO)

                    Try
                        ' A failure while releasing the buffer is discarded, and the name already
                        ' copied is still returned.
                        NetApiBufferFree(ptrDomainControllerInfo)
                    Catch ex As Exception
                    End Try

                    If objDomainControllerInfo.DomainControllerAddressType = DSGETDC_FLAGS.DS_INET_ADDRESS Then
                        blnIsDNS = True
                    Else
                        blnIsDNS = False
                    End If

                End If

            End If
        Catch ex As Exception
        End Try

        ' If the lookup failed or was skipped, this is the default of a New structure, which is
        ' Nothing.
        Return objDomainControllerInfo.DomainControllerName
    End Function
    ''' <summary>
    ''' Same lookup as GetDCNameforSelectedServer1, but it logs around the buffer release and logs
    ''' any error.
    ''' </summary>
    Public Function GetDCNameforSelectedServer(ByVal strInputtedDomainName As String, Optional ByRef blnIsDNS As Boolean = Nothing) As String
        Dim ptrDomainControllerInfo As IntPtr = IntPtr.Zero
        Dim objDomainControllerInfo As New _DOMAIN_CONTROLLER_INFO

        Dim iTmp As Integer
        Try
            If Not String.IsNullOrEmpty(strInputtedDomainName) Then


                iTmp = DsGetDcName("", strInputtedDomainName, 0, "", DSGETDC_STATUS_FLAGS.DS_FLAGS_NONE, ptrDomainControllerInfo)
                If iTmp = 0 Then
                    objDomainControllerInfo = CType(PtrToStructure(ptrDomainControllerInfo, GetType(_DOMAIN_CONTROLLER_INFO)), _DOMAIN_CONTROLLER_INFO)

                    Try
                        WriteToLog(Err.Number, "NetApiBufferFree - Started", MODULE_NAME, "GetPDCName")
                        NetApiBufferFree(ptrDomainControllerInfo)
                        WriteToLog(Err.Number, "NetApiBufferFree - Ended", MODULE_NAME, "GetPDCName")
                    Catch ex As Exception
                        ' A release error is only logged; the address type check and return still
                        ' proceed with the copied data.
                        WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetPDCName")

                    End Try

                    ' For example, an address type of 1 sets the flag True, and 2 sets it False.
                    If objDomainControllerInfo.DomainControllerAddressType = DSGETDC_FLAGS.DS_INET_ADDRESS Then
                        blnIsDNS = True
                    Else
                        blnIsDNS = False
                    End If

                End If

            End If
        Catch ex As Exception
            ' Errors are logged, and the function still returns whatever name was copied before
            ' the failure, or Nothing.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetPDCName")
        End Try

        Return objDomainControllerInfo.DomainControllerName
    End Function
End Class
