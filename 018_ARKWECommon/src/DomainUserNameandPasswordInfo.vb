' Holds a server, domain, user name and password, plus a flag marking the target as local, for
' callers to fill and read. It consists only of properties over backing fields and has no logic of
' its own.
Imports System.Management
Imports Microsoft.Win32

Public Class DomainUserNameandPasswordInfo
    ''' <summary>
    ''' IsLocal defaults to False and each string property to String.Empty, so until a value is
    ''' assigned, readers get an empty string and not Nothing.
    ''' </summary>
    Public Property IsLocal() As Boolean
        Get
            Return Me._IsLocal
        End Get
        Set(ByVal value As Boolean)
            Me._IsLocal = value
        End Set
    End Property
    Private _IsLocal As Boolean = False

    Public Property ServerName() As String
        Get
            Return Me._ServerName
        End Get
        Set(ByVal value As String)
            Me._ServerName = value
        End Set
    End Property
    Private _ServerName As String = String.Empty

    Public Property DomainName() As String
        Get
            Return Me._DomainName
        End Get
        Set(ByVal value As String)
            Me._DomainName = value
        End Set
    End Property
    Private _DomainName As String = String.Empty

    Public Property UserName() As String
        Get
            Return Me._UserName
        End Get
        Set(ByVal value As String)
            Me._UserName = value
        End Set
    End Property
    Private _UserName As String = String.Empty

    Public Property Password() As String
        Get
            Return Me._Password
        End Get
        Set(ByVal value As String)
            Me._Password = value
        End Set
    End Property
    Private _Password As String = String.Empty

End Class
