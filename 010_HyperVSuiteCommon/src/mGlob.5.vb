' Logging and data-folder helpers for the shared module. Error lines are appended to text logs
' through VB file numbers, and a header block is written first whenever the log file does not
' exist yet. GetRecordCount runs a count query on whichever backend
' ADConnectionManager.BackEndDatabase selects. The data folder path is resolved from the
' serialized product configuration, a shell folder or My Documents, and stored in
' CommonUserDataPath. When that folder changes, the new path is saved and reloaded, and the old
' folder's contents may be copied or moved into the new one.
Imports Hyper_V_Suite_Common.Dialogs
Imports Hyper_V_Suite_Common.__n0152d123ca3b91ddd687cb90
Imports Hyper_V_Suite_Common.__n1c8ea15bf92ae5911fa0d87b
Imports System.Text
Imports System.Windows.Forms

Partial Public Module mGlob

    ''' <summary>
    ''' Middle segment of the data path built when no configuration file exists. If it is Nothing,
    ''' Path.Combine throws, and RetrieveDataFromConfiguration falls back to the My Documents path.
    ''' </summary>
    Private mAppDataParentFolder As String
    ''' <summary>
    ''' Set to the old folder's full path just before its contents are copied or moved.
    ''' </summary>
    Private mOldAppDataFolderPath As String

    ''' <summary>
    ''' Appends one line to the log under CurrentPath, in the form month-day-year, then
    ''' hours:minutes:seconds, three spaces, object-function, then a tab, the number, a tab and the
    ''' message. InitLog runs first so that a new file gets its header before the first entry.
    ''' </summary>
    Public Sub WriteToLog(aErrorNumber As Integer, aErrorMessage As String, aObjectName As String, aFunctionName As String)
        ' Any error jumps to EH. There is no Exit Sub before the label, so normal flow also
        ' reaches EH and the file is closed on both paths.
        On Error GoTo EH
        Dim intFreeFile As Short
        Dim intCount As Short
        Call InitLog()

        intFreeFile = FreeFile()
        FileOpen(intFreeFile, CurrentPath("ARKWEHyperVErrorLog.Log"), OpenMode.Append)
        intCount = CShort(90 - Len(aObjectName & "-" & aFunctionName))
        ' The "0#" format pads to two digits, so month 3 is written as "03".
        Print(intFreeFile, Format(Month(Now), "0#") & "-" & Format(DateAndTime.Day(Now), "0#") & "-" & Format(Year(Now), "####"))
        Print(intFreeFile, " " & Format(Hour(Now), "0#") & ":" & Format(Minute(Now), "0#") & ":" & Format(Second(Now), "0#"))
        PrintLine(intFreeFile, Space(3) & aObjectName & "-" & aFunctionName & vbTab & aErrorNumber & vbTab & aErrorMessage)

EH:
        ' A nonzero file number converts to True, so only a number that was actually obtained gets
        ' closed.
        If intFreeFile Then FileClose(intFreeFile)
    End Sub

    Public Sub InitLog()
        ' Errors are skipped line by line, so a failure to write the header never raises to the
        ' caller.
        On Error Resume Next

        Dim intFreeFile As Short

        Dim blnIsLogDirNew As Boolean

        intFreeFile = FreeFile()

        ' Dir returns an empty string when no file matches, so a length of 0 marks the log as new.
        ' Opening it in Append mode then creates it.
        blnIsLogDirNew = (Len(Dir(CurrentPath("ARKWEHyperVErrorLog.Log"), FileAttribute.Normal)) = 0)
        FileOpen(intFreeFile, CurrentPath("ARKWEHyperVErrorLog.Log"), OpenMode.Append)

        If blnIsLogDirNew Then
            PrintLine(intFreeFile, Space(24) & DefaultCaption & Space(1))
            PrintLine(intFreeFile, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(intFreeFile, CopyRight)
            PrintLine(intFreeFile, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(intFreeFile, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(intFreeFile, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(intFreeFile, "-----------------------------------------------------------------------------------------------------------")
        End If

        FileClose(intFreeFile)
    End Sub

    ''' <summary>
    ''' Same as WriteToLog but with a caller-chosen file, and the host name sits between the
    ''' function name and the error number, separated by tabs.
    ''' </summary>
    Public Sub WriteToLogFile(strLogFilePathName As String, lngErrorNumber As Integer, strErrorMessage As String, strModuleName As String, strFunctionName As String, Optional strHostName As String = "")
        On Error GoTo EH

        Dim intFreeFile As Short
        Dim intCount As Short


        ' Nothing is written when ISEmpty reports the path empty.
        If ISEmpty(strLogFilePathName) Then Exit Sub

        InitializeLogFile(strLogFilePathName)

        intFreeFile = FreeFile()

        FileOpen(intFreeFile, strLogFilePathName, OpenMode.Append)
        intCount = CShort(90 - Len(strModuleName & "-" & strFunctionName))
        Print(intFreeFile, Format(Month(Now), "0#") & "-" & Format(DateAndTime.Day(Now), "0#") & "-" & Format(Year(Now), "####"))
        Print(intFreeFile, " " & Format(Hour(Now), "0#") & ":" & Format(Minute(Now), "0#") & ":" & Format(Second(Now), "0#"))
        PrintLine(intFreeFile, Space(3) & strModuleName & "-" & strFunctionName & vbTab & strHostName & vbTab & lngErrorNumber & vbTab & strErrorMessage)

EH:
        If intFreeFile Then FileClose(intFreeFile)

    End Sub
    Public Sub InitializeLogFile(ByRef strLogFilePathName As String)
        On Error Resume Next

        Dim intFreeFile As Short

        Dim blnIsLogDirNew As Boolean

        intFreeFile = FreeFile()

        ' Passing ReadOnly, Hidden and System lets Dir also match a log that carries those
        ' attributes, so such a file is not taken as new and given a second header.
        blnIsLogDirNew = (Len(Dir(strLogFilePathName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)) = 0)
        FileOpen(intFreeFile, strLogFilePathName, OpenMode.Append)

        If blnIsLogDirNew Then
            PrintLine(intFreeFile, Space(24) & DefaultCaption & Space(1))
            PrintLine(intFreeFile, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(intFreeFile, CopyRight)
            PrintLine(intFreeFile, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(intFreeFile, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(intFreeFile, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(intFreeFile, "-----------------------------------------------------------------------------------------------------------")
            ' Unlike InitLog, a blank line follows the header.
            PrintLine(intFreeFile)
        End If


        FileClose(intFreeFile)

    End Sub

    ''' <summary>
    ''' Returns the row count of strTableName, filtered by strCondition when one is given. It
    ''' returns 0 when the connection fails or no row comes back, and -1 after any error.
    ''' </summary>
    Public Function GetRecordCount(strTableName As String, strDatabase As String, strCondition As String) As Integer
        On Error GoTo EH
        Dim oConnection As Object
        Dim oRecordset As Object
        Dim blnRetVal As Boolean


        Dim intTemp As Integer
        intTemp = 0
        oConnection = Nothing
        oRecordset = Nothing

        ' The Access backend uses ADODB objects created late-bound; the other backend is opened
        ' through OpenDBConnectionEx, which creates the connection itself.
        If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then


            oConnection = CreateObject("ADODB.Connection")
            oRecordset = CreateObject("ADODB.RecordSet")

            If OpenConnection(oConnection, strDatabase) Then
                ' The condition is added only when non-empty. For example, table Hosts with
                ' condition Active=1 gives "Select distinct count(*) as Field1 from Hosts Where
                ' Active=1", and an empty condition drops the Where clause.
                oRecordset = oConnection.Execute("Select distinct count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))

                If Not oRecordset Is Nothing Then
                    'User has the rights to access the system table.
                    If oRecordset.State() Then
                        If Not oRecordset.EOF Then
                            intTemp = CInt(oRecordset("Field1").Value)
                        End If
                        blnRetVal = True
                        CloseRecordset(oRecordset, blnRetVal)
                    End If
                End If

                CloseConnection(oConnection)
            End If
        Else

            If OpenDBConnectionEx(oConnection, strDatabase) Then
                oRecordset = oConnection.Execute("Select distinct count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))

                If Not oRecordset Is Nothing Then
                    'User has the rights to access the system table.
                    If oRecordset.State() Then
                        If Not oRecordset.EOF Then
                            intTemp = CInt(oRecordset("Field1").Value)
                        End If
                        CloseRecordsetEx(oRecordset)
                    End If
                End If

                CloseDBConnectionEx(oConnection)
            End If
        End If

' Reached both after normal flow and through Resume after an error. It sets the return value and
' closes objects according to the same backend choice.
CleanUp:
        GetRecordCount = intTemp
        If Not oConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                CloseConnection(oConnection)
            Else
                CloseDBConnectionEx(oConnection)
            End If
        End If
        If Not oConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                blnRetVal = True
                CloseRecordset(oRecordset, blnRetVal)
            Else
                CloseRecordsetEx(oRecordset)
            End If
        End If

        Exit Function
EH:
        Call WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetRecordCount")
        ' -1 lets callers tell a failed query from a genuine count of zero.
        intTemp = -1
        Resume CleanUp
    End Function

    ''' <summary>
    ''' Resolves the shared data folder so that it always ends in APPDATA_FOLDER. It prefers the
    ''' configured CommonAppPath, then a shell folder, and falls back to My Documents on any
    ''' exception.
    ''' </summary>
    Public Function RetrieveDataFromConfiguration() As String

        Dim strCommonApplicationPath As String = String.Empty
        Dim strErrMsg As String = String.Empty

        Try
            If IO.File.Exists(mGlob.ConfigurationFilePath) Then
                Call ProductConfiguration.ConfigurationManager.Deserialize()

                ' Prevents the folder name from being appended twice. A configured path that
                ' already ends in APPDATA_FOLDER is used as is; any other path gets it added as a
                ' final segment.
                If ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath.EndsWith(APPDATA_FOLDER, StringComparison.InvariantCultureIgnoreCase) Then
                    strCommonApplicationPath = ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath
                Else
                    strCommonApplicationPath = IO.Path.Combine(ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath, APPDATA_FOLDER)
                End If

            Else
                Dim Sb As New StringBuilder(300)
                Dim nFolder As Integer = 46

                ' The shell fills Sb with the folder path for the numeric folder id passed in. A
                ' capacity of 300 exceeds the 260-character MAX_PATH.
                SHGetFolderPath(IntPtr.Zero, nFolder, IntPtr.Zero, 0, Sb)

                ' The path is the text placed in Sb, then mAppDataParentFolder, then the Hyper-V folder.
                strCommonApplicationPath = IO.Path.Combine(Sb.ToString, mAppDataParentFolder, APPDATA_FOLDER)

            End If

        Catch ex As Exception
            'Something went wrong return default path.
            strErrMsg = ex.Message
            ' The exception text is kept only in strErrMsg; it is neither logged nor shown.
            strCommonApplicationPath = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), APPDATA_FOLDER)
        End Try


        Return strCommonApplicationPath
    End Function
    ''' <summary>
    ''' Joins the install-state ProgramData value and the file name. A backslash is inserted only
    ''' when the value lacks one, so "C:\ProgramData" and "a.log" give "C:\ProgramData\a.log". With
    ''' IncludeBackSlash False the two are joined directly.
    ''' </summary>
    Public Function CurrentPathNew(ByRef AStr_FileName As String, Optional IncludeBackSlash As Boolean = True) As String
        If IncludeBackSlash Then
            Return RetrieveDataFromInstallState("ProgramData") & IIf(Right(RetrieveDataFromInstallState("ProgramData"), 1) <> "\", "\", "") & AStr_FileName
        Else
            Return RetrieveDataFromInstallState("ProgramData") & AStr_FileName
        End If



    End Function
#Region "Machine App Data Config Files"

    ''' <summary>
    ''' Must run after the configuration is serialized or changed, because CommonUserDataPath is
    ''' only recomputed here.
    ''' </summary>
    Public Sub RefreshConfigurationData()
        CommonUserDataPath = RetrieveDataFromConfiguration()
    End Sub

#End Region

    ''' <summary>
    ''' The order matters: the path is saved, read back (which may append APPDATA_FOLDER), the
    ''' folder is created, and the process current directory is set, all before comparing the old
    ''' and new folders. The resolved new folder can therefore differ from strNewPath.
    ''' </summary>
    Private Sub OnAppDataFolderChange(strOldPath As String, strNewPath As String)
        Try
            ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath = strNewPath
            ProductConfiguration.ConfigurationManager.Serialize()
            RefreshConfigurationData()
            If Not IO.Directory.Exists(CommonUserDataPath) Then
                IO.Directory.CreateDirectory(CommonUserDataPath)
            End If
            Environment.CurrentDirectory = CommonUserDataPath
            Dim oNewDir As New IO.DirectoryInfo(CommonUserDataPath)
            Dim blnIsSubFolder As Boolean
            Dim oOldDir As New IO.DirectoryInfo(strOldPath)
            ' The trailing backslash stops a sibling such as "C:\Data2" from being taken as inside
            ' "C:\Data".
            blnIsSubFolder = oNewDir.FullName.StartsWith(oOldDir.FullName & "\", StringComparison.InvariantCultureIgnoreCase)
            ' Settings are offered for copy or move only when the resolved folder really differs
            ' (ignoring case), does not lie inside the old folder, and the old path ends in
            ' "\Hyper-V". Any other old folder is never copied or emptied.
            If String.Compare(oOldDir.FullName, oNewDir.FullName, StringComparison.InvariantCultureIgnoreCase) <> 0 AndAlso Not blnIsSubFolder AndAlso strOldPath.EndsWith("\Hyper-V", StringComparison.InvariantCultureIgnoreCase) Then
                Dim oDialog As New SettingsCopierConfirmationDialog()
                Dim enmResult As DialogResult = Nothing
                enmResult = oDialog.ShowDialog()
                ' Set whichever button the user picks, since the path has already been saved at
                ' this point.
                blnIsPathChanged = True
                If enmResult = DialogResult.OK Then
                    Dim blnMoveSettings As Boolean = oDialog.SettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.MoveSettings
                    mOldAppDataFolderPath = oOldDir.FullName
                    CopyDirectoryRecursively(oOldDir, oNewDir, blnMoveSettings)
                Else
                    ' On cancel, nothing is copied; the new folder only gets an empty Settings
                    ' subfolder.
                    IO.Directory.CreateDirectory(CommonUserDataPath & "\Settings")
                End If
            Else
                ' Error number 0 marks this as an informational entry.
                WriteToLog(0, "Move or Copy operation not triggered", "Common", "onappdatafolderchange")
            End If
        Catch ex As Exception
            ' Failures are reported in a message box and not rethrown, so the saved path change
            ' stands even if a later step fails.
            MessageBox.Show("The following error has occurred on changing Application Data Folder: " & vbCrLf & vbCrLf & ex.Message, MsgboxCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' The only work done is converting licenseType to EvalTypeEnum; an exception from that
    ''' conversion is logged under number 0 instead of being raised.
    ''' </summary>
    Private Sub OnLicenseActivated(licenseType As __nd516e8a2a468459ad2126239.__n7f6da546940e236f99d92d95.__n1c46d5f1dd713e11838ae543, blnStatus As Boolean)
        Try
            Dim enmEvalType As EvalTypeEnum = licenseType
        Catch ex As Exception
            WriteToLog(0, ex.Message, "Common", "OnLicenseActivated")
        End Try
    End Sub

    Private Sub OnProductUpgrade(blnUpgrade As Boolean)
        Try
            ' Opens a web address with the system's default handler. blnUpgrade is not read.
            Process.Start("http://www.pelvera.com")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "OnProductUpgrade", MessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Copies or moves files first, then recurses into each subfolder created under the target, and
    ''' in move mode finally deletes the source folder if it is empty. Each failure is logged and
    ''' skipped, so one locked file does not stop the rest.
    ''' </summary>
    Private Sub CopyDirectoryRecursively(oSourceDir As IO.DirectoryInfo, oTargetDir As IO.DirectoryInfo, Optional blnMove As Boolean = False)
        Dim oMoveFile As IO.FileInfo
        Dim oCopyFile As IO.FileInfo
        Dim oSubDir As IO.DirectoryInfo
        Dim arrSubDirs As String()
        Dim arrFiles As String()
        Try
            If blnMove Then
                For Each oMoveFile In oSourceDir.GetFiles()
                    Try
                        oMoveFile.MoveTo(IO.Path.Combine(oTargetDir.FullName, oMoveFile.Name))
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, "Common-CopyDirectoryRecursively", "MoveFiles")
                    End Try
                Next
            Else
                For Each oCopyFile In oSourceDir.GetFiles()
                    Try
                        ' CopyTo without overwrite throws when the target file exists, so existing
                        ' files at the new location are kept and the clash is logged.
                        oCopyFile.CopyTo(IO.Path.Combine(oTargetDir.FullName, oCopyFile.Name))
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-CopyFiles")
                    End Try
                Next
            End If

            For Each oSubDir In oSourceDir.GetDirectories()
                Try
                    ' CreateSubdirectory returns the existing folder when one is already there, so
                    ' merging into a populated target works.
                    CopyDirectoryRecursively(oSubDir, oTargetDir.CreateSubdirectory(oSubDir.Name), blnMove)
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively -Recursive")
                End Try
            Next

            ' Delete() without the recursive flag only succeeds on an empty folder. A source that
            ' still holds a file that failed to move is left in place and logged.
            If blnMove Then
                Try
                    arrSubDirs = IO.Directory.GetDirectories(oSourceDir.FullName)
                    If arrSubDirs.Length = 0 Then
                        arrFiles = IO.Directory.GetFiles(oSourceDir.FullName)
                        If arrFiles.Length = 0 Then
                            oSourceDir.Delete()
                        Else
                            WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-Delete empty directory")
                        End If
                    Else
                        WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-Delete empty directory-The directory still contains some sub-directories")
                    End If
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-Delete empty directory")
                End Try
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to copy existing settings to the new location due to the following error" & vbCrLf & vbCrLf & ex.Message, MsgboxCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when any process with the given name is found. A second lookup with the same
    ''' name is tried when the first finds none, and any exception also yields True, so errors count
    ''' as running.
    ''' </summary>
    Public Function EnsureApplicationInstanceRunning() As Boolean
        Dim arrProcesses As Process()
        Dim blnIsRunning As Boolean = False
        arrProcesses = Nothing
        Try
            arrProcesses = Process.GetProcessesByName("Hyper-V Management Suite")
            If arrProcesses IsNot Nothing AndAlso arrProcesses.Length > 0 Then
                blnIsRunning = True
            Else
                arrProcesses = Nothing
                arrProcesses = Process.GetProcessesByName("Hyper-V Management Suite")
                If arrProcesses IsNot Nothing AndAlso arrProcesses.Length > 0 Then
                    blnIsRunning = True
                End If
            End If
        Catch ex As InvalidOperationException
            blnIsRunning = True
            WriteToLog(Err.Number, Err.Description, "Common", "EnsureApplicationInstanceRunning")
        Catch ex As Exception
            blnIsRunning = True
            WriteToLog(Err.Number, Err.Description, "Common", "EnsureApplicationInstanceRunning")
        End Try
        Return blnIsRunning
    End Function

End Module
