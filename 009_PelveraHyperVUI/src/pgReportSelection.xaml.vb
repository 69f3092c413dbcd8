Partial Public Class pgReportSelection
    Inherits System.Windows.Controls.Page

End Class
