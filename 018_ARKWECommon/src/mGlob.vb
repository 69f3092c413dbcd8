' Pings one domain computer per call, adds each computer that replies to a shared dictionary, and
' reports progress through processupdater. When the caller is off the UI thread, it sends the text
' with a synchronous Invoke. The public fields of DomainControllerPing carry state across calls.
' The caller supplies dictScanInfo, strDomainName and iTotalCount, and iCompletedCount grows by
' one per call. The other classes only hold values: AuditInfoSelection keeps the options for an
' audit report, including lists of ShareFolderWrapper entries, users and permissions, and
' ShareFolderWrapper names one share by share, domain and server.
Imports System.DirectoryServices
Imports Microsoft.VisualBasic.Logging
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml
Imports Forms = System.Windows.Forms
Imports Pelvera.Windows.Application.UI.Dialogs
Imports ARKWECommon.Favourites
Imports System.Data.SqlClient
Imports Pelvera.Windows.Applications.utils
Imports Pelvera.Windows.Management
Imports System.Windows.Threading
Imports Pelvera.Windows.Application.UI

Partial Public Class ADConnectionManager

    Partial Friend Class DomainControllerPing
        ''' <summary>
        ''' Count of computers handled so far, read by every progress message. The message before
        ''' the ping shows the old count, and the one after it shows the count that now includes
        ''' this computer.
        ''' </summary>
        Public iCompletedCount As Integer
        ''' <summary>
        ''' Supplied by the caller and filled only with computers that reply, keyed by the name
        ''' passed in, with the value "DC". If it is Nothing, Add throws, and the computer is logged
        ''' and counted as skipped.
        ''' </summary>
        Public dictScanInfo As Dictionary(Of String, String)
        ''' <summary>
        ''' Used only in the progress text and the log context string. The address pinged is strDC
        ''' alone.
        ''' </summary>
        Public strDomainName As String
        ''' <summary>
        ''' A field rather than a local so the lambdas handed to Invoke can read it. Before each
        ''' Invoke it is set to processupdater, so the text reaches the same updater as on the
        ''' direct paths.
        ''' </summary>
        Public statusUpdater As ProcessStatusUpdater
        ''' <summary>
        ''' Denominator of the progress text. Nothing here compares it with iCompletedCount, so it
        ''' shows whatever value the caller set before pinging.
        ''' </summary>
        Public iTotalCount As Integer

        ''' <summary>
        ''' Pings strDC, records it in dictScanInfo as "DC" if it replies, and shows "iCompletedCount of iTotalCount" progress. iCompletedCount
        ''' advances exactly once on each path: reply, no reply or exception.
        ''' </summary>
        Public Sub PingDomainController(strDC As String)
            Try
                ' Three dispatch cases repeat throughout the method. If there is no UpdaterUI
                ' control, the update is called directly. With a control, it is marshalled when
                ' InvokeRequired is True and called directly on the UI thread otherwise.
                If Not IsNothing(processupdater.UpdaterUI) Then
                    ' Invoke is synchronous, so this thread waits until the UI thread has drawn
                    ' the text, and the lambda reads iCompletedCount and iTotalCount as they are now.
                    If processupdater.UpdaterUI.InvokeRequired Then
                        statusUpdater = New ProcessStatusUpdater(False)
                        ' The lambda reads statusUpdater, a field, so it always sees the updater assigned
                        ' here.
                        statusUpdater = processupdater
                        processupdater.UpdaterUI.Invoke(New Forms.MethodInvoker(Sub()
                                                                                    ' With iCompletedCount = 3, iTotalCount = 10, strDomainName and strDC passed through
                                                                                    ' mGlob.Quotes, the first line reads "Loading
                                                                                    ' computer(s) 3 of 10 in the domain …", and the
                                                                                    ' second names the computer being pinged.
                                                                                    statusUpdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                                                                                End Sub))
                    Else
                        ' This update comes before iCompletedCount moves, so the count shows computers already
                        ' finished, not this one.
                        processupdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                    End If
                Else
                    ' With no UI control there is nothing to marshal to, so the update runs on
                    ' whatever thread called PingDomainController.
                    processupdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                End If

                ' Any exception from the ping or from dictScanInfo.Add goes to the Catch below, which still
                ' counts this computer.
                If My.Computer.Network.Ping(strDC) Then
                    ' Add runs before iCompletedCount += 1, so a strDC already in dictScanInfo throws here before the
                    ' count moves. The Catch then counts it once.
                    dictScanInfo.Add(strDC, "DC")
                    ' The count moves only after Add succeeds. The same text is then sent again so
                    ' the display shows this computer as finished.
                    iCompletedCount += 1
                    ' Same dispatch as before the ping, now reporting the new count.
                    If Not IsNothing(processupdater.UpdaterUI) Then
                        If processupdater.UpdaterUI.InvokeRequired Then
                            statusUpdater = New ProcessStatusUpdater(False)
                            statusUpdater = processupdater
                            processupdater.UpdaterUI.Invoke(New Forms.MethodInvoker(Sub()
                                                                                        statusUpdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                                                                                    End Sub))
                        Else
                            processupdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                        End If
                    Else
                        processupdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                    End If
                Else
                    ' A computer that does not reply is counted but left out of dictScanInfo, so "iCompletedCount of iTotalCount"
                    ' can still reach iTotalCount.
                    iCompletedCount += 1
                    If Not IsNothing(processupdater.UpdaterUI) Then
                        If processupdater.UpdaterUI.InvokeRequired Then
                            statusUpdater = New ProcessStatusUpdater(False)
                            statusUpdater = processupdater
                            processupdater.UpdaterUI.Invoke(New Forms.MethodInvoker(Sub()
                                                                                        statusUpdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                                                                                    End Sub))
                        Else
                            processupdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                        End If
                    Else
                        processupdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                    End If
                End If
            Catch ex As Exception
                ' Every exception in the Try block writes this same "no longer available" message,
                ' including a duplicate key from dictScanInfo.Add.
                mGlob.WriteToLog(ELogType.ERRORLOG, """" & strDC & """ is skipped because it is no longer available in network.", MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
                ' Example: with iTotalCount = 5 and four computers already counted, a failure here
                ' moves the count to 5, and the text reads "Loading computer(s) 5 of 5 in the
                ' domain …".
                iCompletedCount += 1
                ' The progress update is repeated in the Catch so a failed computer moves the
                ' display just as a reply or a silent computer does.
                If Not IsNothing(processupdater.UpdaterUI) Then
                    If processupdater.UpdaterUI.InvokeRequired Then
                        statusUpdater = New ProcessStatusUpdater(False)
                        statusUpdater = processupdater
                        processupdater.UpdaterUI.Invoke(New Forms.MethodInvoker(Sub()
                                                                                    statusUpdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                                                                                End Sub))
                    Else
                        processupdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                    End If
                Else
                    processupdater.OnProcessStatusUpdate("Loading computer(s) " & iCompletedCount & " of " & iTotalCount & " in the domain " & mGlob.Quotes(strDomainName) & vbCrLf & "Pinging computer " & mGlob.Quotes(strDC) & "...")
                End If
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Callback signature that takes the target grid and one row's cell values as an Object array.
    ''' Control.Invoke can pass that shape along with its arguments.
    ''' </summary>
    Public Delegate Sub AddGridViewRowCallBack(ContentGrid As Forms.DataGridView, values As Object())

End Class

''' <summary>
''' Options for an audit report. Strings start as String.Empty and lists as new empty lists, so a
''' fresh instance can be read without null checks. The setters still accept Nothing.
''' </summary>
Public Class AuditInfoSelection
    Private _reportName As String = String.Empty
    Public Property ReportName() As String
        Get
            Return _reportName
        End Get
        Set(ByVal value As String)
            _reportName = value
        End Set
    End Property

    Private _reportDescription As String = String.Empty
    Public Property ReportDescription() As String
        Get
            Return _reportDescription
        End Get
        Set(ByVal value As String)
            _reportDescription = value
        End Set
    End Property


    ''' <summary>
    ''' IsSuccess and IsFailure are separate flags, both False at first. Nothing here keeps them
    ''' exclusive, so both can be True or both False.
    ''' </summary>
    Private _isSuccess As Boolean = False
    Public Property IsSuccess() As Boolean
        Get
            Return _isSuccess
        End Get
        Set(ByVal value As Boolean)
            _isSuccess = value
        End Set
    End Property

    Private _isFailure As Boolean = False
    Public Property IsFailure() As Boolean
        Get
            Return _isFailure
        End Get
        Set(ByVal value As Boolean)
            _isFailure = value
        End Set
    End Property

    ''' <summary>
    ''' Created with the instance, and the getter returns that same list. Callers can add entries
    ''' through ShareWrapper.Add without using the setter, while the setter replaces the whole list.
    ''' </summary>
    Private _shareWrapper As New List(Of ShareFolderWrapper)
    Public Property ShareWrapper() As List(Of ShareFolderWrapper)
        Get
            Return _shareWrapper
        End Get
        Set(ByVal value As List(Of ShareFolderWrapper))
            _shareWrapper = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as ShareWrapper: an empty list at construction, filled in place or replaced
    ''' through the setter.
    ''' </summary>
    Private _permissions As New List(Of String)
    Public Property Permissions() As List(Of String)
        Get
            Return _permissions
        End Get
        Set(ByVal value As List(Of String))
            _permissions = value
        End Set
    End Property

    Private _userList As New List(Of String)
    Public Property UserList() As List(Of String)
        Get
            Return _userList
        End Get
        Set(ByVal value As List(Of String))
            _userList = value
        End Set
    End Property

    Private _AppPath As String = String.Empty
    Public Property AppPath() As String
        Get
            Return _AppPath
        End Get
        Set(ByVal value As String)
            _AppPath = value
        End Set
    End Property

    ''' <summary>
    ''' Held as a String, not a number, and empty until set.
    ''' </summary>
    Private _reportid As String = String.Empty
    Public Property ReportID() As String
        Get
            Return _reportid
        End Get
        Set(ByVal value As String)
            _reportid = value
        End Set
    End Property

    ''' <summary>
    ''' False until set.
    ''' </summary>
    Private _IsExactPermissions As Boolean = False
    Public Property IsExactPermissions() As Boolean
        Get
            Return _IsExactPermissions
        End Get
        Set(ByVal value As Boolean)
            _IsExactPermissions = value
        End Set
    End Property

    Private _ErrorLogFilePath As String = String.Empty
    ''' <summary>
    ''' The property is spelled ErroLogFilePath while its field is _ErrorLogFilePath. Code that
    ''' binds by name must use the property's spelling.
    ''' </summary>
    Public Property ErroLogFilePath() As String
        Get
            Return _ErrorLogFilePath
        End Get
        Set(ByVal value As String)
            _ErrorLogFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' No initializer, so it starts at 0, the Integer default. The file gives no meaning to its
    ''' values.
    ''' </summary>
    Private _InheritanceMode As Integer

    Public Property InheritanceMode() As Integer
        Get
            Return _InheritanceMode
        End Get
        Set(ByVal value As Integer)
            _InheritanceMode = value
        End Set
    End Property

    ''' <summary>
    ''' False until set.
    ''' </summary>
    Private _IncludeFiles As Boolean = False
    Public Property IncludeFiles() As Boolean
        Get
            Return _IncludeFiles
        End Get
        Set(ByVal value As Boolean)
            _IncludeFiles = value
        End Set
    End Property

    ''' <summary>
    ''' No initializer, so it starts False like the other flags.
    ''' </summary>
    Private _IsAll As Boolean
    Public Property IsAll() As Boolean
        Get
            Return _IsAll
        End Get
        Set(ByVal value As Boolean)
            _IsAll = value
        End Set
    End Property


End Class

''' <summary>
''' Location of one share: its name, the domain and the server that holds it. The strings start
''' empty.
''' </summary>
Public Class ShareFolderWrapper
    Private _shareName As String = String.Empty
    Public Property ShareName() As String
        Get
            Return _shareName
        End Get
        Set(ByVal value As String)
            _shareName = value
        End Set
    End Property

    Private _domainName As String = String.Empty
    Public Property DomainName() As String
        Get
            Return _domainName
        End Get
        Set(ByVal value As String)
            _domainName = value
        End Set
    End Property

    Private _serverName As String = String.Empty
    Public Property ServerName() As String
        Get
            Return _serverName
        End Get
        Set(ByVal value As String)
            _serverName = value
        End Set
    End Property

    ''' <summary>
    ''' Long with no initializer, so it starts at 0. It is exposed under the different name
    ''' ShareFolderLevel.
    ''' </summary>
    Private _sLevel As Long

    Public Property ShareFolderLevel() As Long
        Get
            Return _sLevel
        End Get
        Set(ByVal value As Long)
            _sLevel = value
        End Set
    End Property
End Class
