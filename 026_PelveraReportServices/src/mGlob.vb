Imports System.Data.SqlClient

''' <summary>
''' Process-wide state shared by every ScheduleExporter. Each constructor and export call overwrites
''' these fields, so two exporters in one process see each other's values.
''' </summary>
Public Module mGlob
    'Added Product Name and Version 
    Public strApplication As String
    Public ErrLogFilePath As String
    Public Productname As String
    Public productVersion As String
    'Added Product Name and Version 
    Public Const NO As Int16 = 0
    ''' <summary>
    ''' -1 is the integer value of True in Visual Basic, so YES compares equal to CInt(True).
    ''' </summary>
    Public Const YES As Int16 = -1
    Public LicenseMessage As String
    Public EVAL_RECORD_COUNT As Long
    Public LicensedUserCount As Int16
    Public EvalCounter As Long
    Public strViewName As String
    Public strReadMeFilePath As String
    Public strSQLServerName As String
    Public strSQLServerUserName As String
    Public strSQLServerUserPassword As String
    Public strSqlQuery As String
    Public strSQLDBname As String
    Public CurrentAuthMode As AuthenticationMode  ' to hold the current Auth mode is used
    Public Enum AuthenticationMode
        WindowsAuthentication = 1
        SQLAuthentication = 2
    End Enum
    Public LicenseType As String
    Public isMultiquery As Boolean = False
    'Added to get running project name to export into html,csv file
    Public ReportFormat As String
    Public IsPageINXLSX, IsNewQuery As Boolean
    Public ExcelColumnCount As Long
    Public Function WriteToLog(ByVal Number As String, ByVal Description As String, ByVal Source As String, ByVal FunctionName As String) As Boolean
        Dim strFileName As String
        ' Any failure while writing is swallowed, so logging from a Catch block cannot raise a
        ' second exception.
        Try
            ' The file name is appended with no separator, so ErrLogFilePath must end in one.
            ' "C:\Logs\" gives "C:\Logs\ErrorLog.log", but "C:\Logs" gives "C:\LogsErrorLog.log".
            strFileName = ErrLogFilePath & "ErrorLog.log"
            Dim sw As IO.StreamWriter
            sw = System.IO.File.AppendText(strFileName)
            sw.WriteLine("--------------------------------------------------------------------------------------")
            sw.WriteLine("Pelvera " & Productname)
            sw.WriteLine(Date.Now)
            sw.WriteLine("   Error Number : " & Number)
            sw.WriteLine("   Function : " & FunctionName)
            sw.WriteLine("   Source : " & Source)
            sw.WriteLine("   Error Desc : " & Description)
            sw.WriteLine("--------------------------------------------------------------------------------------")
            sw.Flush()
            sw.Close()
        Catch
        End Try
    End Function
End Module
