Namespace ARKWE
    ''' <summary>
    ''' Settings of a Find run shown in frmFindProgressDialog: the object that searches, the name
    ''' of its search procedure ("SearchGrid"), and how the dialog shows its Cancel button and its
    ''' current-progress label.
    ''' </summary>
    Public Class FindProcessingDialog
        Public Property DataCollectorObject As Object
        Public Property CallBackProcedureName As String = "SearchGrid"
        Public Property CancelButtonEnabled As Boolean = True
        Public Property CurrentProgressLabelVisible As Boolean
    End Class
End Namespace
