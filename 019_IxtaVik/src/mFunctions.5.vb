Partial Module mFunctions

    ''' <summary>
    ''' Server type bits of SERVER_INFO_101.sv101_type under their SDK names.
    ''' </summary>
    <Flags()> Public Enum ServerTypes
        SV_TYPE_WORKSTATION = &H1
        SV_TYPE_SQLSERVER = &H4
        SV_TYPE_DOMAIN_CTRL = &H8
        SV_TYPE_DOMAIN_BAKCTRL = &H10
        SV_TYPE_TIME_SOURCE = &H20
        SV_TYPE_NOVELL = &H80
        SV_TYPE_PRINTQ_SERVER = &H200
        SV_TYPE_SERVER_UNIX = &H800
    End Enum

    ''' <summary>
    ''' Win32_LogicalDisk.DriveType of a local fixed disk.
    ''' </summary>
    Public Enum WMIDriveType
        DriveFixed = 3
    End Enum

End Module
