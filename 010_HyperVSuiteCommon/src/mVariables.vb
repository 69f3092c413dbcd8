''' <summary>
''' Globals the Hyper-V windows share: which kind of resource (domain, host or VM) the current
''' selection is, the message caption, and the domains chosen for an evaluation.
''' </summary>
Public Module mVariables
    Public Const GStr_MsgCap As String = MsgboxCaption
    Public Const gstrMsgCap As String = MsgboxCaption
    Public Const ProductMsgCaption As String = MsgboxCaption
    Public IS_RESOURCE_DOMAIN As Boolean
    Public IS_RESOURCE_HOST As Boolean
    Public IS_RESOURCE_VM As Boolean
    ''' <summary>The connection manager the UI makes at start (frmSplash) and hands to the collectors.</summary>
    Public gobjConnectionMGR As Object


    ''' <summary>The evaluation domain list of 018's mGlob, one list for both products.</summary>
    Public Property gvarAppEvaluationDomainList As Object
        Get
            Return ARKWECommon.mGlob.gvarAppEvaluationDomainList
        End Get
        Set(ByVal value As Object)
            ARKWECommon.mGlob.gvarAppEvaluationDomainList = value
        End Set
    End Property
End Module
