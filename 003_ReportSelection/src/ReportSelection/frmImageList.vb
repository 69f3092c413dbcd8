Namespace ReportSelection
    ''' <summary>
    ''' Never shown: holds the image lists the report forms and trees take their images from
    ''' (img16by16 for tree nodes and toolbar buttons, iml16by16BMP and ImgEvent for the report
    ''' tabs, ImgToolBar for the report banners) and the file dialogs for opening saved event logs.
    ''' The images are blank placeholders under the keys the code uses.
    ''' </summary>
    Public Class frmImageList
        Inherits System.Windows.Forms.Form

        Private components As System.ComponentModel.IContainer
        Public WithEvents img16by16 As System.Windows.Forms.ImageList
        Public WithEvents iml16by16BMP As System.Windows.Forms.ImageList
        Public WithEvents ImgEvent As System.Windows.Forms.ImageList
        Public WithEvents ImgToolBar As System.Windows.Forms.ImageList
        Public WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
        Public WithEvents objDialogCommand As System.Windows.Forms.OpenFileDialog

        ' Tree node and toolbar keys (ImageKey / Tag values in the forms and DomainTreeBuilder).
        Private Shared ReadOnly TreeKeys() As String = {"checked", "checked1", "checkednew", "unchecked", "unchecked1", "uncheckednew", "computer", "computers", "computererror", "computerinfo", "greencomputer", "greencomputersel", "domainerror", "domainnode", "domainnode1", "domains", "domains2", "domains455", "dots", "enumeration", "net", "root", "root1", "root2", "sqlnode", "torch", "Report", "users", "Connect", "appinstalled", "datasrc", "disks", "diskshare", "find", "key", "openfiles", "othershare", "preview", "printshare", "props", "refresh", "repl", "scales", "schedule", "singleuser", "use"}
        ' Banner images of the report forms.
        Private Shared ReadOnly BannerKeys() As String = {"domains", "users", "resources", "services", "policies", "folders", "files"}

        Public Sub New()
            components = New System.ComponentModel.Container
            img16by16 = New System.Windows.Forms.ImageList(components)
            iml16by16BMP = New System.Windows.Forms.ImageList(components)
            ImgEvent = New System.Windows.Forms.ImageList(components)
            ImgToolBar = New System.Windows.Forms.ImageList(components)
            OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
            objDialogCommand = New System.Windows.Forms.OpenFileDialog
            For Each strKey As String In TreeKeys
                img16by16.Images.Add(strKey, New Bitmap(16, 16))
                iml16by16BMP.Images.Add(strKey, New Bitmap(16, 16))
                ImgEvent.Images.Add(strKey, New Bitmap(16, 16))
            Next
            ImgToolBar.ImageSize = New Size(32, 32)
            For Each strKey As String In BannerKeys
                ImgToolBar.Images.Add(strKey, New Bitmap(32, 32))
            Next
            Me.Name = "frmImageList"
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
