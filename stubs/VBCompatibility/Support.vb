' Stand-in for Microsoft.VisualBasic.Compatibility (VB6 helpers), which Mono does not ship: the
' list item data helpers and the twip/pixel conversions that the AD reporter (003) calls.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>
    ''' A list or combo box item that carries a VB6 ItemData number beside its text.
    ''' </summary>
    Public Class ListBoxItem
        Public ItemString As String
        Public ItemData As Integer

        Public Sub New(ByVal ItemString As String, ByVal ItemData As Integer)
            Me.ItemString = ItemString
            Me.ItemData = ItemData
        End Sub

        Public Overrides Function ToString() As String
            Return ItemString
        End Function
    End Class

    Public Module Support

        Private Function ItemsOf(ByVal ctl As Control) As IList
            If TypeOf ctl Is ListBox Then Return DirectCast(ctl, ListBox).Items
            If TypeOf ctl Is ComboBox Then Return DirectCast(ctl, ComboBox).Items
            Throw New ArgumentException("Not a list or combo box.", "ctl")
        End Function

        ''' <summary>The text of item Index (VB6 List(Index)); "" for -1, no item selected, as in VB6.</summary>
        Public Function GetItemString(ByVal ctl As Control, ByVal Index As Integer) As String
            If Index = -1 Then Return ""
            Dim item As Object = ItemsOf(ctl)(Index)
            If TypeOf item Is ListBoxItem Then Return DirectCast(item, ListBoxItem).ItemString
            Return If(item Is Nothing, "", item.ToString())
        End Function

        ''' <summary>The ItemData number of item Index; 0 for an item added without one.</summary>
        Public Function GetItemData(ByVal ctl As Control, ByVal Index As Integer) As Integer
            Dim item As Object = ItemsOf(ctl)(Index)
            If TypeOf item Is ListBoxItem Then Return DirectCast(item, ListBoxItem).ItemData
            Return 0
        End Function

        ''' <summary>Sets the ItemData number of item Index, keeping its text.</summary>
        Public Sub SetItemData(ByVal ctl As Control, ByVal Index As Integer, ByVal ItemData As Integer)
            Dim items As IList = ItemsOf(ctl)
            Dim item As Object = items(Index)
            If TypeOf item Is ListBoxItem Then
                DirectCast(item, ListBoxItem).ItemData = ItemData
            Else
                items(Index) = New ListBoxItem(If(item Is Nothing, "", item.ToString()), ItemData)
            End If
        End Sub

        ' A twip is 1/1440 inch; the screen's dots per inch give the pixel size.
        Private Function TwipsPerPixel(ByVal horizontal As Boolean) As Double
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Return 1440.0 / If(horizontal, g.DpiX, g.DpiY)
            End Using
        End Function

        Public Function PixelsToTwipsX(ByVal X As Double) As Double
            Return X * TwipsPerPixel(True)
        End Function

        Public Function PixelsToTwipsY(ByVal Y As Double) As Double
            Return Y * TwipsPerPixel(False)
        End Function

        Public Function TwipsToPixelsX(ByVal X As Double) As Double
            Return X / TwipsPerPixel(True)
        End Function

        Public Function TwipsToPixelsY(ByVal Y As Double) As Double
            Return Y / TwipsPerPixel(False)
        End Function

        ''' <summary>A copy of the font with underlining set or cleared.</summary>
        Public Function FontChangeUnderline(ByVal CurrentFont As Font, ByVal Underline As Boolean) As Font
            Dim style As FontStyle = If(Underline, CurrentFont.Style Or FontStyle.Underline, CurrentFont.Style And Not FontStyle.Underline)
            Return New Font(CurrentFont, style)
        End Function
    End Module
End Namespace
