Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The suite's report printer (ProgId ARKPreview_MSH.IobjARKPrinter_MSH): up to three title lines
''' (Title1 the product, Title2 the report, Title3 the date), a separator line, then the source
''' grid as a table, its first row (the column headers) and first column shaded when asked, over
''' as many pages as it needs, printed to the named printer (the default printer when none is
''' named). The source grid is a DataGridView, or a flex grid (Rows, Cols, TextMatrix) whose row 0
''' holds the headers. An evaluation copy prints EvalMsg at the foot of each page.
''' </summary>
<ComVisible(True)>
<ProgId("ARKPreview_MSH.IobjARKPrinter_MSH")>
Public Class IobjARKPrinter_MSH
    Public Property ProductName As String = ""
    Public Property EvalMsg As String = ""
    Public Property Evalversion As Boolean
    Public Property FixedColShade As Boolean
    Public Property FixedRowShade As Boolean
    Public Property TitleSeprator As Boolean
    Public Property SourceGrid As Object
    ''' <summary>The installed printer to print to; empty for the default printer.</summary>
    Public Property PrinterName As String = ""

    ''' <summary>Alignment of a title line: 0 left, 1 right, 2 centred.</summary>
    Private Class TitleLine
        Public Text As String
        Public Alignment As Integer
        Public Font As Font
    End Class

    Private ReadOnly mTitles(2) As TitleLine
    Private mCells As List(Of String())
    Private mNextRow As Integer
    Private mPage As Integer

    Public Sub Title1(ByVal Text As String, Optional ByVal Alignment As Object = 2, Optional ByVal FontName As Object = "Arial", Optional ByVal FontSize As Object = 14)
        SetTitle(0, Text, Alignment, FontName, FontSize, FontStyle.Bold)
    End Sub

    Public Sub Title2(ByVal Text As String, Optional ByVal Alignment As Object = 2, Optional ByVal FontName As Object = "Arial", Optional ByVal FontSize As Object = 10)
        SetTitle(1, Text, Alignment, FontName, FontSize, FontStyle.Bold)
    End Sub

    Public Sub Title3(ByVal Text As String, Optional ByVal Alignment As Object = 2, Optional ByVal FontName As Object = "Arial", Optional ByVal FontSize As Object = 10)
        SetTitle(2, Text, Alignment, FontName, FontSize, FontStyle.Regular)
    End Sub

    ''' <summary>An argument left out of a late-bound call arrives as Missing: the default then applies.</summary>
    Private Sub SetTitle(ByVal index As Integer, ByVal text As String, ByVal alignment As Object, ByVal fontName As Object, ByVal fontSize As Object, ByVal style As FontStyle)
        Dim name As String = If(TypeOf fontName Is String AndAlso CStr(fontName) <> "", CStr(fontName), "Arial")
        Dim size As Single = If(IsNumeric(fontSize), CSng(fontSize), 10)
        mTitles(index) = New TitleLine With {.Text = text, .Alignment = If(IsNumeric(alignment), CInt(alignment), 2), .Font = New Font(name, If(size > 0, size, 10), style)}
    End Sub

    ''' <summary>Prints the titles and the grid. Errors (no such printer, none installed) are raised.</summary>
    Public Sub PrintReport()
        mCells = ReadGrid(SourceGrid)
        mNextRow = 1
        mPage = 0
        Using document As New PrintDocument()
            If Not String.IsNullOrEmpty(PrinterName) Then
                If Not PrinterSettings.InstalledPrinters.Cast(Of String)().Contains(PrinterName) Then Throw New ArgumentException("The printer '" & PrinterName & "' is not installed.")
                document.PrinterSettings.PrinterName = PrinterName
            End If
            If Not document.PrinterSettings.IsValid Then Throw New InvalidPrinterException(document.PrinterSettings)
            document.DocumentName = If(mTitles(1) IsNot Nothing, mTitles(1).Text, ProductName)
            AddHandler document.PrintPage, AddressOf PrintPage
            document.Print()
        End Using
    End Sub

    ''' <summary>The grid's text, row 0 the headers.</summary>
    Private Shared Function ReadGrid(ByVal grid As Object) As List(Of String())
        Dim rows As New List(Of String())
        Dim view As DataGridView = TryCast(grid, DataGridView)
        If view IsNot Nothing Then
            rows.Add(view.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText).ToArray())
            For Each row As DataGridViewRow In view.Rows
                If Not row.IsNewRow Then rows.Add(row.Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.FormattedValue)).ToArray())
            Next
        ElseIf grid IsNot Nothing Then
            For r As Integer = 0 To CInt(grid.Rows) - 1
                Dim cells(CInt(grid.Cols) - 1) As String
                For c As Integer = 0 To cells.Length - 1
                    cells(c) = Convert.ToString(grid.TextMatrix(r, c))
                Next
                rows.Add(cells)
            Next
        End If
        If rows.Count = 0 Then rows.Add(New String() {})
        Return rows
    End Function

    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim g As Graphics = e.Graphics
        Dim area As Rectangle = e.MarginBounds
        Dim y As Single = area.Top
        mPage += 1
        For Each title As TitleLine In mTitles
            If title Is Nothing OrElse String.IsNullOrEmpty(title.Text) Then Continue For
            Dim width As Single = g.MeasureString(title.Text, title.Font).Width
            Dim x As Single = If(title.Alignment = 0, area.Left, If(title.Alignment = 1, area.Right - width, area.Left + (area.Width - width) / 2))
            g.DrawString(title.Text, title.Font, Brushes.Black, x, y)
            y += title.Font.GetHeight(g)
        Next
        If TitleSeprator Then
            y += 4
            g.DrawLine(Pens.Black, area.Left, y, area.Right, y)
            y += 6
        End If

        Using font As New Font("Arial", 8), bold As New Font("Arial", 8, FontStyle.Bold)
            Dim widths As Single() = ColumnWidths(g, font, bold, area.Width)
            Dim rowHeight As Single = bold.GetHeight(g) + 4
            y = PrintRow(g, mCells(0), widths, area.Left, y, rowHeight, bold, FixedRowShade, False)
            Dim bottom As Single = area.Bottom - If(Evalversion, 2 * rowHeight, rowHeight)
            Do While mNextRow < mCells.Count AndAlso y + rowHeight <= bottom
                y = PrintRow(g, mCells(mNextRow), widths, area.Left, y, rowHeight, font, False, FixedColShade)
                mNextRow += 1
            Loop
            Dim footer As String = "Page " & mPage
            g.DrawString(footer, font, Brushes.Black, area.Right - g.MeasureString(footer, font).Width, area.Bottom - rowHeight)
            If Evalversion AndAlso Not String.IsNullOrEmpty(EvalMsg) Then g.DrawString(EvalMsg, bold, Brushes.Black, area.Left, area.Bottom - 2 * rowHeight)
        End Using
        e.HasMorePages = mNextRow < mCells.Count
    End Sub

    ''' <summary>Each column as wide as its widest text, narrowed in proportion when the table is wider than the page.</summary>
    Private Function ColumnWidths(ByVal g As Graphics, ByVal font As Font, ByVal bold As Font, ByVal pageWidth As Single) As Single()
        Dim count As Integer = mCells.Max(Function(r) r.Length)
        Dim widths(count - 1) As Single
        For r As Integer = 0 To mCells.Count - 1
            For c As Integer = 0 To mCells(r).Length - 1
                widths(c) = Math.Max(widths(c), g.MeasureString(mCells(r)(c), If(r = 0, bold, font)).Width + 6)
            Next
        Next
        Dim total As Single = widths.Sum()
        If total > pageWidth Then
            For c As Integer = 0 To count - 1
                widths(c) = widths(c) * pageWidth / total
            Next
        End If
        Return widths
    End Function

    Private Shared Function PrintRow(ByVal g As Graphics, ByVal cells As String(), ByVal widths As Single(), ByVal left As Single, ByVal y As Single, ByVal height As Single, ByVal font As Font, ByVal shadeRow As Boolean, ByVal shadeFirstColumn As Boolean) As Single
        Dim x As Single = left
        For c As Integer = 0 To widths.Length - 1
            Dim cell As New RectangleF(x, y, widths(c), height)
            If shadeRow OrElse (shadeFirstColumn AndAlso c = 0) Then g.FillRectangle(Brushes.LightGray, cell)
            g.DrawRectangle(Pens.Gray, cell.X, cell.Y, cell.Width, cell.Height)
            If c < cells.Length Then g.DrawString(cells(c), font, Brushes.Black, New RectangleF(cell.X + 3, cell.Y + 2, cell.Width - 6, cell.Height - 2))
            x += widths(c)
        Next
        Return y + height
    End Function
End Class
