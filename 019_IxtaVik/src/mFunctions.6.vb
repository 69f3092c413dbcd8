' Reads processor, BIOS and operating-system details from a Windows machine through WMI. Each
' function opens a connection with WMIOpenObjectEx on the root\cimv2 namespace, runs one SELECT
' over a Win32 class and copies chosen properties into ByRef outputs. All three share one shape:
' On Error GoTo sends any runtime error to a handler that logs it, fills varErrorInfo with a
' two-element array of number and description, and resumes at NormalExit. NormalExit then sets the
' return value and clears the WMI references. A query that comes back with no items is reported
' the same way, with -1 as the number. The result is True only when the connection opened, the
' query returned at least one item and the loop finished without a jump to the handler.
Imports IxtaVik
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports ARKWECommon.mGlob
Imports Microsoft.VisualBasic.ErrObject

    Partial Module mFunctions

        ''' <summary>
        ''' Builds one display string per Win32_Processor item and returns them in astrProcessors.
        ''' iNumProcessors receives the highest index reached, not the count: two processors take
        ''' intCount to 0 and then 1, so the array has bounds 0 to 1 and iNumProcessors is 1.
        ''' </summary>
        Public Function GetProcessorsInComputer(ByVal strTargetHostName As String,
            ByVal strUserName As String,
            ByVal strPassword As String,
            ByRef astrProcessors() As String,
            ByRef iNumProcessors As Short,
            ByRef varErrorInfo As Object,
            Optional blCancelbtnClicked As Boolean = False) As Boolean

            ' Any runtime error from here on jumps to ErrorHandler, which resumes at NormalExit so
            ' iNumProcessors and the return value are set on every path.
            On Error GoTo ErrorHandler

            Dim objCmpSys As Object
            Dim objEnumerator As Object
            Dim strDescription As String
            Dim strManufacturer As String
            Dim intClockSpeed As Integer
            Dim objEnumItem As Object

            Dim intCount As Short
            Dim strProcessor As String
            Dim blnFuncName As Boolean

            ' Starting at -1 lets the first item's increment land on index 0, and leaves -1 as the
            ' result when nothing is collected.
            intCount = -1
            iNumProcessors = -1
            ' Any array the caller passed in is discarded, so entries from an earlier call never
            ' mix with this call's entries.
            If Not IsNothing(astrProcessors) Then
                astrProcessors = Nothing
            End If

            blnFuncName = False

            objCmpSys = Nothing
            objEnumerator = Nothing

            ' The connection object comes back through objCmpSys; on a False result the function
            ' returns False and does not touch varErrorInfo again.
            If WMIOpenObjectEx(strTargetHostName,
                                "root\cimv2",
                                strUserName,
                                strPassword,
                                objCmpSys, varErrorInfo) Then

                'Get the collection of objects.
                objEnumerator = objCmpSys.ExecQuery("SELECT * FROM Win32_Processor")
                ' A Nothing result from ExecQuery skips both the loop and the error-info fill, so
                ' the function returns False with varErrorInfo not set by this function.
                If Not objEnumerator Is Nothing Then
                    If objEnumerator.Count > 0 Then

                        For Each objEnumItem In objEnumerator
                            ' blCancelbtnClicked is passed by value and cannot change during the
                            ' call, so if it is True the first item exits the loop, nothing is
                            ' collected and the function still returns True.
                            If Not blCancelbtnClicked Then

                                intCount = intCount + 1
                                strDescription = Nothing
                                ' Err is cleared before each property read so the following check
                                ' can only report a number raised by that read, logged under a
                                ' label naming the property.
                                Err.Clear()
                                ' A null WMI property arrives as DBNull; it is tested before Trim,
                                ' so such a value leaves strDescription as Nothing.
                                If Not IsDBNull(objEnumItem.DESCRIPTION) Then
                                    strDescription = Trim(objEnumItem.DESCRIPTION)
                                End If
                                If Err.Number <> 0 Then
                                    WriteToLog(Err.Number, Err.Description, _
                                    "DataCom-mFunctions", _
                                    "GetProcessorsInComputer-Processor Description")
                                End If

                                strManufacturer = Nothing
                                Err.Clear()
                                If Not IsDBNull(objEnumItem.Manufacturer) Then
                                    strManufacturer = Trim(objEnumItem.Manufacturer)
                                End If
                                If Err.Number <> 0 Then
                                    WriteToLog(Err.Number, Err.Description, _
                                    "DataCom-mFunctions", _
                                    "GetProcessorsInComputer-Processor Manufacturer")
                                End If

                                ' -1 marks an unknown speed, and together with the > 0 test below
                                ' it keeps the MHz suffix off when MaxClockSpeed is null or 0.
                                intClockSpeed = -1
                                Err.Clear()
                                If Not IsDBNull(objEnumItem.MaxClockSpeed) Then
                                    intClockSpeed = objEnumItem.MaxClockSpeed
                                End If
                                If Err.Number <> 0 Then
                                    WriteToLog(Err.Number, Err.Description, _
                                    "DataCom-mFunctions", _
                                    "GetProcessorsInComputer-Processor Clock Speed")
                                End If

                                ' The first item allocates a one-slot array; each later item grows
                                ' it by one with Preserve so the earlier strings survive.
                                If intCount = 0 Then
                                    ReDim astrProcessors(intCount)
                                Else
                                    ReDim Preserve astrProcessors(intCount)
                                End If

                                strProcessor = Nothing
                                ' Concatenating Nothing yields an empty string, so a missing part
                                ' leaves just its separating space. For example, Description "D",
                                ' Manufacturer "M" and MaxClockSpeed 2400 give "D M 2400 MHz";
                                ' with a null speed the result is "D M".
                                strProcessor = strDescription & " " & strManufacturer

                                If intClockSpeed > 0 Then
                                    strProcessor = strProcessor & " " & CStr(intClockSpeed) & " MHz"
                                End If

                                astrProcessors(intCount) = strProcessor
                            Else
                                Exit For
                            End If
                        Next

                        ' Also reached after a cancel exit, so True means the query returned
                        ' items, not that every item was read.
                        blnFuncName = True

                    Else
                        blnFuncName = False
                        ' Error info is a two-element array with the number at 0 and the
                        ' description at 1; -1 here marks an empty result rather than a runtime
                        ' error number.
                        varErrorInfo = New Object(1) {}
                        varErrorInfo(0) = -1
                        varErrorInfo(1) =
                        "No Processor information available or WMI returned an error."
                    End If
                End If
            End If

NormalExit:
            ' Runs on every path, including after the handler, so iNumProcessors takes whatever
            ' value intCount had reached when control arrived here.
            iNumProcessors = intCount

            GetProcessorsInComputer = blnFuncName

            ' Clears the WMI references on every exit path, since the handler also resumes here.
            objCmpSys = Nothing
            objEnumItem = Nothing
            objEnumerator = Nothing
            Exit Function


' Err is copied before WriteToLog runs, and the copy then fills a fresh varErrorInfo that replaces
' anything the connection step left there; Resume NormalExit clears the error state and continues
' with the normal exit.
ErrorHandler:
            Dim lngErrNumber As Integer
            Dim strErrDescription As String

            lngErrNumber = Err.Number
            strErrDescription = Err.Description
            WriteToLog(lngErrNumber, strErrDescription, _
            "DataCom-mFunctions", _
            "GetProcessorsInComputer")

            varErrorInfo = New Object(1) {}
            varErrorInfo(0) = lngErrNumber
            varErrorInfo(1) = strErrDescription

            blnFuncName = False
            Resume NormalExit

        End Function

        ''' <summary>
        ''' Reads Version from every Win32_BIOS item into strBIOSVersion, so when several items
        ''' exist, the last one with a non-null Version wins.
        ''' </summary>
        Public Function GetBIOSInformationofComputer(ByVal strTargetHostName As String,
            ByVal strUserName As String,
            ByVal strPassword As String,
            ByRef strBIOSVersion As String,
            ByRef varErrorInfo As Object,
            Optional blnCancelbtnClicked As Boolean = False) As Boolean

            On Error GoTo ErrorHandler

            Dim objCmpSys As Object
            Dim objEnumerator As Object
            Dim objEnumItem As Object

            Dim strErrDescription As String
            Dim lngErrNumber As Integer
            Dim blnFuncName As Boolean

            ' Reset up front so a failed, empty or cancelled query returns Nothing rather than the
            ' caller's earlier value.
            strBIOSVersion = Nothing
            blnFuncName = False

            objCmpSys = Nothing
            objEnumerator = Nothing


            If WMIOpenObjectEx(strTargetHostName,
                                "root\cimv2",
                                strUserName,
                                strPassword,
                                objCmpSys, varErrorInfo) Then

                'Get the collection of objects.
                objEnumerator = objCmpSys.ExecQuery("SELECT * FROM Win32_BIOS")
                If Not objEnumerator Is Nothing Then
                    If objEnumerator.Count > 0 Then

                        For Each objEnumItem In objEnumerator
                            ' This is the same by-value cancel flag as in the processor function:
                            ' True exits on the first item, and the function still returns True
                            ' with strBIOSVersion as Nothing.
                            If Not blnCancelbtnClicked Then

                                Err.Clear()
                                If Not IsDBNull(objEnumItem.Version) Then
                                    ' Trim strips leading and trailing spaces from the stored
                                    ' version text.
                                    strBIOSVersion = Trim(objEnumItem.Version)
                                End If
                                If Err.Number <> 0 Then
                                    WriteToLog(Err.Number, Err.Description, _
                                    "DataCom-mFunctions", _
                                    "GetBIOSInformationInComputer-BIOS Version")
                                End If

                            Else
                                Exit For
                            End If
                        Next

                        ' True means the query returned at least one item; it does not guarantee
                        ' that strBIOSVersion was filled.
                        blnFuncName = True

                    Else
                        blnFuncName = False
                        varErrorInfo = New Object(1) {}
                        varErrorInfo(0) = -1
                        varErrorInfo(1) =
                        "No BIOS Information available or WMI returned an error."
                    End If
                End If
            End If

NormalExit:
            GetBIOSInformationofComputer = blnFuncName

            objCmpSys = Nothing
            objEnumerator = Nothing
            objEnumItem = Nothing
            Exit Function


' Same handler shape as the processor function: log the error, fill the two-element varErrorInfo,
' force False and resume at NormalExit for cleanup.
ErrorHandler:
            lngErrNumber = Err.Number
            strErrDescription = Err.Description
            WriteToLog(lngErrNumber, strErrDescription, _
            "DataCom-mFunctions", _
            "GetBIOSInformationofComputer")

            varErrorInfo = New Object(1) {}
            varErrorInfo(0) = lngErrNumber
            varErrorInfo(1) = strErrDescription

            blnFuncName = False
            Resume NormalExit

        End Function

        ''' <summary>
        ''' Function to get the Operating System related information of the Computer
        ''' </summary>
        ''' <param name="strTargetHostName">Host Name of the computer</param>
        ''' <param name="strUserName">User Name of the Computer</param>
        ''' <param name="strPassword">Password of the Computer</param>
        ''' <param name="varSystemDirectory">Variant Parameter - Will Receive the information</param>
        ''' <param name="varWindowsDirectory">Variant Parameter - Will Receive the information</param>
        ''' <param name="varSystemLocale">Variant Parameter - Will Receive the information</param>
        ''' <param name="varBootDevice">Variant Parameter - Will Receive the information</param>
        ''' <param name="varOSCaption">Variant Parameter - Will Receive the information</param>
        ''' <param name="blnCancelbtnClicked">Optional Parameter - To check for Cancel Button Click</param>
        ''' <returns>Function will return True if the information reading is successful else False</returns>
        Public Function GetOSInfoOfComputer(ByVal strTargetHostName As String,
                                        ByVal strUserName As String,
                                        ByVal strPassword As String,
                                        ByRef varErrorInfo As Object,
                                        Optional ByRef varSystemDirectory As Object =
                                        "Nothing",
                                        Optional ByRef varWindowsDirectory As Object =
                                        "Nothing",
                                        Optional ByRef varSystemLocale As Object =
                                        "Nothing",
                                        Optional ByRef varBootDevice As Object =
                                        "Nothing",
                                        Optional ByRef varOSCaption As Object =
                                        "Nothing",
                                        Optional blnCancelbtnClicked As Boolean =
                                        False) As Boolean
            ' The optional outputs default to the string "Nothing", which acts as a marker: an
            ' output left at that default is skipped, and any caller-supplied variable whose value
            ' is not that exact string is overwritten. A variable that happens to hold "Nothing"
            ' therefore opts out of that field.
            On Error GoTo ErrorHandler

            Dim objCmpSys As Object
            Dim objEnumerator As Object
            Dim objEnumItem As Object

            Dim strErrDescription As String
            Dim lngErrNumber As Integer
            Dim strLocale As String
            ' Initialised to an empty string before it is passed to GetDisplayNameofLocaleID; it
            ' is not reset between loop items.
            Dim strLocaleName As String = ""
            Dim blnFuncName As Boolean

            blnFuncName = False

            objCmpSys = Nothing
            objEnumerator = Nothing
            objEnumItem = Nothing

            If WMIOpenObjectEx(strTargetHostName,
                                "root\cimv2",
                                strUserName,
                                strPassword,
                                objCmpSys, varErrorInfo) Then

                'Get the collection of objects.
                objEnumerator = objCmpSys.ExecQuery("SELECT * FROM Win32_OperatingSystem")
                If Not objEnumerator Is Nothing Then
                    If objEnumerator.Count > 0 Then

                        For Each objEnumItem In objEnumerator
                            If Not blnCancelbtnClicked Then

                                ' Each requested output is set to Nothing before the read, so a
                                ' DBNull property leaves Nothing rather than the caller's old
                                ' value; with several Win32_OperatingSystem items, the last item's
                                ' values remain.
                                If Not (varSystemDirectory = "Nothing") Then
                                    varSystemDirectory = Nothing
                                    Err.Clear()
                                    If Not IsDBNull(objEnumItem.SystemDirectory) Then
                                        varSystemDirectory = objEnumItem.SystemDirectory
                                    End If
                                    If Err.Number <> 0 Then
                                        WriteToLog(Err.Number, Err.Description, _
                                        "DataCom-mFunctions", _
                                        "GetOSInfoOfComputer-System Directory")
                                    End If
                                End If

                                If Not (varSystemLocale = "Nothing") Then
                                    varSystemLocale = Nothing
                                    strLocale = Nothing
                                    Err.Clear()
                                    If Not IsDBNull(objEnumItem.Locale) Then
                                        ' Locale holds the raw code, and the code is stored in
                                        ' varSystemLocale first so it survives if the name lookup
                                        ' below fails.
                                        strLocale = objEnumItem.Locale
                                        If Err.Number <> 0 Then
                                            WriteToLog(Err.Number, Err.Description, _
                                            "DataCom-mFunctions", _
                                            "GetOSInfoOfComputer-System Locale")
                                        End If
                                        varSystemLocale = strLocale

                                        ' The display-name lookup is given the same host and
                                        ' credentials; on success, the name it returns replaces
                                        ' the raw code in varSystemLocale.
                                        If Not ISEmpty(strLocale) Then
                                            If GetDisplayNameofLocaleID(strTargetHostName,
                                                                        strUserName,
                                                                        strPassword,
                                                                        CStr(varSystemLocale),
                                                                        strLocaleName,
                                                                        varErrorInfo) Then
                                                varSystemLocale = strLocaleName
                                            Else
                                                ' A lookup failure is logged and varErrorInfo is
                                                ' reset to Nothing, so it does not reach the caller
                                                ' as this function's error; the function can still
                                                ' return True with the raw locale code.
                                                If Not IsNothing(varErrorInfo) Then
                                                    WriteToLog(varErrorInfo(0),
                                                    varErrorInfo(1),
                                                    "DataCom-mFunctions",
                                                    "GetOSInfoOfComputer-GetDisplayNameofLocaleID error")
                                                    varErrorInfo = Nothing
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' The Windows directory follows the same pattern: reset to
                                ' Nothing, skip on DBNull, and log any error number under its own
                                ' label.
                                If Not (varWindowsDirectory = "Nothing") Then
                                    varWindowsDirectory = Nothing
                                    Err.Clear()
                                    If Not IsDBNull(objEnumItem.WindowsDirectory) Then
                                        varWindowsDirectory = objEnumItem.WindowsDirectory
                                    End If
                                    If Err.Number <> 0 Then
                                        WriteToLog(Err.Number, Err.Description, _
                                        "DataCom-mFunctions", _
                                        "GetOSInfoOfComputer-Windows Directory")
                                    End If
                                End If

                                ' BootDevice and, below it, Caption use the same reset, null test
                                ' and labelled logging as the directory fields.
                                If Not (varBootDevice = "Nothing") Then
                                    varBootDevice = Nothing
                                    Err.Clear()
                                    If Not IsDBNull(objEnumItem.BootDevice) Then
                                        varBootDevice = objEnumItem.BootDevice
                                    End If
                                    If Err.Number <> 0 Then
                                        WriteToLog(Err.Number, Err.Description, _
                                        "DataCom-mFunctions", _
                                        "GetOSInfoOfComputer-Boot Device")
                                    End If
                                End If

                                If Not (varOSCaption = "Nothing") Then
                                    varOSCaption = Nothing
                                    Err.Clear()
                                    If Not IsDBNull(objEnumItem.Caption) Then
                                        varOSCaption = objEnumItem.Caption
                                    End If
                                    If Err.Number <> 0 Then
                                        WriteToLog(Err.Number, Err.Description, _
                                        "DataCom-mFunctions", _
                                        "GetOSInfoOfComputer-OS Caption")
                                    End If
                                End If

                            Else
                                Exit For
                            End If
                        Next

                        ' As in the other functions, this is reached after a cancel exit on the
                        ' first item too, in which case no requested output has been touched.
                        blnFuncName = True

                    Else
                        blnFuncName = False
                        ' -1 with a fixed message separates an empty result from a runtime error
                        ' number.
                        varErrorInfo = New Object(1) {}
                        varErrorInfo(0) = -1
                        varErrorInfo(1) =
                        "No Operating System Information available or WMI returned an error."
                    End If
                End If
            End If

' Every path, including the handler path, ends here, so the return value is set and the WMI
' references are cleared on each call.
NormalExit:
            GetOSInfoOfComputer = blnFuncName

            objCmpSys = Nothing
            objEnumItem = Nothing
            objEnumerator = Nothing
            Exit Function


' The error number and text are saved before logging, then placed in a fresh two-element array
' that replaces anything the locale lookup or the connection step left in varErrorInfo.
ErrorHandler:
            lngErrNumber = Err.Number
            strErrDescription = Err.Description
            WriteToLog(lngErrNumber, strErrDescription, _
            "DataCom-mFunctions", _
            "GetOSInfoOfComputer")

            varErrorInfo = New Object(1) {}
            varErrorInfo(0) = lngErrNumber
            varErrorInfo(1) = strErrDescription

            blnFuncName = False
            Resume NormalExit
        End Function


    End Module
