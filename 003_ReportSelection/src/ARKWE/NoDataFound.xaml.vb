' Loads this view's XAML markup when constructed and again whenever ReinitializeComponent is
' called.
Option Strict Off

Namespace ARKWE
''' <summary>
''' No Data
''' </summary>
Partial Public Class NoDataFound
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub ReinitializeComponent()
        InitializeComponent()
    End Sub

End Class
End Namespace
