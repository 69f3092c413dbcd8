''' <summary>
''' Keeps connection records in one VB Collection keyed by the lower-cased connection ID. Looking up
''' a missing key raises an error, which each method traps with On Error Resume Next and detects
''' through Err.Number or a Nothing result.
''' </summary>
<System.Runtime.InteropServices.ProgId("ConnectionManager_NET.ConnectionManager")> Public Class ConnectionManager
    'ConnectionManager supports retrieval of connection objects based on 
    'various connection property values for those objects which have
    'been added to the Manager.  It supports only one collection of
    'connection objects at any time.
    'There is a sub which will return an 'appropriate' ID to be used
    'for adding an object to this collection
    'The main purpose is to check the existence of an object with the
    'same unique connection name (which is typically 
    '<username>-<hostname>) before an attempt is made to connect in
    'order to avoid the MS-OLEDB error roundup due to an attem to 
    '(re)connect to a connection object which is already connected
    'Since only one collection of connections is supported, there is
    'no reference to this collection or a GetCollection() routine
    'to obtain a reference to it.
    'A connection object can only be added through the AddConnection
    'method and cannot be retrieved through a GetProperties()
    'method which is common in most object methods.
    'There is a GetInfo() method which only returns a property of
    'the object by passing a UniqueID.  Therefore, if you add a 
    'connection object with the ID "user@host", you can only retrieve
    'the host corresponding to this connection by calling
    'GetInfo(ConMgrPropertyHost, "user@host").

    Public Enum ConMGRPropertyEnum
        'Each property is mapped to a PropertyName which
        'has to be passed to GetInfo or SetInfo along with
        'the unique ID into the collection to get and set
        'the values respectively
        ConMgrPropertyDomainName
        ConMgrPropertyHostName
        ConMgrPropertyUserName
        ConMgrPropertyPassword
        ConMgrPropertyLoginCanceled
        ConMgrPropertyConnectionID
        ConMgrPropertyConnectionStatus
        ConMgrPropertyLastConnectionError
        ConMgrPropertyLastConnectionErrorDesc
    End Enum

    ''' <summary>
    ''' Unknown is also what GetConnectionStatus returns for an ID that is not stored.
    ''' </summary>
    Public Enum ConMGRConnectionStatusEnum
        ConMGRConnectionStatusUnknown = -1            'the connection object has not been initialized,yet
        ConMGRConnectionStatusNotConnected = 0        'the connection exists, but is not connected
        ConMGRConnectionStatusConnected = 1           'the connection is connected
    End Enum

    Private mcolConnectionManager As Collection

    ''' <summary>
    ''' Lower-cases the ID. If that key is taken, it appends "-1", "-2" and so on until a free key
    ''' is found, and returns it through the ByRef argument. Example: with "admin@host" and
    ''' "admin@host-1" stored, "Admin@Host" becomes "admin@host-2". Nothing is reserved. Set the
    ''' result as the object's ConnectionID before AddConnection, which reads the key from there.
    ''' </summary>
    Public Sub GetUniqueConnectionID(ByRef strCurrentIDValue As String)
        On Error Resume Next
        Dim strTemp As String
        Dim ObjExists As Boolean
        Dim Counter As Short
        Dim TestConnection As ConnectAsInfo
        strTemp = LCase(strCurrentIDValue)
        'go ahead and check the existence test only if the collection exists
        'and contains objects
        If AreThereAnyObjects() = True Then
            Err.Clear()
            TestConnection = mcolConnectionManager.Item(strTemp)
            If Err.Number = 0 Then
                ObjExists = True
                Counter = 1
                ' Each suffix is added to the original ID, not to the last candidate, so the
                ' second try is "x-2" and not "x-1-2".
                Dim strBase As String = strTemp
                While ObjExists = True
                    'results in appending a counter iteration with a hiphen
                    'such as admin@host-1 etc.
                    strTemp = strBase & "-" & CStr(Counter)
                    Err.Clear()
                    TestConnection = mcolConnectionManager.Item(strTemp)
                    If Err.Number <> 0 Then
                        'the object now does not exist.  this should occur after atmost n
                        'iterations, where n is the total number of objects added to the
                        'collection
                        ObjExists = False
                    End If
                    Counter = Counter + 1
                End While
            End If
        End If
        strCurrentIDValue = strTemp
    End Sub

    ''' <summary>
    ''' Adds the object under the lower-cased form of its own ConnectionID; the object's stored
    ''' ConnectionID is left as it was. Returns False for Nothing, or when the ID is already
    ''' present, and the existing entry is then kept.
    ''' </summary>
    Public Function AddConnection(ByRef objConnectAsInfo As ConnectAsInfo) As Boolean
        On Error Resume Next
        'This sub serves to add an object to the collection
        'or rather the way to add an object to the collection
        'if it doesn't already exist
        'BTW, a collection of objects is useful in case someone tries to
        'access email on 3 different hosts, running under different
        'account names, passwords and so on
        'To start with, recognise that there is only one collection object
        'in the manager. 

        Dim objFoundConnectionObject As ConnectAsInfo
        Dim objID As String

        AddConnection = False
        If objConnectAsInfo Is Nothing Then Exit Function
        'we want confidence to know that the collection object has been
        'initialized
        If mcolConnectionManager Is Nothing Then Exit Function
        'Get the connection object name to which access is requested
        objID = LCase(objConnectAsInfo.GetInfo(ConMGRPropertyEnum.ConMgrPropertyConnectionID))
        'check to see if the object already exists in the collection
        Err.Clear()
        'the connection object will be stored with an ID of type
        'UserName-HostName
        objFoundConnectionObject = mcolConnectionManager.Item(objID)
        ' A missing key makes Item raise an error, so the assignment is skipped and the variable
        ' stays Nothing, which is the cue to add.
        If objFoundConnectionObject Is Nothing Then
            mcolConnectionManager.Add(objConnectAsInfo, objID)
            AddConnection = True
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Returns True only when an entry with that ID, compared in lower case, was found and removed.
    ''' Blank IDs and an empty manager return False.
    ''' </summary>
    Public Function RemoveConnection(ByVal strConnectionID As String) As Boolean
        On Error Resume Next
        'This is mainly meant as a utility function, especially
        'when the caller is aware that a connection is no longer
        'meant to be used.  Releasing memory for this obsolete
        'connection might be useful here.
        RemoveConnection = False
        If Len(Trim$(strConnectionID)) = 0 Then Exit Function
        'see if there's really a collection that is
        'to be manipulated
        If Not AreThereAnyObjects() Then Exit Function
        Err.Clear()
        mcolConnectionManager.Remove(LCase(strConnectionID))
        If Err.Number = 0 Then RemoveConnection = True
        Err.Clear()
    End Function

    ''' <summary>
    ''' Replaces the stored object with the one passed in, under the same key. The new object's own
    ''' ConnectionID is not compared with that key. Returns False when the ID is blank or not
    ''' stored.
    ''' </summary>
    Public Function UpdateConnectionInfo(ByVal strConnectionID As String, ByRef objConnectAsInfo As ConnectAsInfo) As Boolean
        On Error Resume Next
        'This does general tasks of updating the existing contents of
        'a connectasinfo object such as a password which has changed or
        'a host that has been renamed or which needs to be modified,
        'anything like that.

        Dim objQueriedConnectionObject As ConnectAsInfo

        UpdateConnectionInfo = False
        If Len(Trim$(strConnectionID)) = 0 Then Exit Function
        'see if there's really a collection that is
        'to be manipulated
        If Not AreThereAnyObjects() Then Exit Function
        Err.Clear()
        objQueriedConnectionObject = mcolConnectionManager.Item(LCase(strConnectionID))
        If Err.Number = 0 Then
            'remove the item and add it in so you have the updated info
            mcolConnectionManager.Remove(LCase(strConnectionID))
            mcolConnectionManager.Add(objConnectAsInfo, LCase(strConnectionID))
            UpdateConnectionInfo = True
        End If
        Err.Clear()
    End Function

    Private Sub CreateConnectionCollection()
        'instantiate the connection manager collection object
        If (mcolConnectionManager Is Nothing) Then
            mcolConnectionManager = New Collection
        End If
    End Sub
    ''' <summary>
    ''' AddConnection refuses to add while the collection is Nothing, so creating it here is what
    ''' lets adds succeed.
    ''' </summary>
    Sub New()
        MyBase.New()
        CreateConnectionCollection()
    End Sub

    Private Sub ReleaseConnectionCollection()
        'clean up the object which should only be invoked
        'when the last reference to it has been released
        'No need to handle disconnect here, since the connection
        'objects will themselves implement Class_Terminate()
        Dim Counter As Short
        'Get rid of its memory resources
        If (mcolConnectionManager Is Nothing) = False Then
            'remove each item individually purely as a test that will help
            'determine the number of items in the collection
            While mcolConnectionManager.Count > 0
                ' The Collection is 1-based and the remaining items shift down after each removal,
                ' so index 1 is removed until Count reaches 0.
                mcolConnectionManager.Remove(1)
            End While
        End If
        mcolConnectionManager = Nothing
    End Sub

    ''' <summary>
    ''' This and the other private readers return their default when the ID is not stored; otherwise
    ''' they read from the stored object.
    ''' </summary>
    Private Function GetHostName(ByVal strConnectionID As String) As Object
        On Error Resume Next
        Dim TestConnectionManager As ConnectAsInfo
        GetHostName = Nothing
        Err.Clear()
        TestConnectionManager = mcolConnectionManager.Item(LCase(strConnectionID))
        If Err.Number = 0 Then
            GetHostName = TestConnectionManager.GetInfo(ConMGRPropertyEnum.ConMgrPropertyHostName)
        End If
        Err.Clear()
    End Function

    Private Function GetLoginCanceled(ByRef strConnectionID As String) As Object
        On Error Resume Next
        Dim TestConnectionManager As ConnectAsInfo
        GetLoginCanceled = False
        Err.Clear()
        TestConnectionManager = mcolConnectionManager.Item(LCase(strConnectionID))
        If Err.Number = 0 Then
            GetLoginCanceled = TestConnectionManager.GetInfo(ConMGRPropertyEnum.ConMgrPropertyLoginCanceled)
        End If
        Err.Clear()
    End Function

    Private Function GetPassword(ByRef strConnectionID As String) As Object
        On Error Resume Next
        Dim TestConnectionManager As ConnectAsInfo
        GetPassword = Nothing
        Err.Clear()
        TestConnectionManager = mcolConnectionManager.Item(LCase(strConnectionID))
        If Err.Number = 0 Then
            GetPassword = TestConnectionManager.GetInfo(ConMGRPropertyEnum.ConMgrPropertyPassword)
        End If
        Err.Clear()
    End Function

    Private Function GetUserName(ByRef strConnectionID As String) As Object
        On Error Resume Next
        Dim TestConnectionManager As ConnectAsInfo
        GetUserName = Nothing
        Err.Clear()
        TestConnectionManager = mcolConnectionManager.Item(LCase(strConnectionID))
        If Err.Number = 0 Then
            GetUserName = TestConnectionManager.GetInfo(ConMGRPropertyEnum.ConMgrPropertyUserName)
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Domain name and connection ID have no case here and return Nothing. A blank ID or an empty
    ''' manager returns Nothing for every property, including status, which is then not Unknown.
    ''' Reading either last-error property through here clears it in the stored object.
    ''' </summary>
    Public Function GetInfo(ByRef PropertyName As ConMGRPropertyEnum, ByRef strConnectionID As String) As Object
        'this will be the single most important function.  you pass in
        'a propertyname to setInfo or Getinfo()
        'and these will vary by what property you need to get back
        'or set, but the very first thing you need is to establish
        'contact with the connection object based on its unique
        'connectionID.  that's why guid is so very important.
        GetInfo = Nothing
        'make sure that the GUID passed in is a reasonable id
        If Len(Trim$(strConnectionID)) = 0 Then Exit Function
        'see if there's really a collection that is to be manipulated
        If Not AreThereAnyObjects() Then Exit Function
        Select Case PropertyName
            Case ConMGRPropertyEnum.ConMgrPropertyHostName
                GetInfo = GetHostName(strConnectionID)
            Case ConMGRPropertyEnum.ConMgrPropertyUserName
                GetInfo = GetUserName(strConnectionID)
            Case ConMGRPropertyEnum.ConMgrPropertyPassword
                GetInfo = GetPassword(strConnectionID)
            Case ConMGRPropertyEnum.ConMgrPropertyConnectionStatus
                GetInfo = GetConnectionStatus(strConnectionID)
            Case ConMGRPropertyEnum.ConMgrPropertyLoginCanceled
                GetInfo = GetLoginCanceled(strConnectionID)
            Case ConMGRPropertyEnum.ConMgrPropertyLastConnectionError
                GetInfo = GetLastConnectionError(strConnectionID)
            Case ConMGRPropertyEnum.ConMgrPropertyLastConnectionErrorDesc
                GetInfo = GetLastConnectionErrorDesc(strConnectionID)
            Case Else
                GetInfo = Nothing
        End Select
    End Function

    ''' <summary>
    ''' False when the collection is Nothing or holds no entries. GetConnectionStatus skips this
    ''' check and relies on the trapped lookup error instead.
    ''' </summary>
    Private Function AreThereAnyObjects() As Boolean
        AreThereAnyObjects = False
        If mcolConnectionManager Is Nothing Then Exit Function
        If mcolConnectionManager.Count = 0 Then
            'there are no objects or the collection has not been instantiated
            Exit Function
        End If
        AreThereAnyObjects = True
    End Function

    ''' <summary>
    ''' Hands back the stored instance itself; ConnectAsInfo is a class, so SetInfo on the returned
    ''' object changes the managed record without UpdateConnectionInfo. The ByRef argument is
    ''' Nothing whenever False is returned.
    ''' </summary>
    Public Function GetConnectionObject(ByRef strConnectionID As String, ByRef ReferenceToConnectionObject As ConnectAsInfo) As Boolean
        On Error Resume Next
        'this can also be modified or used to add more connection objects
        Dim ConnectionObj As ConnectAsInfo = Nothing
        GetConnectionObject = False
        ReferenceToConnectionObject = ConnectionObj
        If Len(Trim$(strConnectionID)) = 0 Then Exit Function
        'see if there's really a collection that is to be manipulated
        If Not AreThereAnyObjects() Then Exit Function
        Err.Clear()
        ConnectionObj = mcolConnectionManager.Item(LCase(strConnectionID))
        If Not (ConnectionObj Is Nothing) Then
            ReferenceToConnectionObject = ConnectionObj
            GetConnectionObject = True
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Public, with no blank-ID or empty-manager check: any ID that is not stored, a blank one
    ''' included, gives Unknown (-1).
    ''' </summary>
    Public Function GetConnectionStatus(ByRef strConnectionID As String) As Object
        On Error Resume Next
        Dim TestConnectionManager As ConnectAsInfo
        GetConnectionStatus = ConMGRConnectionStatusEnum.ConMGRConnectionStatusUnknown
        Err.Clear()
        TestConnectionManager = mcolConnectionManager.Item(LCase(strConnectionID))
        If Err.Number = 0 Then
            GetConnectionStatus = TestConnectionManager.GetInfo(ConMGRPropertyEnum.ConMgrPropertyConnectionStatus)
        End If
        Err.Clear()
    End Function

    Private Function GetLastConnectionError(ByRef strConnectionID As String) As Object
        On Error Resume Next
        Dim TestConnectionManager As ConnectAsInfo
        GetLastConnectionError = 0
        Err.Clear()
        TestConnectionManager = mcolConnectionManager.Item(LCase(strConnectionID))
        If Err.Number = 0 Then
            GetLastConnectionError = TestConnectionManager.GetInfo(ConMGRPropertyEnum.ConMgrPropertyLastConnectionError)
        End If
        Err.Clear()
    End Function

    Private Function GetLastConnectionErrorDesc(ByRef strConnectionID As String) As Object
        On Error Resume Next
        Dim TestConnectionManager As ConnectAsInfo
        GetLastConnectionErrorDesc = Nothing
        Err.Clear()
        TestConnectionManager = mcolConnectionManager.Item(LCase(strConnectionID))
        If Err.Number = 0 Then
            GetLastConnectionErrorDesc = TestConnectionManager.GetInfo(ConMGRPropertyEnum.ConMgrPropertyLastConnectionErrorDesc)
        End If
        Err.Clear()
    End Function
End Class
