Partial Public Class LiveWindow
    Inherits System.Windows.Window

#Region "Variables"

#End Region

End Class
