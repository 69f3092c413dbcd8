' Declarations shared across the monitor code: the application path, a user32 import, status and
' error constants, and enums. The numeric values of the cursor type, lock type and cursor location
' enums equal ADO's own constants, and mFunctions passes them straight to OpenRecordSet.
Imports Microsoft.Win32

Imports Pelvera.Win.Application
Imports System.Data.SqlTypes


Module mVariables
    Public gstrAppPath As String

#Region "Api Declarations"
    ''' <summary>
    ''' user32 call that reports whether mouse or keyboard input is waiting in the calling thread's
    ''' message queue.
    ''' </summary>
    Public Declare Function GetInputState Lib "user32" () As Integer
#End Region

    Public Const DESC_ERROR_CANCELLED As String = "The operation was canceled by the user."
    Public Const DB_REPORT_STATUS_COLLECTED As String = "D"
    Public Const DB_REPORT_STATUS_CANCELLED As String = "C"
    ''' <summary>
    ''' Equals ADO's execute option for running a command that returns no rows.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = 128

    'Scan Options
    Enum ScanOptionEnum
        SCAN_OPTION_ALL
        SCAN_OPTION_SELECTED
        SCAN_OPTION_FROM_SCAN_PROFILE
    End Enum
#Region " Recordset CursorTypeEnum Values."
    Enum CursorTypeEnum
        ''' <summary>
        ''' Values 0 to 3 match ADO's CursorTypeEnum; mFunctions uses forward-only.
        ''' </summary>
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum
#End Region

#Region " Recordset LockTypeEnum Values."
    Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum
#End Region

#Region " Recordset CursorLocationEnum Values."
    Enum CursorLocationEnum
        adUseNone = 1
        adUseServer = 2
        adUseClient = 3
    End Enum
#End Region
    Enum ConMGRConnectionStatusEnum
        ConMGRConnectionStatusUnknown = -1
        ConMGRConnectionStatusNotConnected = 0
        ConMGRConnectionStatusConnected = 1
        ConMGRConnectionStatusCancelled = 2
    End Enum
End Module
