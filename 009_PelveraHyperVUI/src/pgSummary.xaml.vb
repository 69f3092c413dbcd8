Partial Public Class pgSummary
    Inherits System.Windows.Controls.Page

End Class
