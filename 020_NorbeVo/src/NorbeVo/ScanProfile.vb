Imports System.IO

Namespace NorbeVo
''' <summary>
''' Saved scan profiles of the AD reporter: a named list of computers by domain, kept in
''' SavedProfiles.dat of the data folder given to Initialize (tblSavedProfiles one row a profile,
''' tblSavedProfileDetails one row a computer), or on SQL Server in the SCPRCOMP tables of the
''' configured database. Errors are written to the log given to Initialize and end in False.
''' </summary>
Partial Public Class ScanProfile

    Public Enum ScanProfileCreationDispositionEnum
        CREATE_NEW_SCAN_PROFILE = 1
        OPEN_SCAN_PROFILE_DIALOG = 2
        SCAN_PROFILE_CREATION_DISPOSITION_OVERWRITE_EXISTING = 3
    End Enum

    Private Const MODULE_NAME As String = "NorbeVo-ScanProfile"
    Private mStrDbPath As String
    Private mStrLogFile As String
    Private mStrVersion As String = "9.0"

    ''' <summary>Opens the profile store of strDataPath, creating it with its tables the first time.</summary>
    Public Function Initialize(ByVal strDataPath As String, ByVal strLogFile As String, Optional ByVal strVersion As String = "9.0") As Boolean
        Dim objCn As Object = Nothing
        Try
            mStrLogFile = strLogFile
            mStrVersion = strVersion
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                mStrDbPath = Path.Combine(strDataPath, ARKWECommon.mGlob.ENTERPRISE_PROFILE_DB_NAME)
                If Not File.Exists(mStrDbPath) Then
                    If Not Helpers.CommonFunctions.CreateMDB(mStrDbPath, mStrLogFile) Then Return False
                End If
            Else
                mStrDbPath = ARKWECommon.ADConnectionManager.GetSQLDBName()
            End If
            If Not Helpers.CommonFunctions.OpenStore(objCn, mStrDbPath) Then Return False
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                If Not TableExists(objCn, Table("tblSavedProfiles")) Then
                    objCn.Execute("CREATE TABLE [tblSavedProfiles] ([Profile Name] TEXT(150), [Profile Type] LONG, [Version] TEXT(20), [Obsolete] BIT)")
                    objCn.Execute("CREATE TABLE [tblSavedProfileDetails] ([Profile Name] TEXT(150), [Profile Type] LONG, [OS Type Mask] LONG, [DomainName] TEXT(255), [Host Name] TEXT(255), [IP Address] TEXT(100), [Data Source] TEXT(255))")
                End If
            ElseIf Not Helpers.CommonFunctions.ResourceTableExistsSQL(objCn, Table("tblSavedProfiles"), mStrLogFile) Then
                objCn.Execute("Create table [" & Table("tblSavedProfiles") & "] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Version] nvarchar(20), [Obsolete] bit)")
                objCn.Execute("Create table [" & Table("tblSavedProfileDetails") & "] ([Profile Name] nvarchar(150), [Profile Type] Integer, [OS Type Mask] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255), [IP Address] nvarchar(100), [Data Source] nvarchar(255))")
            End If
            Return True
        Catch ex As Exception
            Log(ex, "Initialize")
            Return False
        Finally
            Helpers.CommonFunctions.CloseStore(objCn)
        End Try
    End Function

    ''' <summary>
    ''' Saves the computers ("DOMAIN\HOST" or "HOST") as the profile strProfileName. An existing
    ''' profile of that name is replaced only with SCAN_PROFILE_CREATION_DISPOSITION_OVERWRITE_EXISTING.
    ''' </summary>
    Public Function CreateProfileFromComputerList(ByVal strProfileName As String, ByVal eProfileType As ARKWECommon.mVariables.ScanProfileTypeEnum, ByVal eDisposition As ScanProfileCreationDispositionEnum, ByVal arrComputers As Object) As Boolean
        Dim objCn As Object = Nothing
        Try
            If String.IsNullOrEmpty(Trim(strProfileName)) OrElse Not Helpers.CommonFunctions.OpenStore(objCn, mStrDbPath) Then Return False
            If Not Helpers.CommonFunctions.Run(objCn, "SELECT [Profile Name] FROM [" & Table("tblSavedProfiles") & "] WHERE [Profile Name] = ?", strProfileName).EOF Then
                If eDisposition <> ScanProfileCreationDispositionEnum.SCAN_PROFILE_CREATION_DISPOSITION_OVERWRITE_EXISTING Then Return False
                Helpers.CommonFunctions.Run(objCn, "DELETE FROM [" & Table("tblSavedProfileDetails") & "] WHERE [Profile Name] = ?", strProfileName)
                Helpers.CommonFunctions.Run(objCn, "DELETE FROM [" & Table("tblSavedProfiles") & "] WHERE [Profile Name] = ?", strProfileName)
            End If
            Helpers.CommonFunctions.Run(objCn, "INSERT INTO [" & Table("tblSavedProfiles") & "] ([Profile Name], [Profile Type], [Version], [Obsolete]) VALUES (?, ?, ?, 0)", strProfileName, CInt(eProfileType), mStrVersion)
            For Each strComputer As String In arrComputers
                Dim strDomain As String = String.Empty
                If InStr(strComputer, "\") > 0 Then
                    strDomain = Left(strComputer, InStr(strComputer, "\") - 1)
                    strComputer = Mid(strComputer, InStr(strComputer, "\") + 1)
                End If
                Helpers.CommonFunctions.Run(objCn, "INSERT INTO [" & Table("tblSavedProfileDetails") & "] ([Profile Name], [Profile Type], [OS Type Mask], [DomainName], [Host Name], [IP Address], [Data Source]) VALUES (?, ?, 0, ?, ?, '', 'Computer List')",
                    strProfileName, CInt(eProfileType), strDomain, strComputer)
            Next
            Return True
        Catch ex As Exception
            Log(ex, "CreateProfileFromComputerList")
            Return False
        Finally
            Helpers.CommonFunctions.CloseStore(objCn)
        End Try
    End Function

    ''' <summary>The names of the saved profiles that are not obsolete, as an array; Nothing when there are none.</summary>
    Public Function GetSavedProfiles(ByRef varProfiles As Object) As Boolean
        Return ReadList("SELECT [Profile Name] FROM [" & Table("tblSavedProfiles") & "] WHERE [Obsolete] = 0 ORDER BY [Profile Name]", varProfiles, Nothing, "GetSavedProfiles")
    End Function

    ''' <summary>The domains of a profile, as an array (Nothing for none), and their count.</summary>
    Public Function GetProfileDomainList(ByVal strProfileName As String, ByRef varDomainList As Object, ByRef varEntriesRead As Object) As Boolean
        Return ReadList("SELECT DISTINCT [DomainName] FROM [" & Table("tblSavedProfileDetails") & "] WHERE [Profile Name] = ?", varDomainList, varEntriesRead, "GetProfileDomainList", strProfileName)
    End Function

    ''' <summary>The computers a profile holds in strDomainName, as an array (Nothing for none), and their count.</summary>
    Public Function GetProfileComputerList(ByVal strProfileName As String, ByVal strDomainName As String, ByRef varComputerList As Object, ByRef varEntriesRead As Object) As Boolean
        Return ReadList("SELECT [Host Name] FROM [" & Table("tblSavedProfileDetails") & "] WHERE [Profile Name] = ? AND [DomainName] = ?", varComputerList, varEntriesRead, "GetProfileComputerList", strProfileName, strDomainName)
    End Function

    ''' <summary>The type a profile was saved with; False when there is no such profile.</summary>
    Public Function GetProfileType(ByVal strProfileName As String, ByRef eProfileType As ARKWECommon.mVariables.ScanProfileTypeEnum) As Boolean
        Dim objCn As Object = Nothing
        Try
            If Not Helpers.CommonFunctions.OpenStore(objCn, mStrDbPath) Then Return False
            Dim objRs As Object = Helpers.CommonFunctions.Run(objCn, "SELECT [Profile Type] FROM [" & Table("tblSavedProfiles") & "] WHERE [Profile Name] = ?", strProfileName)
            If objRs.EOF Then Return False
            eProfileType = CInt(objRs("Profile Type").Value)
            Return True
        Catch ex As Exception
            Log(ex, "GetProfileType")
            Return False
        Finally
            Helpers.CommonFunctions.CloseStore(objCn)
        End Try
    End Function

    Private Function ReadList(ByVal strSql As String, ByRef varList As Object, ByRef varEntriesRead As Object, ByVal strFunction As String, ByVal ParamArray arrValues() As Object) As Boolean
        Dim objCn As Object = Nothing
        Dim lstValues As New List(Of String)
        Try
            If Not Helpers.CommonFunctions.OpenStore(objCn, mStrDbPath) Then Return False
            Dim objRs As Object = Helpers.CommonFunctions.Run(objCn, strSql, arrValues)
            Do While Not objRs.EOF
                lstValues.Add(objRs.Fields(0).Value & "")
                objRs.MoveNext()
            Loop
            varList = If(lstValues.Count = 0, Nothing, lstValues.ToArray())
            varEntriesRead = lstValues.Count
            Return True
        Catch ex As Exception
            Log(ex, strFunction)
            Return False
        Finally
            Helpers.CommonFunctions.CloseStore(objCn)
        End Try
    End Function

    Private Shared Function Table(ByVal strTable As String) As String
        Return Helpers.CommonFunctions.StoreTable("SCPRCOMP", strTable)
    End Function

    Private Shared Function TableExists(ByVal objCn As Object, ByVal strTable As String) As Boolean
        Try
            objCn.Execute("SELECT COUNT(*) FROM [" & strTable & "]")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Log(ByVal ex As Exception, ByVal strFunction As String)
        Helpers.CommonFunctions.WriteToLogFile(mStrLogFile, Err.Number, ex.Message, MODULE_NAME, strFunction)
    End Sub
End Class
End Namespace
