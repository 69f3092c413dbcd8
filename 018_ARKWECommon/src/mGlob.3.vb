''' <summary>
''' The licence check of mGlob and the evaluation globals it keeps.
''' </summary>
Partial Module mGlob

    Public giAppEvaluationDomainCount As Short
    ''' <summary>Dictionary of the domains selected for evaluation.</summary>
    Public gvarAppEvaluationDomainList As Object

    ''' <summary>
    ''' Kind of a log entry, passed where WriteToLog takes the error number.
    ''' </summary>
    Public Enum ELogType As Integer
        ERRORLOG = 0
    End Enum

    ''' <summary>
    ''' Checks the Windows module with the licence engine and sets the evaluation globals
    ''' (gVssEvalType, gblnEvalExpired, GB_FullVersion, the licence texts and day counts). Returns
    ''' False when the evaluation has expired or the engine fails. With blnRegisterProduct True it
    ''' runs registration instead of the validity check; a result of 0 leaves gVssEvalType as it was.
    ''' </summary>
    Public Function CheckEval(Optional ByVal blnRegisterProduct As Boolean = False) As Boolean
        Dim objVssEval As VssLic.VSSEvalClass = Nothing
        Dim returnValue As Boolean = True
        Try
            objVssEval = New VssLic.VSSEvalClass()
            objVssEval.setConfigPath(CommonAppDataPath)
            objVssEval.SetProductName(gstrProductLongName)
            objVssEval.SetShortProductName(gstrProductShortName)
            objVssEval.SetProductVersion(VersionNumber)
            objVssEval.SetModuleName("Windows")
            objVssEval.SetModuleVersion(VersionNumber)
            objVssEval.SetProductCopyright(CopyRight)
            objVssEval.SetErrLogFilePath(CurrentPath("ARKWEErrorLog.Log"))

            If blnRegisterProduct Then
                Dim shStatus As Short = CShort(objVssEval.UserRegister())
                If shStatus <> 0 Then gVssEvalType = CType(shStatus, VSSEvalType)
            Else
                gVssEvalType = CType(objVssEval.CheckLicenseValidity(gstrProductShortName, VersionNumber, 1), VSSEvalType)
            End If

            gstrLicenseType = objVssEval.GetLicenseType()
            gstrLicenseDisplayName = objVssEval.GetLicenseDisplayName()
            gstrLicenseDescription = objVssEval.GetLicenseDescription()
            gstrCustomerName = objVssEval.GetCustomerName()
            gblnEvalExpired = objVssEval.isExpired()
            If gblnEvalExpired Then returnValue = False

            Select Case gVssEvalType
                Case VSSEvalType.VSSEvalTypeExpired
                    giMaxEvalDays = objVssEval.GetMaxEvalDays()
                    gblnEvalExpired = True
                    returnValue = False
                Case VSSEvalType.VssEvalTypeEval, VSSEvalType.VssEvalTypeFullFeature
                    giMaxEvalDays = objVssEval.GetMaxEvalDays()
                    If Not gblnEvalExpired Then giNthEvalDay = objVssEval.GetEvalNthDays()
                    If gVssEvalType = VSSEvalType.VssEvalTypeEval Then
                        gStr_EvalMesg = "This is a " & giMaxEvalDays & "-day evaluation version of " & gstrProductLongName & "."
                        GStr_EvalExpMesg = gStr_EvalMesg & " "
                    End If
                Case VSSEvalType.VssEvalTypeCorporate
                    GB_IsCorporate = True
            End Select
            GB_FullVersion = (gVssEvalType = VSSEvalType.VssEvalTypeCorporate OrElse gVssEvalType = VSSEvalType.VssEvalTypeFull OrElse _
                              gVssEvalType = VSSEvalType.VssEvalTypeFullFeature OrElse gVssEvalType = VSSEvalType.VssEvalTypeConsulting)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ARKWE-Common-mGlob", "CheckEval")
            MessageBox.Show("System has not been configured properly.", gstrProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            returnValue = False
        End Try
        Return returnValue
    End Function

End Module
