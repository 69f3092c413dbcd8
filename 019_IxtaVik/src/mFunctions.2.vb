Imports System.ServiceProcess
Imports System.Management
Imports System.DirectoryServices
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports ARKWECommon
Imports Microsoft.Win32
Imports Microsoft.Win32.SafeHandles
Partial Module mFunctions

#Region " Functions / Sub / Property "

#End Region

#Region " Functions / Sub / Property (Private to Module) "

#End Region

#Region " Public Methods"

#Region " Operating System Query "


#End Region

#End Region

End Module
