Partial Public Class frmAdditionalMailSettings
    ''' <summary>The To address of the report the settings are for, as the delivery page holds it.</summary>
    Friend txtToAddress As New System.Windows.Forms.TextBox
End Class
