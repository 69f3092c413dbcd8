''' <summary>
''' Holds mail-sending settings as a plain data object: an SMTP server name, a sender address and a
''' password. Each property is read and written with no checks, so any value, including Nothing, is
''' kept.
''' </summary>
Public Class EmailSettings
    Private _SMTPServer As String
    Private _FromAddress As String

    Public Property SMTPServer() As String
        Get
            Return _SMTPServer
        End Get
        Set(ByVal value As String)
            _SMTPServer = value
        End Set
    End Property

    Public Property FromAddress() As String
        Get
            Return _FromAddress
        End Get
        Set(ByVal value As String)
            _FromAddress = value
        End Set
    End Property

    ' The SMTP account's password, kept beside the server in EmailSettings.xml (003 DomainTreeBuilder.35).
    Public Property SMTPPassword As String
End Class
