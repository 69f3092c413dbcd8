' Maps a resource, table or navigation name to the path of the data file that holds it. Most names
' resolve to a fixed file name under GStr_Path.
Imports ARKWECommon

Partial Public Class DataHandler

    'Map navigation/ADO Table Names/ARK File Names to the database naming convention
    Public Function DbNameWithCount(ByVal AStr_Resource As String, ByVal Count As Integer) As String
        ' "." stands for the current resource held in GStr_Resource, so callers can ask for the
        ' active resource's file without naming it.
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                DbNameWithCount = GStr_Path & "ARKInfo.src"
            Case "DomainList", "ServerList"
                DbNameWithCount = GStr_Path & "ARKMain.lst"
            Case "Domains"
                DbNameWithCount = GStr_Path & "ARkDom.ark"
            Case "Resources", "Shares and Resources"
                DbNameWithCount = GStr_Path & "ARKResource.ark"
            Case "Applications"
                DbNameWithCount = GStr_Path & "ARKApplication.ark"
            Case "Reports"
                ' Only report files carry Count in their name: Count 3 gives GStr_Path &
                ' "ARKBR3.ark".
                DbNameWithCount = GStr_Path & "ARKBR" & Count & ".ark"
            Case "TempScheduleInfo"
                DbNameWithCount = GStr_Path & "tmpSchduleInfo.ark"
            Case "Enumerator"
                DbNameWithCount = GStr_Path & "Enumeration.ark"
            Case "EvalSettings"
                DbNameWithCount = CurrentPathNew("ARKevn.dat", True)
            Case "Archive"
                DbNameWithCount = GStr_Path & "Archive.src"
            Case "Power Search"
                DbNameWithCount = GStr_Path & "PowerSearch.dat"
            Case Else
                ' Unrecognised names yield an empty string rather than an error.
                DbNameWithCount = ""
        End Select
    End Function

End Class
