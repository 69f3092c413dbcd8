Namespace NorbeVo
''' <summary>
''' What UserProfile hands to the account profile dialog: where the profile store lies, the log
''' file, the product version written with each profile, and the UserProfile that opened it.
''' </summary>
Public Class UserProfileInfo
    Public Property AppPath As String = String.Empty
    Public Property ScanProfileMode As Integer
    Public Property ErrorLogFileName As String = String.Empty
    Public Property ProductVersion As String = String.Empty
    Public Property ProfileObject As UserProfile
    ''' <summary>The Access file of the profiles, or the SQL Server database name.</summary>
    Public Property DatabasePath As String = String.Empty
End Class
End Namespace
