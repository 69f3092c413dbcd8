' The bar of the progress window, for callers outside this library that set its style.
Partial Public Class frmProgressDialog
    Public ReadOnly Property ProgressBar As System.Windows.Forms.ProgressBar
        Get
            Return pbrProgress
        End Get
    End Property
End Class
