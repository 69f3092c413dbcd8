' Lets the user tick VM names to build a selection list shared with the calling form. The caller
' fills Hostlist and lstSelectedVM before showing the form. On load, every Hostlist key is listed
' and those already in lstSelectedVM are pre-ticked. OK appends newly ticked names to
' lstSelectedVM, which the caller reads after the form closes, while Cancel closes without
' touching it.
Imports Hyper_V_Suite_Common

Public Class frmApplyTo
    Public Const MODULE_NAME As String = "CounterSelection-ApplyTo"
    Public Hostlist As New Dictionary(Of String, String)
    Public lstSelectedVM As New List(Of String)

    Private Sub frmApplyTo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        lstVMs.Items.Clear()
        LoadAllVMToListFromTree(Hostlist)
        Dim i As Integer
        If lstSelectedVM.Count > 0 Then
            For i = 0 To lstVMs.Items.Count - 1
                For Each strvmname As String In lstSelectedVM
                    ' Matching ignores case, so a stored "VM1" ticks a listed "vm1".
                    If String.Equals(strvmname, lstVMs.Items(i), StringComparison.InvariantCultureIgnoreCase) Then
                        lstVMs.SetItemChecked(i, True)
                    End If
                Next
            Next
        End If
    End Sub

    Private Sub LoadAllVMToListFromTree(ByVal vmHostList As Dictionary(Of String, String))
        Try
            Dim strvmname As String
            For Each strvmname In vmHostList.Keys.Distinct
                lstVMs.Items.Add(strvmname)
            Next
        Catch ex As Exception
            ' On failure the error is logged, and the list keeps whatever names were added before
            ' it.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadAllVMToListFromTree")
        End Try
    End Sub

    Private Sub AddtoSelectedVMList()
        For i As Integer = 0 To lstVMs.CheckedItems.Count - 1
            ' Contains uses default case-sensitive equality, so a name differing only in case from
            ' a stored entry is added again; unticked names already stored are never removed.
            If Not lstSelectedVM.Contains(lstVMs.CheckedItems(i)) Then
                lstSelectedVM.Add(lstVMs.CheckedItems(i))
            End If

        Next

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        If lstVMs.CheckedItems.Count > 0 Then
            AddtoSelectedVMList()
        End If
        Me.Close()
    End Sub

    Private Sub btnClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearAll.Click
        SetSelected(lstVMs, False)
        ' Guarded because setting index 0 on an empty list would throw.
        If lstVMs.Items.Count > 0 Then
            lstVMs.SelectedIndex = 0
        End If

    End Sub

    Public Sub SetSelected(ByRef ListBox As Object, ByRef blnSelect As Boolean)
        Dim i As Short
        For i = 0 To ListBox.Items.Count - 1
            ListBox.SetItemChecked(i, blnSelect)
        Next
    End Sub

    Private Sub btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click
        SetSelected(lstVMs, True)
        If lstVMs.Items.Count > 0 Then
            lstVMs.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
