''' <summary>
''' Kind of a line the runner writes to ARKWEErrorLog.Log; its value stands in the error-number
''' column of WriteToLogFile, so an information line carries 0 (no error).
''' </summary>
Public Enum eTrace As Integer
    Info = 0
End Enum

''' <summary>
''' ScheduleModule.BackEndDatabase under the name the folder-permission code compares it with
''' (Access 0; anything else is SQL Server).
''' </summary>
Public Enum gEnmBackEndDatabase As Integer
    BEAccess = 0
End Enum

''' <summary>
''' The SQL Server sign-in (CurrentAuthMode: Windows 0, SQL Server 1); the connection code also
''' compares the back end (Access 0, SQL Server 1) with these numbers.
''' </summary>
Public Enum AuthenticationMode As Integer
    Windows = 0
    SQLServer = 1
End Enum
