''' <summary>
''' The card of one monitored counter (a CounterReport as its data context): its name and its
''' points as a column, bar or line chart, or as figures, whichever the card shows.
''' </summary>
Partial Public Class PresentCounter
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
