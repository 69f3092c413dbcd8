''' <summary>
''' Same kind of holder as ConnectionSelInfo, without the domain fields. Here DCName and UserName
''' both start as empty strings rather than Nothing.
''' </summary>
Public Class ForestConnectSelInfo
    Private m_DCName As String = String.Empty
    ''' <summary>
    ''' StoreApplet and OperationMode have no initializer, so they start at the language defaults of
    ''' False and 0 until a caller sets them.
    ''' </summary>
    Private m_StoreApplet As Boolean
    Private m_OperationMode As Integer
    Private m_UserName As String = String.Empty
    Private m_Connect As Boolean = False

    Public Property DCName() As String
        Get
            Return Me.m_DCName
        End Get
        Set(ByVal Value As String)
            ' The value is stored as given with no check, so assigning Nothing replaces the
            ' initial empty string and later reads return Nothing.
            Me.m_DCName = Value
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

    Public Property StoreApplet() As Boolean
        Get
            Return Me.m_StoreApplet
        End Get
        Set(ByVal Value As Boolean)
            Me.m_StoreApplet = Value
        End Set
    End Property

    Public Property OperationMode() As Integer
        Get
            Return Me.m_OperationMode
        End Get
        Set(ByVal Value As Integer)
            ' Any Integer is accepted, since there is no range check here.
            Me.m_OperationMode = Value
        End Set
    End Property

    Public Property Connect() As Boolean
        Get
            Return Me.m_Connect
        End Get
        Set(ByVal Value As Boolean)
            ' Setting Connect only stores the flag and triggers nothing else.
            Me.m_Connect = Value
        End Set
    End Property
End Class
