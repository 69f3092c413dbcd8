' Declares a contract through which callers ask an implementer to close a given WPF tab.
Imports System.Windows

Public Interface IActions

    Sub CloseTab(ByVal tabItem As System.Windows.Controls.TabItem)
End Interface
