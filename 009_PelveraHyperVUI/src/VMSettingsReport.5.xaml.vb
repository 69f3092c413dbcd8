Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class VMSettingsReport
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' WithEvents lets methods bind to these controls' events with Handles clauses. Assigning a
    ''' different control to one of these fields moves those handlers from the old control to the
    ''' new one, so replacing a field's value changes which control raises them.
    ''' </summary>
    Friend WithEvents esz As ToggleButton
    Friend WithEvents eta As Popup
    Friend WithEvents etb As Label
    Friend WithEvents etc As Button
    Friend WithEvents etd As Popup
    Friend WithEvents ete As Grid
    Friend WithEvents qUoYK As Label
    Friend WithEvents LECeE As TextBox
    Friend WithEvents etf As CheckBox
    Friend WithEvents etg As Label
    Friend WithEvents wd031Z As ComboBox
    Friend WithEvents eth As Label
    Friend WithEvents AJgGN As PasswordBox
    Friend WithEvents eti As CheckBox
    Friend WithEvents etj As Label
    Friend WithEvents etk As StackPanel
    Friend WithEvents etl As TextBlock
    Friend WithEvents etm As ProgressBar
    Friend WithEvents si8aU As Button
    Friend WithEvents etn As Button
    Friend WithEvents eto As StackPanel
    Friend WithEvents etp As TreeView
    Friend WithEvents etq As TreeViewItem
    Friend WithEvents etr As Button
    Friend WithEvents WJ79B As System.Windows.Controls.Image
    Friend WithEvents ets As Popup
    Friend WithEvents ett As TextBlock
    Friend WithEvents etu As TextBox
    Friend WithEvents etv As PasswordBox
    Friend WithEvents gtK7A As Label
    Friend WithEvents KvbJf As Button
    Friend WithEvents etw As Button
    Friend WithEvents etx As StackPanel
    Friend WithEvents ety As TextBlock
    Friend WithEvents etz As ProgressBar
    Friend WithEvents eua As Button
    Friend WithEvents lFSN5Z As Button
    Friend WithEvents eub As TreeView
    Friend WithEvents v1X3W As TreeViewItem
    Friend WithEvents mobP2Z As Button
    Friend WithEvents euc As TabControl
    Friend WithEvents Qc40p As TabItem
    Friend WithEvents y4hmnZ As Button
    Friend WithEvents eud As Button
    Friend WithEvents KDisd As Button
    Friend WithEvents eue As ListView
    Friend WithEvents yp7M4Z As GridView
    Friend WithEvents euf As ListView
    Friend WithEvents SNTbH As GridView

#Region "Classes"
    ''' <summary>
    ''' Pairs an image with a display name. Both properties are Nothing until set, so readers must
    ''' allow for either being unset.
    ''' </summary>
    Class MyTreeItem
        Public Property Img As System.Windows.Controls.Image
        Public Property Name As String
    End Class
#End Region

End Class
