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
            WriteToLog = True
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Highlight helpers of the Append methods: each tells whether a cell value stands in its list
    ''' (case-insensitive) and, on a match, sets the caller's flag, which stays set for the call.
    ''' A list that is Nothing matches nothing. strHeader names the column being tested.
    ''' </summary>
    Public Function IsListContaningItem(ByVal strValue As String, ByVal lstItems As List(Of String), ByVal strHeader As String, ByRef IsMatched As Boolean) As Boolean
        If lstItems Is Nothing OrElse String.IsNullOrEmpty(strValue) Then Return False
        If lstItems.Exists(Function(strItem) String.Equals(strItem, strValue, StringComparison.InvariantCultureIgnoreCase)) Then
            IsMatched = True
            Return True
        End If
        Return False
    End Function
    Public Function IsListContaningPermissioons(ByVal strValue As String, ByVal lstPermissions As List(Of String), ByVal strHeader As String, ByRef IsMatched As Boolean) As Boolean
        Return IsListContaningItem(strValue, lstPermissions, strHeader, IsMatched)
    End Function
    Public Function IsListContaningselectedAccounts(ByVal strValue As String, ByVal lstAccounts As List(Of String), ByVal strHeader As String, ByRef IsMatched As Boolean) As Boolean
        Return IsListContaningItem(strValue, lstAccounts, strHeader, IsMatched)
    End Function
    ''' <summary>
    ''' Compare-ACL match of one cell against one key; when Columnkey is given, only that column is
    ''' tested.
    ''' </summary>
    Public Function IsListContaningValue(ByVal strValue As String, ByVal strKey As String, ByVal strHeader As String, ByVal Columnkey As String, ByRef IsMatched As Boolean) As Boolean
        If Not String.IsNullOrEmpty(Columnkey) AndAlso Not String.Equals(strHeader, Columnkey, StringComparison.InvariantCultureIgnoreCase) Then Return False
        If String.Equals(strValue, strKey, StringComparison.InvariantCultureIgnoreCase) Then
            IsMatched = True
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Text of the "Highlight Comments" cell for the flags set by the helpers above.
    ''' </summary>
    Public Function GetHighlightcomments(ByVal IsItemHighlighted As Boolean, ByVal IsPermissionHighlighted As Boolean, ByVal IsAccountSelected As Boolean) As String
        Dim lstComments As New List(Of String)
        If IsItemHighlighted Then lstComments.Add("Highlighted item")
        If IsPermissionHighlighted Then lstComments.Add("Highlighted permission")
        If IsAccountSelected Then lstComments.Add("Selected account")
        Return String.Join("; ", lstComments)
    End Function
End Module
