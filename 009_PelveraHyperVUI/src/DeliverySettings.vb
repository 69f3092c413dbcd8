    ''' <summary>
    ''' A report task's delivery settings (export and e-mail) as the schedulers keep them in the
    ''' task's row: export path and format, e-mail addresses, subject, body, server and zipping.
    ''' IsDirty marks settings changed since they were last saved.
    ''' </summary>
    Friend Class DeliverySettings
        Public Property IsDirty As Boolean
        Public Property ExportReport As Boolean
        Public Property ExportPath As String
        Public Property ExportFormat As String
        Public Property EmailReport As Boolean
        Public Property EmailFormat As String
        Public Property DisplayName As String
        Public Property SentAddress As String
        Public Property FromAddress As String
        Public Property MailSubject As String
        Public Property MailBody As String
        Public Property SMTPServer As String
        Public Property ISZIP As Boolean

        Public Sub New()
            Initialize()
        End Sub

        ''' <summary>
        ''' Back to the defaults: nothing exported or mailed, no addresses, not dirty.
        ''' </summary>
        Public Sub Initialize()
            IsDirty = False
            ExportReport = False
            ExportPath = vbNullString
            ExportFormat = vbNullString
            EmailReport = False
            EmailFormat = vbNullString
            DisplayName = vbNullString
            SentAddress = vbNullString
            FromAddress = vbNullString
            MailSubject = vbNullString
            MailBody = vbNullString
            SMTPServer = vbNullString
            ISZIP = False
        End Sub
    End Class
