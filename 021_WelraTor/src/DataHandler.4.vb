' Maps a resource name to the full path of its data file under GStr_Path, so other DataHandler
' code can find the store for a resource; empty or unknown mappings come back as an empty string.
Option Explicit On
Imports VB = Microsoft.VisualBasic

Imports Microsoft.Win32
Imports IxtaVik.ARKWEDB
Imports ARKWECommon


Partial Public Class DataHandler


#Region "  Initialisation  "

#End Region


#Region "  Generic Functions   "

    ''' <summary>
    ''' Builds the path by appending a fixed file name to GStr_Path with no separator added, so with
    ''' GStr_Path "C:\Data\" the name "Events" yields "C:\Data\ARKEvent.ark".
    ''' </summary>
    Public Function DbName(Optional ByVal AStr_Resource As String = ".") As String
        Try
            ' associated resource quand on veut utiliser une méthode à la place d'une variable
            If AStr_Resource = "." Then AStr_Resource = GStr_Resource
            ' Matching is on the whole resource string, so any variant spelling falls through to
            ' Case Else.
            Select Case AStr_Resource
                ' These five resources share one file, so records for each must be told apart
                ' inside it.
                Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                    DbName = GStr_Path & "ARKInfo.src"
                Case "DomainList", "ServerList"
                    DbName = GStr_Path & "ARKMain.lst"
                Case "Domains" : DbName = GStr_Path & "ARKDom.ark"
                Case "Resources", "Shares and Resources" : DbName = GStr_Path & "ARKResource.ark"
                Case "Applications" : DbName = GStr_Path & "ARKApplication.ark"
                Case "Reports" : DbName = GStr_Path & "ARKBR.ark"
                Case "Registrys" : DbName = GStr_Path & "ARKRegistry.ark"
                Case "TempScheduleInfo" : DbName = GStr_Path & "tmpSchduleInfo.ark"

                Case "Enumerator" : DbName = GStr_Path & "Enumeration.ark"
                ' EvalSettings deliberately maps to no file, giving the same empty result as an
                ' unknown name.
                Case "EvalSettings" : DbName = ""
                Case "NetworkConfigurations" : DbName = GStr_Path & "ARKSysNetConfig.ark"
                Case "OSInfos" : DbName = GStr_Path & "ARKSysOSInfo.ark"
                Case "PrinterInfos" : DbName = GStr_Path & "ARKSysPrinterInfo.ark"
                Case "HardwareInfos" : DbName = GStr_Path & "ARKSysHardwareInfo.ark"
                Case "IEConfigurations" : DbName = GStr_Path & "ARKSysIEConfig.ark"
                Case "DisplayConfigurations" : DbName = GStr_Path & "ARKSysDisplayConfig.ark"
                Case "ComputerStatusInfos" : DbName = GStr_Path & "ARKSysComputerStatusInfo.ark"
                Case "EnvironmentInfos" : DbName = GStr_Path & "ARKEnvironmentInfo.ark"
                Case "Archive" : DbName = GStr_Path & "Archive.src"
                Case "Services" : DbName = GStr_Path & "ARKService.ark"
                Case "Users", "Users and Groups" : DbName = GStr_Path & "ARKUser.ark"
                Case "Policies" : DbName = GStr_Path & "ARKPolicy.ark"
                Case "Events" : DbName = GStr_Path & "ARKEvent.ark"
                Case "Inventory Summary" : DbName = GStr_Path & "ARKInventoryReports.ark"

                ' Unrecognised names return an empty string rather than raising, so callers must
                ' check for it.
                Case Else : DbName = ""
            End Select
        Catch ex As Exception
            ' After logging, the function returns DbName unassigned, which is Nothing rather than
            ' an empty string.
            WriteToLog(Err.Number, ex.Message, "DB Name", MODULE_NAME)
        End Try
    End Function

#End Region

End Class
