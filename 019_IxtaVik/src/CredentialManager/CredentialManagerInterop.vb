' Declares the interop types for the Windows credential prompt. CredUIReturnCodes names the Win32
' result codes. CREDUI_FLAGS is a combinable set of options that tune the prompt. CREDUI_INFO
' carries the parent window, message, caption and banner that the prompt shows.
#Region " Imports "

Imports System.Runtime.InteropServices

#End Region

Namespace CredentialManager

    Public Enum CredUIReturnCodes As Integer
        NO_ERROR = 0
        ERROR_CANCELLED = 1223
        ERROR_NO_SUCH_LOGON_SESSION = 1312
        ERROR_NOT_FOUND = 1168
        ERROR_INVALID_ACCOUNT_NAME = 1315
        ERROR_INSUFFICIENT_BUFFER = 122
        ERROR_INVALID_PARAMETER = 87
        ERROR_INVALID_FLAGS = 1004
    End Enum

    ''' <summary>
    ''' Flags lets members combine with Or; for example, GENERIC_CREDENTIALS Or DO_NOT_PERSIST is
    ''' &amp;H40002.
    ''' </summary>
    <Flags>
    Public Enum CREDUI_FLAGS As Integer
        INCORRECT_PASSWORD = &H1
        DO_NOT_PERSIST = &H2
        REQUEST_ADMINISTRATOR = &H4
        EXCLUDE_CERTIFICATES = &H8
        REQUIRE_CERTIFICATE = &H10
        SHOW_SAVE_CHECK_BOX = &H40
        ALWAYS_SHOW_UI = &H80
        REQUIRE_SMARTCARD = &H100
        PASSWORD_ONLY_OK = &H200
        VALIDATE_USERNAME = &H400
        COMPLETE_USERNAME = &H800
        PERSIST = &H1000
        SERVER_CREDENTIAL = &H4000
        EXPECT_CONFIRMATION = &H20000
        GENERIC_CREDENTIALS = &H40000
        USERNAME_TARGET_CREDENTIALS = &H80000
        KEEP_USERNAME = &H100000
    End Enum

    Public Structure CREDUI_INFO
        ''' <summary>
        ''' Set this to Marshal.SizeOf of the structure before the record is handed to a credential
        ''' UI call.
        ''' </summary>
        Public cbSize As Integer
        Public hwndParent As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public pszMessageText As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pszCaptionText As String
        Public hbmBanner As IntPtr
    End Structure

End Namespace
