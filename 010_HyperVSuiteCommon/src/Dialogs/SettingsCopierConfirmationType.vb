' Choices for the settings: leave them as they are, copy them, or move them.
Namespace Dialogs
Public Enum SettingsCopierConfirmationType
    LeaveAsIs
    CopySettings
    MoveSettings
End Enum
End Namespace
