''' <summary>
''' The Hyper-V suite's WPF application: its start opens MainWindow (StartupUri in Application.xaml).
''' </summary>
Class Application

End Class
