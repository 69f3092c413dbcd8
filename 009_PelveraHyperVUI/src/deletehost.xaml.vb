' Removes a report entry from the report tree after the user confirms. The control's Tag holds the
' report name. The handler scans the children of the tree's first top-level item and compares each
' header's label, which is either a TextBlock or a CheckBox. It removes the confirmed item once
' the scan ends.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Hyper_V_Suite_Common

Partial Public Class Deletehost
    Inherits UserControl
    Public Sub New()
        InitializeComponent()
        Me.CLOSE_IMAGE.Width = 10
        Me.CLOSE_IMAGE.Fill = Brushes.Red
        Me.btnClose.Width = 16
        Me.btnClose.Height = 16
    End Sub
    Private Sub btnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim blnRemoveConfirmed As Boolean = False
        Dim objToRemove As TreeViewItem = Nothing
        Dim sblist As StackPanel
        Dim timvi As TreeViewItem
        Dim ReportName As String
        Try
            ' An empty or missing Tag skips the whole search, so nothing is asked or removed.
            ReportName = Me.Tag
            timvi = DirectCast(mGlob.ReportTreeView.Items(0), TreeViewItem)
            If Not String.IsNullOrEmpty(ReportName) Then
                For Each itm In timvi.Items
                    ' Each child's header must be a StackPanel whose second child carries the
                    ' report name; any other shape throws, and the catch below ends the attempt
                    ' silently.
                    sblist = itm.Header
                    If sblist.Children(1).ToString = "System.Windows.Controls.TextBlock" Then
                        Dim stxt As TextBlock = DirectCast(sblist.Children(1), TextBlock)
                        If String.Equals(ReportName, stxt.Text, StringComparison.InvariantCultureIgnoreCase) Then
                            If MessageBox.Show("Do you want to delete '" & ReportName & "' from the list?", mVariables.GStr_MsgCap, MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                                blnRemoveConfirmed = True
                                objToRemove = DirectCast(itm, TreeViewItem)
                            End If
                        End If
                    ElseIf TypeOf sblist.Children(1) Is CheckBox Then
                        Dim scbx As CheckBox = DirectCast(sblist.Children(1), CheckBox)
                        If String.Equals(ReportName, CStr(scbx.Content), StringComparison.InvariantCultureIgnoreCase) Then
                            If MessageBox.Show("Do you want to delete '" & ReportName & "' from the list?", mVariables.GStr_MsgCap, MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                                blnRemoveConfirmed = True
                                objToRemove = DirectCast(itm, TreeViewItem)
                            End If
                        End If
                    End If
                Next
                ' Removal waits until the For Each ends because changing Items during enumeration
                ' would throw; if several matches are confirmed, only the last one is removed.
                If blnRemoveConfirmed Then
                    timvi.Items.Remove(objToRemove)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
