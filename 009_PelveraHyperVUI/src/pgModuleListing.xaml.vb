Partial Public Class pgModuleListing
    Inherits System.Windows.Controls.Page

End Class
