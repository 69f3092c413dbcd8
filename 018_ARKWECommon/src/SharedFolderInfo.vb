''' <summary>
''' Plain data holders for shared-folder settings. SharedFolderInfo carries a folder name, subfolder
''' options, a dirty flag and a modification count, plus list views and a collection that callers
''' attach to it. ShareDomainWrapper pairs a domain name with a share path. Neither class acts on
''' its values; each returns exactly what callers set.
''' </summary>
Public Class SharedFolderInfo

    Private mSharedFolderName As String
    Private mIncludeSubFolders As Boolean
    ''' <summary>
    ''' Not reset by SharedFolderInfoInit, so it keeps the Boolean default of False until a caller
    ''' sets it.
    ''' </summary>
    Private mTraverseFolders As Boolean
    Private mSubFolderLevel As Int16
    Private mIsDirty As Boolean
    Private mNumberOfItemsModified As Int16
    ''' <summary>
    ''' The list views and collection are only held by reference; this class neither creates nor
    ''' disposes them.
    ''' </summary>
    Private mSharedFoldersListview As ListView
    Private mSharedFoldersSourceListview As ListView
    Private mSharedFoldersListCollection As Collection

    ''' <summary>
    ''' Subfolder inclusion starts on, while the name, level, dirty flag and references start empty;
    ''' mNumberOfItemsModified is not touched here and stays at its default of 0.
    ''' </summary>
    Private Sub SharedFolderInfoInit()

        Me.mSharedFolderName = Nothing
        Me.mIncludeSubFolders = True
        Me.mSubFolderLevel = 0
        Me.mIsDirty = False
        Me.mSharedFoldersListview = Nothing
        Me.mSharedFoldersListCollection = Nothing
        Me.mSharedFoldersSourceListview = Nothing

    End Sub

    Public Property SharedFolderName() As String
        Get
            Return Me.mSharedFolderName
        End Get
        Set(ByVal Value As String)
            Me.mSharedFolderName = Value
        End Set
    End Property

    Public Property IncludeSubFolders() As Boolean
        Get
            Return Me.mIncludeSubFolders
        End Get
        Set(ByVal Value As Boolean)
            Me.mIncludeSubFolders = Value
        End Set
    End Property

    Public Property TraverseFolders() As Boolean
        Get
            Return Me.mTraverseFolders
        End Get
        Set(ByVal Value As Boolean)
            Me.mTraverseFolders = Value
        End Set
    End Property

    Public Property SubFolderLevel() As Int16
        Get
            Return Me.mSubFolderLevel
        End Get
        Set(ByVal Value As Int16)
            Me.mSubFolderLevel = Value
        End Set
    End Property

    Public Property IsDirty() As Boolean
        Get
            Return Me.mIsDirty
        End Get
        Set(ByVal Value As Boolean)
            Me.mIsDirty = Value
        End Set
    End Property

    Public Property NumberOfItemsModified() As Int16
        Get
            Return Me.mNumberOfItemsModified
        End Get
        Set(ByVal Value As Int16)
            Me.mNumberOfItemsModified = Value
        End Set
    End Property

    ''' <summary>
    ''' This property's name does not match its field: ApplyToSharedFoldersListview wraps
    ''' mSharedFoldersListview, while SourceSharedFoldersListview wraps
    ''' mSharedFoldersSourceListview.
    ''' </summary>
    Public Property ApplyToSharedFoldersListview() As ListView
        Get
            Return Me.mSharedFoldersListview
        End Get
        Set(ByVal value As ListView)
            Me.mSharedFoldersListview = value
        End Set
    End Property

    Public Property SharedFoldersListCollection() As Collection
        Get
            Return Me.mSharedFoldersListCollection
        End Get
        Set(ByVal value As Collection)
            Me.mSharedFoldersListCollection = value
        End Set
    End Property

    Public Property SourceSharedFoldersListview() As ListView
        Get
            Return Me.mSharedFoldersSourceListview
        End Get
        Set(ByVal Value As ListView)
            Me.mSharedFoldersSourceListview = Value
        End Set
    End Property

    ''' <summary>
    ''' Only clears the three object references, without disposing the controls or the collection
    ''' they point to.
    ''' </summary>
    Private Sub DisposeSharedFolderInfo()

        Me.mSharedFoldersListview = Nothing
        Me.mSharedFoldersListCollection = Nothing
        Me.mSharedFoldersSourceListview = Nothing

    End Sub

    Private Sub InitializeClass()

        Me.SharedFolderInfoInit()

    End Sub

    ''' <summary>
    ''' Construction runs through InitializeClass into SharedFolderInfoInit, so a new instance
    ''' already has those defaults in place.
    ''' </summary>
    Public Sub New()

        ' Initialize the class
        Me.InitializeClass()

    End Sub

End Class

#Region " ShareDomainWrapper Class "

''' <summary>
''' Stores a domain name and share path as given, without checking or combining them; both start as
''' Nothing.
''' </summary>
Public Class ShareDomainWrapper

    Private sDomainName As String
    Private sSharePath As String

    Public Property DomainName() As String
        Get
            Return sDomainName
        End Get
        Set(ByVal value As String)
            sDomainName = value
        End Set
    End Property

    Public Property SharePath() As String
        Get
            Return sSharePath
        End Get
        Set(ByVal value As String)
            sSharePath = value
        End Set
    End Property

End Class
#End Region
