''' <summary>
''' The domain scanner's enumeration component (ProgId NTFSSecurityAuditorDomainScannerHelper.ScanProfileHelper;
''' the Hyper-V suite's name for it below): the domains of the network and the computers of a
''' domain, as arrays. The work is ARKWECommon's: the browser service (Utilities), or Active
''' Directory with the current credentials (ADConnectionManager) when the enumeration mode says so.
''' </summary>
<System.Runtime.InteropServices.ProgId("NTFSSecurityAuditorDomainScannerHelper.ScanProfileHelper")>
Public Class ScanProfileHelper
    Public Property ErrorLogFileName As String

    Public Function GetDomainList(ByRef varDomains As Object, ByRef varEntriesRead As Object) As Boolean
        Dim lstDomains As New List(Of String)
        GetDomainList = ARKWECommon.Utilities.GetDomainsCollections(lstDomains)
        varDomains = lstDomains.ToArray()
        varEntriesRead = lstDomains.Count
    End Function

    Public Function GetComputerList(ByVal strDomainName As String, ByRef varEntriesRead As Object, ByRef varServerNames As Object, ByVal iEnumerationMode As Integer) As Boolean
        Dim lstComputers As New List(Of String)
        If iEnumerationMode = ADConnectionManager.EnumerationModeType.ActiveDirectory Then
            lstComputers.AddRange(ARKWECommon.ADConnectionManager.EnumerateComputersTreeNode(strDomainName, String.Empty, String.Empty, True).Keys)
            GetComputerList = True
        Else
            GetComputerList = ARKWECommon.Utilities.GetComputersCollectionsInDomain(strDomainName, lstComputers, 0)
        End If
        varServerNames = lstComputers.ToArray()
        varEntriesRead = lstComputers.Count
    End Function
End Class

''' <summary>The Hyper-V suite's name (ProgId HyperVDomainScannerHelper.ScanProfileHelper) for the same component.</summary>
<System.Runtime.InteropServices.ProgId("HyperVDomainScannerHelper.ScanProfileHelper")>
Public Class HyperVScanProfileHelper
    Inherits ScanProfileHelper
End Class
