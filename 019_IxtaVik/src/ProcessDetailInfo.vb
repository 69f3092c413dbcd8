''' <summary>
''' Holds progress text, cancel-button state and an overall count as plain public fields.
''' </summary>
Public Class ProcessDetailInfo


    Public CurrentProcessInfo As String

    Public OverAllProcessInfo As String
    Public IsCancelButtonEnabled As Boolean
    Public OverAllCount As Long

End Class
