''' <summary>
'''  Indicates the type of action to take with the windows settings while copying the window properties to
''' another window
''' </summary>
Public Enum SettingsCopierConfirmationType
    ''' <summary>
    ''' Zero is the default value, so an unset choice leaves window settings untouched.
    ''' </summary>
    LeaveAsIs = 0
    CopySettings = 1
    MoveSettings = 2
End Enum
