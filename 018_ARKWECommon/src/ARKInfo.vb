    ''' <summary>What ARKInfo.GetComputersInDomain fills: the computers of one domain for a combo.</summary>
    Public Enum GET_COMPUTER_FOR_TYPE
        COMBO_DATA_FOR_SINGLE_DOMAIN = 1
    End Enum

    ''' <summary>
    ''' The suite's network enumeration component (ProgId NTFSSecurityAuditorSupport.ARKInfo): it
    ''' lists the domains, and the computers of a domain, through the Windows network (browser
    ''' service) into the Access database given, or into the SQL recordset (rsSQLConnct) on the SQL
    ''' back end, and reads a computer's NetBIOS names. The work is ARKWECommon.Utilities'.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("NTFSSecurityAuditorSupport.ARKInfo")>
    Public Class ARKInfo
        Public Property ErrorLogFileName As String
        Public Property IsMDB As Boolean = True
        Public Property rsSQLConnct As Object
        Public Property WindowHWND As Integer

        Public Function GetDomainList(ByVal strDatabasePath As String) As Integer
            Return ARKWECommon.Utilities.GetDomainList(strDatabasePath)
        End Function

        Public Function GetComputersInDomain(ByVal strDomainName As String, ByVal strDatabasePath As String, Optional ByVal enumFor As GET_COMPUTER_FOR_TYPE = GET_COMPUTER_FOR_TYPE.COMBO_DATA_FOR_SINGLE_DOMAIN) As Integer
            Return ARKWECommon.Utilities.GetComputersInDomain(strDomainName, strDatabasePath)
        End Function

        Public Function GetNETBIOSName(ByVal strComputerName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal blnShowConnectAsDlg As Boolean, ByRef strNetbiosComputerName As String, ByRef strNetbiosDomainName As String, ByRef strErrorInfo As String) As Integer
            Try
                Return ARKWECommon.Utilities.GetNetBiosNameEX(WindowHWND, strComputerName, strUserName, strPassword, blnShowConnectAsDlg, strNetbiosDomainName, strNetbiosComputerName, strErrorInfo)
            Catch ex As Exception
                Return -1 ' the callers' code for an exception
            End Try
        End Function
    End Class

    ''' <summary>The Hyper-V suite's name (ProgId HyperVSuiteSupport.ARKInfo) for the same component.</summary>
    <System.Runtime.InteropServices.ProgId("HyperVSuiteSupport.ARKInfo")>
    Public Class HyperVARKInfo
        Inherits ARKInfo
    End Class
