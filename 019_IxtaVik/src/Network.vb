' Wraps Windows network management calls from netapi32 to list the domains visible from this
' machine, the servers or domain controllers in a domain, and the share names on a server. Each
' public method fills a caller-supplied string array through ByRef. It returns 0 on success, the
' API status code when the call fails, or Err.Number when an exception is caught. Every
' enumeration asks the API for all records in one buffer, walks it with Marshal.PtrToStructure,
' and releases it with NetApiBufferFree in a Finally block. Server and controller lookups both go
' through getServers and differ only in the type mask.
Imports System.Runtime.InteropServices

Public Class Network
#Region "Variables and Constants"

    ''' <summary>
    ''' Field order and string marshalling mirror the level-1 share record (name, type, remark) that
    ''' GetSharesInServer requests; only netname and FShareType are read.
    ''' </summary>
    Private Structure SHARE_INFO_502
        <MarshalAs(UnmanagedType.LPWStr)> Public netname As String
        Public FShareType As Int32
        <MarshalAs(UnmanagedType.LPWStr)> Public Remark As String
    End Structure

    ''' <summary>
    ''' Layout of a level-100 server record; GetDomains reads only the name, and the marshalled size
    ''' of this layout sets the step between records.
    ''' </summary>
    Private Structure SERVER_INFO_100
        Dim sv100_platform_id As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Dim sv100_name As String
    End Structure

    ''' <summary>
    ''' Only sv101_name is read, but every field must stay in order so that Marshal.SizeOf gives the
    ''' correct step to the next record.
    ''' </summary>
    Private Structure SERVER_INFO_101
        Public sv101_platform_id As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public sv101_name As String
        Public sv101_version_major As Integer
        Public sv101_version_minor As Integer
        Public sv101_Type As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public sv101_commment As String
    End Structure

    ''' <summary>
    ''' GetSharesInServer compares these as whole numbers rather than testing bits, so each value
    ''' selects one branch of its filter.
    ''' </summary>
    Public Enum ShareFolderType
        SHARES_ADMIN = 3
        SHARES_ALL = 0
        SHARES_HIDDEN = 2
        SHARES_SPECIAL = 4
        SHARES_VISIBLE = 1
        SHARES_VISIBLE_HIDDEN = 5
        SHARES_VISIBLE_HIDDEN_ADMIN = 6
        SHARES_VISIBLE_HIDDEN_ADMIN_SPECIAL = 7
    End Enum

#Region "API Winapi Constants"
    Private Const NERR_Success As Int32 = 0
    Private Const SV_TYPE_SERVER As Int32 = &H2
    Private Const SV_TYPE_DOMAIN_ENUM As Int32 = &H80000000I
    Private Const SV_TYPE_DOMAIN_CTRL As Int32 = &H8
    Private Const SV_TYPE_DOMAIN_BAKCTRL As Int32 = &H10
    ''' <summary>
    ''' Returned when not every entry fit; the methods treat it like success and read only the
    ''' entriesRead records they received.
    ''' </summary>
    Private Const ERROR_MORE_DATA As Int32 = 234
#End Region

#Region "API Function"
    Private Declare Auto Function NetShareEnum Lib "netapi32.dll" (ByVal servername As String, ByVal level As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByRef resume_handle As Integer) As Int32
    Private Declare Auto Function NetApiBufferFree Lib "netapi32.dll" (ByVal buf As IntPtr) As Int64
    Private Declare Auto Function NetApiBufferFree Lib "Netapi32.dll" (ByVal [ptr] As Integer) As Int32
    Private Declare Auto Function lstrcpyA Lib "kernel32" (ByVal lpString1 As String, ByVal lpString2 As Integer) As Int32
    Private Declare Unicode Function NetServerEnum Lib "netapi32" (ByVal servername As IntPtr, ByVal level As Integer, ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, ByVal servertype As Integer, ByVal domain As IntPtr, ByVal [Resume] As IntPtr) As Integer
#End Region
#End Region

#Region "Methods"

    Public Function GetDomains(ByRef DomainNames() As String) As Integer

        Dim entriesRead As Integer
        Dim totalEntries As Integer
        Dim servInfo As SERVER_INFO_100
        Dim psi As IntPtr
        Dim bufPtr As IntPtr
        Dim sizeOf As Integer
        Dim i As Integer

        ' -1 lets the API allocate as much as it needs, so one call normally returns every entry.
        Dim maxLen As Int32 = -1
        sizeOf = 100
        Dim iret As Integer
        Dim res As Int32 = 0
        Try
            bufPtr = Nothing
            ' psi is still zero here, so both the server and the domain are passed as null,
            ' meaning the local machine and its own domain; sizeOf supplies level 100.
            iret = NetServerEnum(psi, sizeOf, bufPtr, maxLen, entriesRead, totalEntries, SV_TYPE_DOMAIN_ENUM, psi, IntPtr.Zero)
            If iret = 0 OrElse iret = ERROR_MORE_DATA Then
                Try
                    ' Array.Resize also creates the array when the caller passes Nothing; zero
                    ' entries yield an empty array.
                    Array.Resize(DomainNames, entriesRead)
                    psi = bufPtr
                    For i = 0 To entriesRead - 1
                        servInfo = DirectCast(Marshal.PtrToStructure(psi, GetType(SERVER_INFO_100)), SERVER_INFO_100)
                        DomainNames(i) = servInfo.sv100_name
                        ' On 64-bit, the Integer is padded to 8 bytes and followed by an 8-byte
                        ' pointer, giving 16 bytes per record, so record 2 starts at bufPtr + 32.
                        psi = New IntPtr(psi.ToInt64() + Marshal.SizeOf(servInfo))
                    Next i
                Catch ex As Exception
                    res = Err.Number
                End Try
            Else
                res = iret
            End If
        Catch ex As Exception
            res = Err.Number
        Finally
            ' Runs on every path, including exceptions, so a buffer the API filled is always
            ' released exactly once.
            If IntPtr.Zero <> bufPtr Then
                NetApiBufferFree(bufPtr)
            End If
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Passes the plain server flag to getServers and returns its result code unchanged.
    ''' </summary>
    Public Function GetServersInDomain(ByVal DomainName As String, ByRef ServerNames() As String) As Integer
        Dim s As Integer = 0
        Try
            Dim iret As Integer = getServers(DomainName, SV_TYPE_SERVER, ServerNames)
            If iret <> 0 Then
                s = iret
            End If
        Catch ex As Exception
            s = Err.Number
        End Try
        Return s
    End Function

    Private Function getServers(ByVal domain As String, ByVal mask As Integer, ByRef ServerNames() As String) As Integer
        Dim entriesRead As Integer
        Dim totalEntries As Integer
        Dim servInfo As SERVER_INFO_101
        Dim psi As IntPtr
        Dim bufPtr As IntPtr
        Dim sizeOf As Integer
        Dim i As Integer

        Dim maxLen As Int32 = -1
        sizeOf = 101
        Dim iret As Int32
        Dim res As Int32 = 0
        Try
            bufPtr = Nothing
            ' The domain name is copied to unmanaged memory only for the duration of the call and
            ' is freed before the result is checked.
            Dim ptrDomain As IntPtr = Runtime.InteropServices.Marshal.StringToHGlobalAuto(domain)
            iret = NetServerEnum(Nothing, sizeOf, bufPtr, maxLen, entriesRead, totalEntries, mask, ptrDomain, IntPtr.Zero)
            Runtime.InteropServices.Marshal.FreeHGlobal(ptrDomain)
            If iret = 0 OrElse iret = ERROR_MORE_DATA Then
                Try
                    Array.Resize(ServerNames, entriesRead)
                    psi = bufPtr
                    For i = 0 To entriesRead - 1
                        servInfo = DirectCast(Marshal.PtrToStructure(psi, GetType(SERVER_INFO_101)), SERVER_INFO_101)
                        ' A record with no name makes ToString throw; the catch then returns
                        ' Err.Number with ServerNames already resized but only partly filled.
                        ServerNames(i) = servInfo.sv101_name.ToString
                        ' On 64-bit, the stride is 4 + 4 padding + 8 + three 4-byte integers + 4
                        ' padding + 8 = 40 bytes.
                        psi = New IntPtr(psi.ToInt64() + Marshal.SizeOf(servInfo))
                    Next i
                Catch ex As Exception
                    res = Err.Number
                End Try
            Else
                res = iret
            End If
        Catch ex As Exception
            res = Err.Number
        Finally
            If IntPtr.Zero <> bufPtr Then
                NetApiBufferFree(bufPtr)
            End If
        End Try
        Return res
    End Function

    Public Function GetDomainControllersInDomain(ByVal DomainName As String, ByRef ServerNames() As String) As Integer
        Dim r As Integer = 0
        Try
            ' OR-ing the two controller flags requests both primary and backup controllers in a
            ' single call.
            Dim iret As Integer = getServers(DomainName, SV_TYPE_DOMAIN_CTRL Or SV_TYPE_DOMAIN_BAKCTRL, ServerNames)
            If iret <> 0 Then
                r = iret
            End If
        Catch ex As Exception
            r = Err.Number
        End Try
        Return r
    End Function

    Public Function GetSharesInServer(ByVal ServerName As String, ByVal SharedType As ShareFolderType, ByRef ShareColl() As String) As Integer
        Dim folders As Integer
        Dim count As Integer = 1
        Dim totalEntries As Integer = Nothing
        Dim iret As Integer
        Dim ptrBuffer As System.IntPtr = IntPtr.Zero, p As IntPtr
        Dim t As Integer = 0
        Dim R As Integer = 0
        Try
            ' count supplies level 1; the trailing Nothing passes 0 as the resume handle, so
            ' enumeration starts at the first share.
            iret = NetShareEnum(ServerName, count, ptrBuffer, -1, folders, totalEntries, Nothing)
            If iret = 0 OrElse iret = ERROR_MORE_DATA Then
                Dim ShInfo As SHARE_INFO_502
                Dim SrcSI As Type = GetType(SHARE_INFO_502)
                Dim SIsize As Int32 = Marshal.SizeOf(SrcSI)
                ' Addresses are kept as Int64 so the pointer arithmetic works in both 32- and
                ' 64-bit processes.
                Dim POITER_TO_SI As Int64 = ptrBuffer.ToInt64
                Dim listSH502 As New List(Of String)

                While R < folders
                    p = New IntPtr(POITER_TO_SI)
                    ShInfo = CType(Marshal.PtrToStructure(p, SrcSI), SHARE_INFO_502)
                    ' Both operands fold to constants: 1 And 2 And 3 And 4 gives 0 (SHARES_ALL),
                    ' and 5 Or 3 Or 4 gives 7, so either selector keeps every share.
                    If (SharedType = (ShareFolderType.SHARES_VISIBLE And ShareFolderType.SHARES_HIDDEN And ShareFolderType.SHARES_ADMIN And ShareFolderType.SHARES_SPECIAL) Or (SharedType = (ShareFolderType.SHARES_VISIBLE_HIDDEN Or ShareFolderType.SHARES_ADMIN Or ShareFolderType.SHARES_SPECIAL))) Then
                        listSH502.Add(ShInfo.netname)
                    ElseIf (SharedType = ShareFolderType.SHARES_VISIBLE Or SharedType = ShareFolderType.SHARES_HIDDEN Or (SharedType = (ShareFolderType.SHARES_VISIBLE_HIDDEN))) Then
                        ' Type 0 is a plain disk share, so these three selectors drop every share
                        ' with any other type.
                        If ShInfo.FShareType = 0 Then
                            listSH502.Add(ShInfo.netname)
                        End If
                    ElseIf (SharedType = (ShareFolderType.SHARES_ADMIN) And ShInfo.FShareType = CType(&H80000000I, Int64)) Then
                        listSH502.Add(ShInfo.netname)
                    ElseIf (SharedType = (ShareFolderType.SHARES_SPECIAL) And (ShInfo.FShareType = CType(&H80000003I, Int32))) Then
                        listSH502.Add(ShInfo.netname)
                    ElseIf (SharedType = (ShareFolderType.SHARES_VISIBLE_HIDDEN_ADMIN) And (ShInfo.FShareType <> CType(&H80000003I, Int32))) Then
                        listSH502.Add(ShInfo.netname)
                    End If
                    R = R + 1
                    POITER_TO_SI += SIsize
                End While
                ' ShareColl is replaced only after a successful enumeration; on failure the
                ' caller's array is left as it was passed.
                Array.Resize(ShareColl, listSH502.Count)
                listSH502.CopyTo(ShareColl)
            Else
                t = iret
            End If
        Catch ex As Exception
            t = Err.Number
        Finally
            If IntPtr.Zero <> ptrBuffer Then
                NetApiBufferFree(ptrBuffer)
            End If

        End Try
        Return t
    End Function
#End Region

End Class
