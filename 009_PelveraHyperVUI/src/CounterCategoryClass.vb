''' <summary>
''' Holds six string properties that describe one counter for a HostName and VMName; each property
''' is a plain get/set over its own private field, with no validation, defaults or links between
''' them.
''' </summary>
Public Class CounterCategoryClass
    ''' <summary>
    ''' These fields start as Nothing, so reading a property before its setter has run gives
    ''' Nothing, not an empty string.
    ''' </summary>
    Private m_HostName As String
    Private m_VMName As String
    Private m_CounterName As String
    Private m_CounterDescription As String
    Private m_CounterCategory As String
    Private m_Attributes As String

    Public Property HostName() As String
        Get
            ' Assigning to the property name inside Get sets the value the getter returns, like
            ' Return m_HostName; every getter below uses the same form.
            HostName = m_HostName
        End Get
        Set(ByVal value As String)
            m_HostName = value
        End Set
    End Property

    Public Property VMName() As String
        Get
            VMName = m_VMName
        End Get
        Set(ByVal value As String)
            m_VMName = value
        End Set
    End Property

    Public Property CounterName() As String
        Get
            CounterName = m_CounterName
        End Get
        Set(ByVal value As String)
            m_CounterName = value
        End Set
    End Property

    Public Property CounterCategory() As String
        Get
            CounterCategory = m_CounterCategory
        End Get
        Set(ByVal value As String)
            m_CounterCategory = value
        End Set
    End Property

    Public Property CounterDescription() As String
        Get
            CounterDescription = m_CounterDescription
        End Get
        Set(ByVal value As String)
            m_CounterDescription = value
        End Set
    End Property

    Public Property Attributes() As String
        Get
            Attributes = m_Attributes
        End Get
        Set(ByVal value As String)
            m_Attributes = value
        End Set
    End Property

End Class
