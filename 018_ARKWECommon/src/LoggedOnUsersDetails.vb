''' <summary>
''' Plain record pairing a user name with when that user's session began.
''' </summary>
Public Class LoggedOnUsersDetails
    Public userName As String
    Public sessionStartTime As DateTime
End Class
