Option Strict Off
Option Explicit On

Imports System.Windows.Controls

Namespace ReportSelection
    ''' <summary>
    ''' The WPF report views of the report windows (ReportWindowCntrl, ReportWindowBR), out of
    ''' DomainTreeBuilder: a module holding fields of WPF types cannot be loaded where WPF is
    ''' missing (Mono), and DomainTreeBuilder serves the WinForms dialogs too.
    ''' </summary>
    Module ReportViews
        Public lstView As New System.Windows.Controls.ListView
        Public grdView As New GridView
        Public _lstView As System.Windows.Controls.ListView = New System.Windows.Controls.ListView

        Private _selectedReportItem As ListBoxItem = New ListBoxItem

        Public Property Selected_listView() As System.Windows.Controls.ListView
            Get
                Return _lstView
            End Get
            Set(ByVal value As System.Windows.Controls.ListView)
                _lstView = value
            End Set
        End Property

        Public Property mSelected_Report() As ListBoxItem
            Get
                Return _selectedReportItem
            End Get
            Set(ByVal value As ListBoxItem)
                _selectedReportItem = value
            End Set
        End Property
    End Module
End Namespace
