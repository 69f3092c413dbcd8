''' <summary>
''' Plain holder of connection-selection choices: user name, domain name, DCName, three Boolean
''' options, an Integer OperationMode and a Connect flag. Each is exposed as a read/write property
''' with no checks or side effects.
''' </summary>
Public Class ConnectionSelInfo
    ''' <summary>
    ''' UserName starts as String.Empty, so a fresh instance reads as "" rather than Nothing, unlike
    ''' DomainName and DCName.
    ''' </summary>
    Private m_UserName As String = String.Empty
    Private m_Connect As Boolean = False
    ''' <summary>
    ''' The remaining Booleans and OperationMode rely on field defaults, so they start as False and
    ''' 0; the string fields below start as Nothing.
    ''' </summary>
    Private m_SelectDomain As Boolean
    Private m_EnterDomainName As Boolean
    Private m_StoreApplet As Boolean
    Private m_OperationMode As Integer
    Private m_DomainName As String
    Private m_DCName As String
    Public Property DCName() As String
        Get
            Return Me.m_DCName
        End Get
        Set(ByVal value As String)
            Me.m_DCName = value
        End Set
    End Property
    Public Property DomainName() As String
        Get
            Return Me.m_DomainName
        End Get
        Set(ByVal Value As String)
            Me.m_DomainName = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return Me.m_UserName
        End Get
        Set(ByVal Value As String)
            Me.m_UserName = Value
        End Set
    End Property

    Public Property SelectDomain() As Boolean
        Get
            Return Me.m_SelectDomain
        End Get
        Set(ByVal Value As Boolean)
            Me.m_SelectDomain = Value
        End Set
    End Property
    Public Property EnterDomainName() As Boolean
        Get
            Return Me.m_EnterDomainName
        End Get
        Set(ByVal Value As Boolean)
            Me.m_EnterDomainName = Value
        End Set
    End Property

    Public Property StoreApplet() As Boolean
        Get
            Return Me.m_StoreApplet
        End Get
        Set(ByVal Value As Boolean)
            Me.m_StoreApplet = Value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted; no range is enforced here.
    ''' </summary>
    Public Property OperationMode() As Integer
        Get
            Return Me.m_OperationMode
        End Get
        Set(ByVal Value As Integer)
            Me.m_OperationMode = Value
        End Set
    End Property

    Public Property Connect() As Boolean
        Get
            Return Me.m_Connect
        End Get
        Set(ByVal Value As Boolean)
            Me.m_Connect = Value
        End Set
    End Property
End Class
