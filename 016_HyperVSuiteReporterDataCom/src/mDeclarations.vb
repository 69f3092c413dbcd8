''' <summary>
''' Declarations the collectors share (they reach them as modGlobal, mGeneral, ...).
''' </summary>
Module mDeclarations
    ''' <summary>
    ''' The application folder last given to a collector through AppPath.
    ''' </summary>
    Public gstrAppPath As String

    ''' <summary>
    ''' Nonzero when input can be waiting for the calling thread, that is when the thread runs a
    ''' message loop; the collectors then let it be handled (DoEvents). A worker thread has no
    ''' input queue.
    ''' </summary>
    Public Function GetInputState() As Integer
        Return If(System.Windows.Forms.Application.MessageLoop, 1, 0)
    End Function

    Public Enum ConMGRConnectionStatus
        ConMGRConnectionStatusUnknown = -1
        ConMGRConnectionStatusNotConnected = 0
        ConMGRConnectionStatusConnected = 1
        ConMGRConnectionStatusCancelled = 2
    End Enum
End Module
