Partial Public Class pgCollectorSummary
    Inherits System.Windows.Controls.Page

End Class
