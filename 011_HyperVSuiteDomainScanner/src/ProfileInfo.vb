' Holds a scan profile's name, type and dirty flag as plain read/write properties that do no
' validation, and exposes the class to COM under a fixed ProgID.
Imports System.Runtime.InteropServices

''' <summary>
''' ProgId sets the name COM clients use to create this class once it is registered.
''' </summary>
<ProgId("ProfileInfo_NET.ProfileInfo")> _
Public Class ProfileInfo

    Dim _ProfileName As String
    Dim _ProfileType As ScanProfile.ScanProfileTypeEnum
    Dim _ScanID As Integer
    Dim _IsDirty As Boolean

#Region "Class Interface"
    Public Property ProfileName() As String
        Get
            Return _ProfileName
        End Get
        Set(ByVal value As String)
            _ProfileName = value
        End Set
    End Property
    Public Property ProfileType() As ScanProfile.ScanProfileTypeEnum
        Get
            Return _ProfileType
        End Get
        Set(ByVal value As ScanProfile.ScanProfileTypeEnum)
            _ProfileType = value
        End Set
    End Property
    
    ''' <summary>
    ''' Only callers change this flag, because the ProfileName and ProfileType setters leave it as
    ''' it is.
    ''' </summary>
    Public Property IsDirty() As Boolean
        Get
            Return _IsDirty
        End Get
        Set(ByVal value As Boolean)
            _IsDirty = value
        End Set
    End Property


#End Region


End Class
