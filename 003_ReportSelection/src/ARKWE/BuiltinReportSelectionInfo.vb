Namespace ARKWE
    ''' <summary>
    ''' The built-in report picked in the report list and the selections its wizard makes for it
    ''' (domains, servers, accounts, shared folders and their credentials), handed from
    ''' ARKWEControl to the wizard and on to ReportWindowBR. The lists are the arrays the wizards
    ''' build (one slot per domain or server, in step with the user name and password lists).
    ''' </summary>
    Public Class BuiltinReportSelectionInfo
        Public Property ReportKey As String
        Public Property ReportName As String
        Public Property ReportCategory As String
        Public Property IspermissionReport As Boolean
        Public Property IsDialogCancelled As Boolean
        Public Property IncludeMembership As Boolean
        Public Property IncludeSID As Boolean
        Public Property IsAdminGroupOnly As Boolean
        Public Property GroupsRequired As Boolean
        Public Property DomainCounter As Integer
        Public Property ServerCounter As Integer
        Public Property SharedFolderCounter As Integer
        Public Property DomainList As Object
        Public Property DomainUserNameList As Object
        Public Property DomainPasswordList As Object
        Public Property ServerList As Object
        Public Property ServerUserNameList As Object
        Public Property ServerPasswordList As Object
        Public Property GroupsList As Object
        Public Property SharedFolderList As Object
        ''' <summary>Domains picked with their credentials (items with DomainName).</summary>
        Public Property SelectedDomainsList As List(Of Object)
        ''' <summary>Servers picked with their credentials (items with ServerName).</summary>
        Public Property SelectedServersList As List(Of Object)
    End Class
End Namespace
