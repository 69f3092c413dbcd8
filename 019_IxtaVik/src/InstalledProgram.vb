Imports Microsoft.Win32

''' <summary>
''' One entry of the programs installed on a computer, as read from the registry's uninstall
''' keys. Two entries are equal when their display names are equal.
''' </summary>
Public Class InstalledProgram

    Private Const UNINSTALL_KEY As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
    Private Const UNINSTALL_KEY_WOW64 As String = "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"
    Private Const INSTALLER_PRODUCTS_KEY As String = "SOFTWARE\Classes\Installer\Products"

    Public Property DisplayName As String
    Public Property ParentDisplayName As String
    Public Property IsUpdate As Boolean
    Public Property Version As String

    Public Sub New(ByVal strDisplayName As String)
        Me.New(strDisplayName, String.Empty, False, String.Empty)
    End Sub

    Public Sub New(ByVal strDisplayName As String, ByVal strParentDisplayName As String, ByVal blnIsUpdate As Boolean, ByVal strVersion As String)
        DisplayName = strDisplayName
        ParentDisplayName = strParentDisplayName
        IsUpdate = blnIsUpdate
        Version = strVersion
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As InstalledProgram = TryCast(obj, InstalledProgram)
        Return other IsNot Nothing AndAlso String.Equals(DisplayName, other.DisplayName)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(DisplayName, String.Empty).GetHashCode()
    End Function

    ''' <summary>
    ''' Lists the programs under both uninstall keys (64- and 32-bit) of the given
    ''' HKEY_LOCAL_MACHINE; updates are listed only when blnIncludeUpdates is set.
    ''' </summary>
    Public Shared Function InternalGetInstalledPrograms(ByVal blnIncludeUpdates As Boolean, ByVal regLocalMachine As RegistryKey) As List(Of InstalledProgram)
        Dim lstPrograms As New List(Of InstalledProgram)
        Dim regProductsKey As RegistryKey = regLocalMachine.OpenSubKey(INSTALLER_PRODUCTS_KEY)
        lstPrograms = InventoryReports.GetInstalledProgramsFromKey(regLocalMachine.OpenSubKey(UNINSTALL_KEY), regProductsKey, lstPrograms, blnIncludeUpdates)
        lstPrograms = InventoryReports.GetInstalledProgramsFromKey(regLocalMachine.OpenSubKey(UNINSTALL_KEY_WOW64), regProductsKey, lstPrograms, blnIncludeUpdates)
        If regProductsKey IsNot Nothing Then regProductsKey.Close()
        Return lstPrograms
    End Function

End Class
