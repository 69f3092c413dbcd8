''' <summary>
''' Holds one connection's details: domain, host, user, password, the login-canceled flag,
''' connection ID, status, and the last error code and description. These sit in private fields that
''' outside code can reach only through GetInfo and SetInfo, keyed by
''' ConnectionManager.ConMGRPropertyEnum. The constructor runs Reset, so each new instance starts as
''' NotConnected with its string fields set to Nothing. ConnectionManager stores these objects under
''' the lowercased value that GetInfo returns for ConnectionID at the time AddConnection runs, so
''' that ID must be set first.
''' </summary>
<System.Runtime.InteropServices.ProgId("ConnectAsInfo_NET.ConnectAsInfo")> Public Class ConnectAsInfo
    Sub New()
        ' Reset leaves the error code and description alone; they start at 0 and Nothing only
        ' because those are the field defaults.
        Reset()
    End Sub

    'user may want to use these properties by declaring as Dim MyConnectObj as Object
    Private m_ConnectionStatus As ConnectionManager.ConMGRConnectionStatusEnum
    Private m_Domain As String
    Private m_Host As String
    Private m_User As String
    Private m_Password As String
    Private m_LoginCanceled As Boolean
    ''' <summary>
    ''' ConnectionManager lowercases this value and uses it as the collection key, so IDs that
    ''' differ only in case map to the same entry.
    ''' </summary>
    Private m_ConnectionID As String
    Private m_LastConnectError As Integer
    Private mvarLastConnectionErrorDesc As String

    ''' <summary>
    ''' Reading consumes the value: the getter returns the stored description and then sets it to
    ''' Nothing, so a second GetInfo call for it returns Nothing until SetInfo stores new text.
    ''' </summary>
    Private Property LastConnectionErrorDesc() As String
        Get
            LastConnectionErrorDesc = mvarLastConnectionErrorDesc
            mvarLastConnectionErrorDesc = Nothing
        End Get
        Set(ByVal Value As String)
            mvarLastConnectionErrorDesc = Value
        End Set
    End Property

    ''' <summary>
    ''' The same read-once rule applies to the code: after SetInfo stores 5, the first read returns
    ''' 5 and the field drops to 0, so the next read returns 0.
    ''' </summary>
    Private Property LastConnectError() As Integer
        Get
            LastConnectError = m_LastConnectError
            m_LastConnectError = 0
        End Get
        Set(ByVal Value As Integer)
            m_LastConnectError = Value
        End Set
    End Property

    Private Property LoginCanceled() As Boolean
        Get
            LoginCanceled = m_LoginCanceled
        End Get
        Set(ByVal Value As Boolean)
            m_LoginCanceled = Value
        End Set
    End Property

    Private Property DomainName() As String
        Get
            DomainName = m_Domain
        End Get
        Set(ByVal Value As String)
            m_Domain = Value
        End Set
    End Property

    Private Property HostName() As String
        Get
            HostName = m_Host
        End Get
        Set(ByVal Value As String)
            m_Host = Value
        End Set
    End Property

    Private Property UserName() As String
        Get
            UserName = m_User
        End Get
        Set(ByVal Value As String)
            m_User = Value
        End Set
    End Property

    Private Property Password() As String
        Get
            Password = m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    Private Property ConnectionID() As String
        Get
            ConnectionID = m_ConnectionID
        End Get
        Set(ByVal Value As String)
            m_ConnectionID = Value
        End Set
    End Property

    Private Property ConnectionStatus() As ConnectionManager.ConMGRConnectionStatusEnum
        Get
            ConnectionStatus = m_ConnectionStatus
        End Get
        Set(ByVal Value As ConnectionManager.ConMGRConnectionStatusEnum)
            m_ConnectionStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the chosen property boxed as Object, and a PropertyName outside the listed cases
    ''' leaves RetVal at Nothing. Asking for the last error code or description clears it as a side
    ''' effect.
    ''' </summary>
    Public Function GetInfo(ByRef PropertyName As ConnectionManager.ConMGRPropertyEnum) As Object
        Dim RetVal As Object
        RetVal = Nothing
        Select Case PropertyName
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyDomainName
                RetVal = DomainName
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyHostName
                RetVal = HostName
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyUserName
                RetVal = UserName
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyPassword
                RetVal = Password
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyConnectionStatus
                RetVal = ConnectionStatus
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLoginCanceled
                RetVal = LoginCanceled
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyConnectionID
                RetVal = ConnectionID
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLastConnectionError
                RetVal = LastConnectError
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLastConnectionErrorDesc
                RetVal = LastConnectionErrorDesc
        End Select
        GetInfo = RetVal
    End Function
    ''' <summary>
    ''' Unknown property names are ignored. Conversions go through CStr, CInt and CBool with no
    ''' error handling, so a value that cannot convert, such as the text "abc" for the error code,
    ''' raises an exception to the caller.
    ''' </summary>
    Public Sub SetInfo(ByRef PropertyName As ConnectionManager.ConMGRPropertyEnum, ByRef varPropValue As Object)
        Select Case PropertyName
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyDomainName
                DomainName = CStr(varPropValue)
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyHostName
                HostName = CStr(varPropValue)
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyUserName
                UserName = CStr(varPropValue)
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyPassword
                Password = CStr(varPropValue)
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyConnectionStatus
                ' The value is converted to Integer and cast to the enum without checking that it
                ' is -1, 0 or 1. CType does not validate enum values, so 5 would be stored as-is.
                ConnectionStatus = CType(CInt(varPropValue), ConnectionManager.ConMGRConnectionStatusEnum)
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLoginCanceled
                LoginCanceled = CBool(varPropValue)
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyConnectionID
                ConnectionID = CStr(varPropValue)
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLastConnectionError
                LastConnectError = CInt(varPropValue)
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLastConnectionErrorDesc
                LastConnectionErrorDesc = CStr(varPropValue)
        End Select
    End Sub
    ''' <summary>
    ''' Sets status to NotConnected (0) rather than Unknown (-1); the last error code and
    ''' description are not touched here.
    ''' </summary>
    Private Sub Reset()
        'this is executed from the constructor
        m_Domain = Nothing
        m_Host = Nothing
        m_User = Nothing
        m_Password = Nothing
        m_LoginCanceled = False
        m_ConnectionID = Nothing
        m_ConnectionStatus = ConnectionManager.ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected
    End Sub
End Class
