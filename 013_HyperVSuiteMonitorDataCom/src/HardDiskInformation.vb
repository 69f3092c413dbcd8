''' <summary>
''' Holds a hard disk name with its current and maximum file sizes as plain, unvalidated properties.
''' </summary>
Public Class HardDiskInformation

    Property strHardDiskName As String
    Property CurrentFileSize As Double
    Property MaximumFileSize As Double
End Class
