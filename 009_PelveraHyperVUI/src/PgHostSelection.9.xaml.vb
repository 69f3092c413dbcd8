Partial Public Class PgHostSelection
    Inherits System.Windows.Controls.Page

#Region "Controls"
#End Region

End Class
