Partial Public Class PgHostSelection
    Inherits System.Windows.Controls.Page

#Region "Controls"
    ''' <summary>
    ''' Every field here is declared WithEvents, so any Handles clause naming it is attached when
    ''' the field is assigned. Reassigning a field detaches the handlers from the old control and
    ''' attaches them to the new one, and setting it to Nothing detaches them. Renaming a field
    ''' breaks every Handles clause that names it. Friend makes these fields visible anywhere in the
    ''' assembly, not just in this page.
    ''' </summary>
    Friend WithEvents dzk As System.Windows.Controls.CheckBox
    Friend WithEvents dzl As System.Windows.Controls.Label
    Friend WithEvents dzm As System.Windows.Controls.ComboBox
    Friend WithEvents b8CEZZ As System.Windows.Controls.Label
    ''' <summary>
    ''' PasswordBox.Password is not a dependency property, so it cannot be data-bound. Its value can
    ''' only be read through a reference to the control, such as this field.
    ''' </summary>
    Friend WithEvents dzn As System.Windows.Controls.PasswordBox
    Friend WithEvents UI2uB As System.Windows.Controls.CheckBox
    Friend WithEvents dzo As System.Windows.Controls.Label
    Friend WithEvents dzp As System.Windows.Controls.AccessText
    Friend WithEvents dzq As System.Windows.Controls.Button
    Friend WithEvents dzr As System.Windows.Controls.Button
    Friend WithEvents dzs As System.Windows.Controls.StackPanel
    Friend WithEvents Y8HiVZ As System.Windows.Controls.TextBlock
    Friend WithEvents dzt As System.Windows.Controls.ProgressBar
    Friend WithEvents N5zvKZ As System.Windows.Controls.TabItem
    Friend WithEvents dzu As System.Windows.Controls.Grid
    Friend WithEvents dzv As System.Windows.Controls.RadioButton
    Friend WithEvents vB4RmZ As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents dzw As System.Windows.Controls.Primitives.Popup
    Friend WithEvents hCpc3 As System.Windows.Controls.Label
    Friend WithEvents dzx As System.Windows.Controls.RadioButton
    Friend WithEvents dzy As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents dzz As System.Windows.Controls.Primitives.Popup
    Friend WithEvents eaa As System.Windows.Controls.Label
    Friend WithEvents eab As System.Windows.Controls.Button
    Friend WithEvents eac As System.Windows.Controls.Primitives.Popup
    Friend WithEvents ead As System.Windows.Controls.Grid
    Friend WithEvents qUoYK As System.Windows.Controls.Label
    Friend WithEvents LECeE As System.Windows.Controls.TextBox
    Friend WithEvents eae As System.Windows.Controls.CheckBox
    Friend WithEvents eaf As System.Windows.Controls.Label
    Friend WithEvents wd031Z As System.Windows.Controls.ComboBox
    Friend WithEvents eag As System.Windows.Controls.Label
    ''' <summary>
    ''' Like the other password boxes, this value cannot be reached through a binding, only through
    ''' the control reference.
    ''' </summary>
    Friend WithEvents AJgGN As System.Windows.Controls.PasswordBox
    Friend WithEvents eah As System.Windows.Controls.CheckBox
    Friend WithEvents eai As System.Windows.Controls.Label
    Friend WithEvents eaj As System.Windows.Controls.StackPanel
    Friend WithEvents eak As System.Windows.Controls.TextBlock
    Friend WithEvents eal As System.Windows.Controls.ProgressBar
    Friend WithEvents si8aU As System.Windows.Controls.Button
    Friend WithEvents eam As System.Windows.Controls.Button
    Friend WithEvents ean As System.Windows.Controls.StackPanel
    Friend WithEvents eao As System.Windows.Controls.TreeView
    Friend WithEvents eap As System.Windows.Controls.TreeViewItem
    Friend WithEvents eaq As System.Windows.Controls.Button
    Friend WithEvents WJ79B As System.Windows.Controls.Image
    Friend WithEvents ear As System.Windows.Controls.Primitives.Popup
    Friend WithEvents pJw9i As System.Windows.Controls.Label
    Friend WithEvents eas As System.Windows.Controls.TextBlock
    Friend WithEvents eat As System.Windows.Controls.TextBox
    Friend WithEvents eau As System.Windows.Controls.PasswordBox
    Friend WithEvents gtK7A As System.Windows.Controls.Label
    Friend WithEvents KvbJf As System.Windows.Controls.Button
    Friend WithEvents eav As System.Windows.Controls.Button
    Friend WithEvents eaw As System.Windows.Controls.StackPanel
    Friend WithEvents eax As System.Windows.Controls.TextBlock
    Friend WithEvents eay As System.Windows.Controls.ProgressBar
    Friend WithEvents eaz As System.Windows.Controls.Label
    Friend WithEvents eba As System.Windows.Controls.AccessText
    Friend WithEvents lFSN5Z As System.Windows.Controls.Button
    Friend WithEvents ebb As System.Windows.Controls.Button
    Friend WithEvents njcbd As System.Windows.Controls.Label
    Friend WithEvents IjVe1 As System.Windows.Controls.ComboBox
    Friend WithEvents ebc As System.Windows.Controls.GroupBox
    Friend WithEvents ebd As System.Windows.Controls.TreeView
    Friend WithEvents ebe As System.Windows.Controls.Button
    Friend WithEvents ebf As System.Windows.Controls.Button
    Friend WithEvents ebg As System.Windows.Controls.StackPanel
    Friend WithEvents ebh As System.Windows.Controls.TextBox
    Friend WithEvents ztHQ9 As System.Windows.Controls.ListView
    Friend WithEvents qgA9A As System.Windows.Controls.GridView
    Friend WithEvents ebi As System.Windows.Controls.Button
#End Region

End Class
