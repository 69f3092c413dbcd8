' Builds the SQL text for a printer inventory report and runs its data collection. From, Fields
' and Tables read the tab name held by the shared DataHandler and take the text after its first
' hyphen as the collection key; they produce content only for the key "Printers". Query joins
' either the custom field list or the default one with the From clause and any filter. Collect
' checks the stored report status, may clear the domain's existing rows, and then hands the
' connection settings to an IxtaVik.PrinterInfo object that gathers the data. GObj_DataHandler
' must be set before any query member or Collect is used.
Option Explicit On
Imports IxtaVik
Imports ARKWECommon
Imports Utilities
Imports Utilities.DatabaseHelpers
Imports System.Windows.Forms
''' <summary>
''' The ProgId attribute lets COM clients create this class by the name
''' "PrinterInfo_NET.PrinterInfo".
''' </summary>
<System.Runtime.InteropServices.ProgId("PrinterInfo_NET.PrinterInfo")> Public Class PrinterInfo
    Const MODULE_NAME = "PrinterInfo"
    Private mobjDataHandler As DataHandler
    Private mobjConnectionMGR As Object
    Private mstrUserName As String
    Private mstrUserPassword As String
    ''' <summary>
    ''' These four settings are stored only so that Collect can copy them unchanged onto the
    ''' collector object.
    ''' </summary>
    Private mEnumMode As Integer
    Private mDC As Boolean
    Private mServers As Boolean
    Private mComputers As Boolean

    Public Property EnumMode() As Integer
        Get
            EnumMode = mEnumMode
        End Get
        Set(ByVal value As Integer)
            mEnumMode = value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = mstrUserName
        End Get
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = mstrUserPassword
        End Get
        Set(ByVal Value As String)
            mstrUserPassword = Value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject()
        Set(ByVal value)
            mobjConnectionMGR = value
        End Set
    End Property
    Public WriteOnly Property GObj_DataHandler()
        Set(ByVal value)
            mobjDataHandler = value
        End Set
    End Property
    Public Property DomainControllers() As Boolean
        Get
            DomainControllers = mDC
        End Get
        Set(ByVal Value As Boolean)
            mDC = Value
        End Set
    End Property
    Public Property Servers As Boolean
        Get
            Servers = mServers
        End Get
        Set(ByVal Value As Boolean)
            mServers = Value
        End Set
    End Property

    Public Property Computers As Boolean
        Get
            Computers = mComputers
        End Get
        Set(ByVal Value As Boolean)
            mComputers = Value
        End Set
    End Property


    Public ReadOnly Property Categories() As String()
        Get
            Dim lstrArray() As String
            lstrArray = {"Printers"}
            ' Each call builds a new one-element array, and Clone returns a copy of it as Object,
            ' which is converted back to String().
            Categories = lstrArray.Clone
        End Get
    End Property

    Private ReadOnly Property From() As String
        Get
            On Error GoTo ErrHandler
            ' Example: a tab value of "Reports-Printers" has its hyphen at position 8, so Mid
            ' starts at 9 and yields "Printers". With no hyphen, InStr returns 0, Mid starts at 1,
            ' and the whole tab name becomes the key.
            Dim lStr_CollectionKey As String = Mid(mobjDataHandler.GStr_Tab, InStr(mobjDataHandler.GStr_Tab, "-") + 1)
            Select Case lStr_CollectionKey
                Case "Printers"
                    ' A Dbase3 back end uses the bare table name. Other back ends use
                    ' database.dbo.[prefix + tblPrinters], where the prefix comes from the table
                    ' timestamp. Both forms end in a WHERE on the current domain.
                    If ADConnectionManager.BackEndDatabase = ADBackEndTypeE.Dbase3 Then
                        From = " From [tblPrinters] Where DomainName=" & Quotes(mobjDataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName & "]" & ".dbo." & "[" & GetSQLTablesPrefixName("PrinterInfos", mobjDataHandler.Gstr_TableTimeStamp) & "tblPrinters] Where DomainName=" & Quotes(mobjDataHandler.GStr_Domain)
                    End If
                Case Else
                    From = ""
            End Select
            Exit Property
' On failure the error is logged and the property returns Nothing, which Len treats as length 0.
ErrHandler:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "From")
            Exit Property
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrHandler
            Dim lStr_CollectionKey As String = Mid(mobjDataHandler.GStr_Tab, InStr(mobjDataHandler.GStr_Tab, "-") + 1)
            Select Case lStr_CollectionKey
                Case "Printers"
                    Fields = "[Host Name], [Printer Name], [Description], [Location], [Share Name], [Port Name], [Driver Name]"
                Case Else
                    Fields = ""
            End Select
            Exit Property
ErrHandler:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Fields")
            Exit Property
        End Get
    End Property
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrHandler
            Dim strTables() As String = Nothing
            ' The key is derived in the same way as in From and Fields, so all three members stay
            ' in step for a given tab.
            Dim lStr_CollectionKey As String = Mid(mobjDataHandler.GStr_Tab, InStr(mobjDataHandler.GStr_Tab, "-") + 1)
            Select Case lStr_CollectionKey
                Case "Printers"
                    ReDim strTables(0)
                    strTables(0) = "[" & GetSQLTablesPrefixName("PrinterInfos", mobjDataHandler.Gstr_TableTimeStamp) & "tblPrinters]"
            End Select
            ' The caller receives a copy, so changing the returned array cannot affect later
            ' calls.
            Tables = strTables.Clone
            Exit Property
ErrHandler:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Tables")
            Exit Property
        End Get
    End Property
    Private ReadOnly Property strCustomizedQuery() As String
        Get
            strCustomizedQuery = GetCustom(mobjDataHandler)
        End Get
    End Property
    Private ReadOnly Property strFilterCriteria() As String
        Get
            strFilterCriteria = GetFilter(mobjDataHandler)
        End Get
    End Property
    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Unlike Query, this text has no DISTINCT, ignores custom fields and never adds a
            ' filter.
            DefaultQuery = "Select  " & Fields & From
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            Dim lstrFields, lstrFilter As String
            lstrFields = strCustomizedQuery
            ' If no custom field list is stored, the default column list from Fields is used
            ' instead.
            If Len(lstrFields) = 0 Then lstrFields = Fields
            lstrFilter = strFilterCriteria
            ' The filter is joined with " And " because From already ends in "Where
            ' DomainName=...". Without it, the extra condition would follow the WHERE clause
            ' directly and the SQL would be invalid.
            If Len(lstrFilter) Then lstrFilter = " And " & lstrFilter
            Query = "Select distinct " & lstrFields & From & lstrFilter
        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim lstrCriteria As String = GetFilter(mobjDataHandler)
            ' Trim makes a filter made only of spaces count as no filter.
            If Len(Trim(lstrCriteria)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim lstrQueryFields As String = GetCustom(mobjDataHandler)
            If Len(Trim(lstrQueryFields)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer _
    , Optional ByRef iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "" _
    , Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrHandler
        Dim blnShowMsg, blnClosing As Boolean
        Dim lngResponse As MsgBoxResult
        Dim i As Short
        Dim objPrinterInfo As Object
        Dim pCollectionKey, pResourceName, pDBName As String

        ' A positive window handle means the call is interactive. Message boxes are shown only in
        ' that case.
        If lngWndHandle > 0 Then
            blnShowMsg = True
        Else
            blnShowMsg = False
        End If

        With mobjDataHandler
            pResourceName = mobjDataHandler.GStr_Resource
            pCollectionKey = mobjDataHandler.CollectionKey()
            ' IIf evaluates both of its arguments, so DbName and SingleSQLDbName are both called
            ' whatever the back end is.
            pDBName = IIf(ADConnectionManager.BackEndDatabase = ADBackEndTypeE.Dbase3, mobjDataHandler.DbName(pResourceName), mobjDataHandler.SingleSQLDbName(pResourceName))
            ' The result stays True unless the user picks Cancel at the prompt below.
            Collect = True
            ' A forced refresh skips the status check and goes straight to clearing the old rows.
            If blnRefreshData = True Then GoTo CollectProceed
            strStatus = GetReportStatus(.GStr_Domain, pCollectionKey, pDBName, blnShowMsg, mobjDataHandler.GetTableResName("PrinterInfos"), GeneratedDate, mobjDataHandler.Gstr_TableTimeStamp)
            ' "Error" and "Done" return at once, and the status is passed back through strStatus.
            ' Any other status that is not "Cancelled" goes to StartCollect without clearing
            ' existing rows.
            Select Case strStatus
                Case "Error"
                    Exit Function
                Case "Done"
                    Exit Function
                Case "Cancelled"
                    ' When the call is not interactive, a cancelled earlier run is left as it is
                    ' and no collection starts.
                    If Not blnShowMsg Then Exit Function
                    lngResponse = MsgBox("The previous data collection was canceled." & vbCrLf & _
                                        "Do you want to refresh data?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel _
                                        + MsgBoxStyle.AbortRetryIgnore, "SELLETO")
                    Select Case lngResponse
                        Case MsgBoxResult.Cancel
                            Collect = False
                            Exit Function
                        Case MsgBoxResult.No
                            Exit Function
                        Case MsgBoxResult.Yes
                            GoTo CollectProceed
                    End Select
                Case Else
            End Select
            GoTo StartCollect
CollectProceed:
            ' Deletes only this domain's rows from each report table, so data for other domains in
            ' the same tables is kept.
            For i = 0 To UBound(Tables)
                If ADConnectionManager.BackEndDatabase = ADBackEndTypeE.Dbase3 Then
                    Zap(Tables(i), mobjDataHandler.DbName("."), "DomainName=" & Quotes(mobjDataHandler.GStr_Domain))
                Else
                    ZapSQLTable(Tables(i), mobjDataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(mobjDataHandler.GStr_Domain))
                End If
            Next
            ' The domain's status row for this report is deleted as well. The status read after
            ' collection then reflects the new run and not the earlier one.
            If ADConnectionManager.BackEndDatabase = ADBackEndTypeE.Dbase3 Then
                Zap("tblStatus", mobjDataHandler.DbName("."), "Src=" & Quotes(mobjDataHandler.GStr_Domain) _
                & " And ReportName=" & Quotes(mobjDataHandler.CollectionKey))
            Else
                ZapSQLTable(GetSQLTablesPrefixName("PrinterInfos", mobjDataHandler.Gstr_TableTimeStamp) & "tblStatus", mobjDataHandler.SingleSQLDbName("."), "Src=" & Quotes(mobjDataHandler.GStr_Domain) _
                & " And ReportName=" & Quotes(mobjDataHandler.CollectionKey))
            End If
        End With
StartCollect:
        ' The collector is held as Object, so its members are resolved at run time.
        objPrinterInfo = New IxtaVik.PrinterInfo()
        With objPrinterInfo
            .Apppath = mobjDataHandler.GStr_Path
            .DomainName = mobjDataHandler.GStr_Domain
            .ConnectAsUser = ConnectAsUserName
            .ConnectAsPassword = ConnectAsUserPassword
            .ConnectionMGRObject = mobjConnectionMGR
            .ErrorLogFileName = mobjDataHandler.GStr_Path & "SELLETOErrorLog.Log"
            .TimeStamp = mobjDataHandler.Gstr_TableTimeStamp
            .EnumMode = EnumMode
            .DC = DomainControllers
            .Servers = Servers
            .Computers = Computers
            ' The wait cursor stays on while CollectData runs and is reset straight after it, and
            ' again during cleanup.
            Cursor.Current = Cursors.WaitCursor
            ' The collection key is passed in both the first and the third argument.
            .CollectData(pCollectionKey, pResourceName, pCollectionKey, pDBName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
            With mobjDataHandler
                Cursor.Current = Cursors.Default
            End With
        End With
CloseModule:
        ' This flag marks that cleanup has started. An error from here on resumes at the next line
        ' instead of jumping back to CloseModule again.
        blnClosing = True
        objPrinterInfo = Nothing
        ' The status is read again after collection and returned to the caller through the ByRef
        ' strStatus.
        strStatus = GetReportStatus((mobjDataHandler.GStr_Domain), pCollectionKey, pDBName, blnShowMsg, (mobjDataHandler.GetTableResName("PrinterInfos")), GeneratedDate, mobjDataHandler.Gstr_TableTimeStamp)
        Cursor.Current = Cursors.Default
        Exit Function
ErrHandler:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Collect")
        ' Errors raised before cleanup are logged and then sent to CloseModule, so the collector
        ' is released and the status is still refreshed.
        If blnClosing Then Resume Next
        Resume CloseModule
    End Function
End Class
