Namespace NorbeVo
''' <summary>What a profile dialog is opened for (ShareProfileInfo.OperationMode).</summary>
Public Class BuildReports
    Public Enum OperationType
        NewProfile = 0
        ModifyProfile = 1
    End Enum
End Class

''' <summary>Helpers the profile dialogs share.</summary>
Public Module mProfileDialogs

    ''' <summary>Shows strMessage as a balloon over objControl, for five seconds.</summary>
    Public Sub ShowBaloonTooltip(ByVal objToolTip As ToolTip, ByVal strMessage As String, ByVal objControl As Control, ByVal strTitle As String, ByVal eIcon As ToolTipIcon)
        objToolTip.IsBalloon = True
        objToolTip.ToolTipTitle = strTitle
        objToolTip.ToolTipIcon = eIcon
        objToolTip.Show(strMessage, objControl, objControl.Width \ 2, objControl.Height \ 2, 5000)
    End Sub

End Module

''' <summary>The display names of the report categories, from the NorbeVo.Strings resources.</summary>
Friend Module DomainManager
    Friend ReadOnly MainBundle As New System.Resources.ResourceManager("NorbeVo.Strings", GetType(DomainManager).Assembly)
End Module
End Namespace
