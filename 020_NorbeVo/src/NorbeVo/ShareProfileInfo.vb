' Holds the settings for one share-scan profile operation as plain properties, each reading and
' writing its own private field with no validation or cross-checks.
Imports SELLETOCommon

Namespace NorbeVo

Public Class ShareProfileInfo

    ''' <summary>
    ''' The members take VB's default values Create = 0, Edit = 1 and Delete = 2, so an unset
    ''' ScanProfileMode reads as Create.
    ''' </summary>
    Public Enum Modes
        Create
        Edit
        Delete
    End Enum
    ''' <summary>
    ''' The string fields start as String.Empty, so their getters return an empty string rather than
    ''' Nothing until they are assigned.
    ''' </summary>
    Private _ProfileName As String = String.Empty
    ''' <summary>
    ''' This is a plain Integer kept separate from ScanProfileMode, and nothing here ties the two
    ''' together.
    ''' </summary>
    Private _OperationMode As Integer
    Private _SelectedScanProfileName As String = String.Empty
    Private _DatabasePath As String = String.Empty
    Private _ErrorLogFile As String = String.Empty
    ''' <summary>
    ''' The list stays Nothing until the setter runs.
    ''' </summary>
    Private _ShareDomWrapper As List(Of ShareDomainWrapper)
    Private _AppPath As String = String.Empty
    Private _ScanProfileMode As Modes

    Public Property ScanProfileMode As Modes
        Get
            Return _ScanProfileMode
        End Get
        Set(value As Modes)
            _ScanProfileMode = value
        End Set
    End Property

    Public Property AppPath As String
        Get
            Return _AppPath
        End Get
        Set(value As String)
            _AppPath = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the stored list itself, so any change a caller makes to it is seen by
    ''' every holder of this object.
    ''' </summary>
    Public Property ShareDomWrapper As List(Of ShareDomainWrapper)
        Get
            Return _ShareDomWrapper
        End Get
        Set(value As List(Of ShareDomainWrapper))
            _ShareDomWrapper = value
        End Set
    End Property

    Public Property ErrorLogFile As String
        Get
            Return _ErrorLogFile
        End Get
        Set(value As String)
            _ErrorLogFile = value
        End Set
    End Property

    Public Property ProfileName As String
        Get
            Return _ProfileName
        End Get
        Set(value As String)
            _ProfileName = value
        End Set
    End Property

    Public Property OperationMode As Integer
        Get
            Return _OperationMode
        End Get
        Set(value As Integer)
            _OperationMode = value
        End Set
    End Property

    Public Property SelectedScanProfileName As String
        Get
            Return _SelectedScanProfileName
        End Get
        Set(value As String)
            _SelectedScanProfileName = value
        End Set
    End Property

    Public Property DatabasePath As String
        Get
            Return _DatabasePath
        End Get
        Set(value As String)
            _DatabasePath = value
        End Set
    End Property

End Class

End Namespace
