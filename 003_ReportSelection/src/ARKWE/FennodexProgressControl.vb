Namespace ARKWE
    ''' <summary>
    ''' A small progress window shown while a report grid is filled row by row: Initialize shows
    ''' it, Maximum is the row count, each Increment moves it on one row, and it closes itself when
    ''' the last row is reached.
    ''' </summary>
    Public Class FennodexProgressControl
        Private _window As Form
        Private _bar As ProgressBar

        Public Sub Initialize()
            _bar = New ProgressBar With {.Dock = DockStyle.Fill, .Minimum = 0}
            _window = New Form With {.Text = "Loading report...", .ClientSize = New Size(320, 24), .FormBorderStyle = FormBorderStyle.FixedToolWindow, .StartPosition = FormStartPosition.CenterScreen, .ShowInTaskbar = False, .ControlBox = False}
            _window.Controls.Add(_bar)
            _window.Show()
        End Sub

        Public Property Maximum As Integer
            Get
                Return If(_bar Is Nothing, 0, _bar.Maximum)
            End Get
            Set(ByVal value As Integer)
                If _bar IsNot Nothing Then _bar.Maximum = value
            End Set
        End Property

        Public Sub Increment()
            If _bar Is Nothing Then Exit Sub
            If _bar.Value < _bar.Maximum Then _bar.Value += 1
            If _bar.Value >= _bar.Maximum Then
                _window.Close()
                _window = Nothing : _bar = Nothing
            Else
                _window.Refresh()
            End If
        End Sub
    End Class
End Namespace
