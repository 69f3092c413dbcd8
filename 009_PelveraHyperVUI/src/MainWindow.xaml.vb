''' <summary>
''' The main window: it hosts MainForm, the hub of the Hyper-V suite's reports and tools.
''' </summary>
Class MainWindow

End Class
