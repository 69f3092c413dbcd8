Partial Public Class VMSettingsReport
    Inherits System.Windows.Controls.UserControl

End Class
