' Stand-in for the maker's Ralvaria.Controls.Printing.DataGridViewPrint library: prints a
' DataGridView through a PrintDocument (header block, column headers, rows paged over, footer block
' with page number and count), and the EPPlus unit conversions of its Tools.ExcelHelper.
Namespace Ralvaria.Controls.Printing.DataGridViewPrint

    ''' <summary>Codes handed to PrintBlock.Draw.</summary>
    Public Enum CodeEnum
        PageNo
        Pages
    End Enum

    ''' <summary>Page measures handed to PrintBlock.GetSize, in the page's units (1/100 inch).</summary>
    Public Class DocumentMetrics
        Public PrintAbleWidth As Integer
    End Class

    ''' <summary>
    ''' A block drawn on each page (header, title or footer). The provider sets Rectangle (full
    ''' printable width, the height GetSize returns) before it calls Draw.
    ''' </summary>
    Public MustInherit Class PrintBlock
        Public Property Rectangle As RectangleF
        Public MustOverride Sub Draw(ByVal g As Graphics, ByVal codes As Dictionary(Of CodeEnum, String))
        Public MustOverride Function GetSize(ByVal g As Graphics, ByVal metrics As DocumentMetrics) As SizeF
    End Class

    ''' <summary>
    ''' A DataGridView that can be printed without being shown (the caller gives it a
    ''' BindingContext, so that setting DataSource fills its rows).
    ''' </summary>
    Public Class PrintableDataGridView
        Inherits DataGridView
        Public Sub New()
            MyBase.New()
            Me.AllowUserToAddRows = False
        End Sub
    End Class

    ''' <summary>
    ''' Hooks a PrintDocument to a grid. The layout is worked out on the first page of each print:
    ''' column widths from the header and cell texts (capped at iMaxColumnWidth), row heights from
    ''' the wrapped texts (capped at iMaxRowHeight); a cap of 0 or less means none. With
    ''' bFitColumnsToPage the widest columns are narrowed to fit the printable width; otherwise columns that
    ''' do not fit go to further "levels" (column groups), printed level by level (all rows of the
    ''' first group, then the next) or, when bPrintLevelByLevel is False, across (all groups of the
    ''' first rows, then the next rows). The title block is drawn on the first page only.
    ''' </summary>
    Public Class PrintingDataGridViewProvider
        Private Const PAD As Single = 3

        Private Class PageInfo
            Public iFirstRow As Integer
            Public iRowCount As Integer
            Public iLevel As Integer
        End Class

        Private m_Doc As PrintDocument
        Private m_Grid As DataGridView
        Private m_bLevelByLevel As Boolean
        Private m_bCenter As Boolean
        Private m_bFit As Boolean
        Private m_iMaxColWidth As Integer
        Private m_iMaxRowHeight As Integer
        Private m_Title As PrintBlock
        Private m_Header As PrintBlock
        Private m_Footer As PrintBlock

        ' Layout, built on the first page.
        Private m_lCols As List(Of DataGridViewColumn)
        Private m_lRows As List(Of DataGridViewRow)
        Private m_aColWidth() As Single
        Private m_aRowHeight() As Single
        Private m_sngColHeaderHeight As Single
        Private m_lLevels As List(Of List(Of Integer))
        Private m_lPages As List(Of PageInfo) = Nothing
        Private m_iPage As Integer = 0
        Private m_Font As Font
        Private m_HeaderFont As Font

        Public ReadOnly Property PrintDocument As PrintDocument
            Get
                Return m_Doc
            End Get
        End Property

        Public Shared Function Create(ByVal pdoc As PrintDocument, ByVal dgv As DataGridView, ByVal bPrintLevelByLevel As Boolean, ByVal bCenterOnPage As Boolean, ByVal bFitColumnsToPage As Boolean, ByVal iMaxColumnWidth As Integer, ByVal iMaxRowHeight As Integer, ByVal titleBlock As PrintBlock, ByVal headerBlock As PrintBlock, ByVal footerBlock As PrintBlock) As PrintingDataGridViewProvider
            If pdoc Is Nothing Then Throw New ArgumentNullException("pdoc")
            If dgv Is Nothing Then Throw New ArgumentNullException("dgv")
            Dim p As New PrintingDataGridViewProvider
            p.m_Doc = pdoc
            p.m_Grid = dgv
            p.m_bLevelByLevel = bPrintLevelByLevel
            p.m_bCenter = bCenterOnPage
            p.m_bFit = bFitColumnsToPage
            p.m_iMaxColWidth = iMaxColumnWidth
            p.m_iMaxRowHeight = iMaxRowHeight
            p.m_Title = titleBlock
            p.m_Header = headerBlock
            p.m_Footer = footerBlock
            AddHandler pdoc.BeginPrint, AddressOf p.OnBeginPrint
            AddHandler pdoc.PrintPage, AddressOf p.OnPrintPage
            Return p
        End Function

        Private Sub OnBeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs)
            m_lPages = Nothing
            m_iPage = 0
        End Sub

        Private Sub OnPrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
            ' Mono clips a DrawString layout rectangle without the page scale (the text vanishes) unless
            ' the page unit is the printer's own, points: draw in points scaled back to 1/100 inch.
            e.Graphics.PageUnit = GraphicsUnit.Point
            e.Graphics.ScaleTransform(0.72F, 0.72F)
            If m_lPages Is Nothing Then
                BuildLayout(e.Graphics, e.MarginBounds)
            End If
            DrawPage(e.Graphics, e.MarginBounds, m_iPage)
            m_iPage += 1
            e.HasMorePages = m_iPage < m_lPages.Count
            If Not e.HasMorePages Then
                m_lPages = Nothing
                m_iPage = 0
            End If
        End Sub

        Private Function CellValue(ByVal cell As DataGridViewCell) As Object
            Dim o As Object = Nothing
            Try
                o = cell.FormattedValue
            Catch
                o = cell.Value
            End Try
            If o Is Nothing OrElse IsDBNull(o) Then Return ""
            Return o
        End Function

        Private Shared Function ImageSize(ByVal img As Image) As SizeF
            ' Pixels to 1/100 inch.
            Dim dpiX As Single = If(img.HorizontalResolution > 0, img.HorizontalResolution, 96)
            Dim dpiY As Single = If(img.VerticalResolution > 0, img.VerticalResolution, 96)
            Return New SizeF(img.Width * 100.0F / dpiX, img.Height * 100.0F / dpiY)
        End Function

        Private Function BlockHeight(ByVal blk As PrintBlock, ByVal g As Graphics, ByVal metrics As DocumentMetrics) As Single
            If blk Is Nothing Then Return 0
            Return blk.GetSize(g, metrics).Height
        End Function

        Private Sub BuildLayout(ByVal g As Graphics, ByVal mb As Rectangle)
            m_Font = If(m_Grid.DefaultCellStyle.Font, m_Grid.Font)
            m_HeaderFont = New Font(If(m_Grid.ColumnHeadersDefaultCellStyle.Font, m_Grid.Font), FontStyle.Bold)
            Dim metrics As New DocumentMetrics With {.PrintAbleWidth = mb.Width}

            m_lCols = m_Grid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList
            m_lRows = m_Grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Visible AndAlso Not r.IsNewRow).ToList

            ' Column widths
            ReDim m_aColWidth(Math.Max(m_lCols.Count - 1, -1))
            For c As Integer = 0 To m_lCols.Count - 1
                Dim w As Single = g.MeasureString(m_lCols(c).HeaderText, m_HeaderFont).Width
                For Each r As DataGridViewRow In m_lRows
                    Dim o As Object = CellValue(r.Cells(m_lCols(c).Index))
                    Dim wc As Single
                    If TypeOf o Is Image Then
                        wc = ImageSize(DirectCast(o, Image)).Width
                    Else
                        wc = g.MeasureString(o.ToString, m_Font).Width
                    End If
                    If wc > w Then w = wc
                Next
                w += 2 * PAD
                If m_iMaxColWidth > 0 AndAlso w > m_iMaxColWidth Then w = m_iMaxColWidth
                If w > mb.Width Then w = mb.Width
                m_aColWidth(c) = w
            Next
            Dim sngTotal As Single = m_aColWidth.Sum
            If m_bFit AndAlso sngTotal > mb.Width Then
                ' Narrow columns keep their width; the wide ones share what is left equally.
                Dim aOrder() As Integer = Enumerable.Range(0, m_aColWidth.Length).OrderBy(Function(c) m_aColWidth(c)).ToArray
                Dim sngLeft As Single = mb.Width
                For i As Integer = 0 To aOrder.Length - 1
                    Dim sngShare As Single = sngLeft / (aOrder.Length - i)
                    If m_aColWidth(aOrder(i)) > sngShare Then
                        For k As Integer = i To aOrder.Length - 1
                            m_aColWidth(aOrder(k)) = sngShare
                        Next
                        Exit For
                    End If
                    sngLeft -= m_aColWidth(aOrder(i))
                Next
            End If

            ' Levels: runs of columns that fit the printable width
            m_lLevels = New List(Of List(Of Integer))
            Dim lCur As New List(Of Integer)
            Dim sngW As Single = 0
            For c As Integer = 0 To m_aColWidth.Length - 1
                If lCur.Count > 0 AndAlso sngW + m_aColWidth(c) > mb.Width + 0.5F Then
                    m_lLevels.Add(lCur)
                    lCur = New List(Of Integer)
                    sngW = 0
                End If
                lCur.Add(c)
                sngW += m_aColWidth(c)
            Next
            m_lLevels.Add(lCur)

            ' Heights
            Dim sngMinRow As Single = m_Font.GetHeight(g) + 2 * PAD
            m_sngColHeaderHeight = m_HeaderFont.GetHeight(g) + 2 * PAD
            For c As Integer = 0 To m_lCols.Count - 1
                Dim h As Single = g.MeasureString(m_lCols(c).HeaderText, m_HeaderFont, CInt(Math.Max(1, m_aColWidth(c) - 2 * PAD))).Height + 2 * PAD
                If h > m_sngColHeaderHeight Then m_sngColHeaderHeight = h
            Next
            ReDim m_aRowHeight(Math.Max(m_lRows.Count - 1, -1))
            For r As Integer = 0 To m_lRows.Count - 1
                Dim h As Single = sngMinRow
                For c As Integer = 0 To m_lCols.Count - 1
                    Dim o As Object = CellValue(m_lRows(r).Cells(m_lCols(c).Index))
                    Dim hc As Single
                    If TypeOf o Is Image Then
                        hc = ImageSize(DirectCast(o, Image)).Height + 2 * PAD
                    Else
                        hc = g.MeasureString(o.ToString, m_Font, CInt(Math.Max(1, m_aColWidth(c) - 2 * PAD))).Height + 2 * PAD
                    End If
                    If hc > h Then h = hc
                Next
                If m_iMaxRowHeight > 0 AndAlso h > m_iMaxRowHeight Then h = Math.Max(m_iMaxRowHeight, sngMinRow)
                m_aRowHeight(r) = h
            Next

            ' Row chunks: the rows that fit under the header, title (first page) and column headers
            Dim sngHeader As Single = BlockHeight(m_Header, g, metrics)
            Dim sngTitle As Single = BlockHeight(m_Title, g, metrics)
            Dim sngFooter As Single = BlockHeight(m_Footer, g, metrics)
            Dim lChunks As New List(Of Integer()) ' first row, count
            Dim iRow As Integer = 0
            Do
                Dim sngAvail As Single = mb.Height - sngHeader - sngFooter - m_sngColHeaderHeight
                If lChunks.Count = 0 Then sngAvail -= sngTitle
                Dim iFirst As Integer = iRow
                Dim sngUsed As Single = 0
                Do While iRow < m_lRows.Count
                    If iRow > iFirst AndAlso sngUsed + m_aRowHeight(iRow) > sngAvail Then Exit Do
                    sngUsed += m_aRowHeight(iRow)
                    iRow += 1
                Loop
                lChunks.Add(New Integer() {iFirst, iRow - iFirst})
            Loop While iRow < m_lRows.Count

            m_lPages = New List(Of PageInfo)
            If m_bLevelByLevel Then
                For l As Integer = 0 To m_lLevels.Count - 1
                    For Each ch As Integer() In lChunks
                        m_lPages.Add(New PageInfo With {.iFirstRow = ch(0), .iRowCount = ch(1), .iLevel = l})
                    Next
                Next
            Else
                For Each ch As Integer() In lChunks
                    For l As Integer = 0 To m_lLevels.Count - 1
                        m_lPages.Add(New PageInfo With {.iFirstRow = ch(0), .iRowCount = ch(1), .iLevel = l})
                    Next
                Next
            End If
        End Sub

        Private Function DrawBlock(ByVal blk As PrintBlock, ByVal g As Graphics, ByVal metrics As DocumentMetrics, ByVal codes As Dictionary(Of CodeEnum, String), ByVal sngLeft As Single, ByVal sngTop As Single) As Single
            If blk Is Nothing Then Return 0
            Dim sz As SizeF = blk.GetSize(g, metrics)
            blk.Rectangle = New RectangleF(sngLeft, sngTop, metrics.PrintAbleWidth, sz.Height)
            blk.Draw(g, codes)
            Return sz.Height
        End Function

        Private Sub DrawPage(ByVal g As Graphics, ByVal mb As Rectangle, ByVal iPage As Integer)
            Dim pg As PageInfo = m_lPages(iPage)
            Dim metrics As New DocumentMetrics With {.PrintAbleWidth = mb.Width}
            Dim codes As New Dictionary(Of CodeEnum, String)
            codes(CodeEnum.PageNo) = (iPage + 1).ToString
            codes(CodeEnum.Pages) = m_lPages.Count.ToString

            Dim y As Single = mb.Top
            y += DrawBlock(m_Header, g, metrics, codes, mb.Left, y)
            If iPage = 0 Then
                y += DrawBlock(m_Title, g, metrics, codes, mb.Left, y)
            End If

            Dim lLevel As List(Of Integer) = m_lLevels(pg.iLevel)
            Dim sngLevelWidth As Single = lLevel.Sum(Function(c) m_aColWidth(c))
            Dim x0 As Single = mb.Left
            If m_bCenter AndAlso sngLevelWidth < mb.Width Then
                x0 += (mb.Width - sngLevelWidth) / 2
            End If

            Using sf As New StringFormat()
                sf.Trimming = StringTrimming.EllipsisWord
                sf.LineAlignment = StringAlignment.Center
                ' Column headers
                Dim x As Single = x0
                For Each c As Integer In lLevel
                    Dim rc As New RectangleF(x, y, m_aColWidth(c), m_sngColHeaderHeight)
                    g.FillRectangle(Brushes.Gainsboro, rc)
                    g.DrawRectangle(Pens.Black, rc.X, rc.Y, rc.Width, rc.Height)
                    g.DrawString(m_lCols(c).HeaderText, m_HeaderFont, Brushes.Black, RectangleF.Inflate(rc, -PAD, -PAD), sf)
                    x += m_aColWidth(c)
                Next
                y += m_sngColHeaderHeight
                ' Rows
                For r As Integer = pg.iFirstRow To pg.iFirstRow + pg.iRowCount - 1
                    x = x0
                    For Each c As Integer In lLevel
                        Dim rc As New RectangleF(x, y, m_aColWidth(c), m_aRowHeight(r))
                        g.DrawRectangle(Pens.Black, rc.X, rc.Y, rc.Width, rc.Height)
                        Dim rcIn As RectangleF = RectangleF.Inflate(rc, -PAD, -PAD)
                        Dim o As Object = CellValue(m_lRows(r).Cells(m_lCols(c).Index))
                        If TypeOf o Is Image Then
                            Dim img As Image = DirectCast(o, Image)
                            Dim sz As SizeF = ImageSize(img)
                            Dim f As Single = Math.Min(1.0F, Math.Min(rcIn.Width / Math.Max(sz.Width, 1), rcIn.Height / Math.Max(sz.Height, 1)))
                            g.DrawImage(img, rcIn.X, rcIn.Y, sz.Width * f, sz.Height * f)
                        Else
                            g.DrawString(o.ToString, m_Font, Brushes.Black, rcIn, sf)
                        End If
                        x += m_aColWidth(c)
                    Next
                    y += m_aRowHeight(r)
                Next
            End Using

            If m_Footer IsNot Nothing Then
                Dim sngFooter As Single = m_Footer.GetSize(g, metrics).Height
                DrawBlock(m_Footer, g, metrics, codes, mb.Left, mb.Bottom - sngFooter)
            End If
        End Sub
    End Class

End Namespace

Namespace Ralvaria.Controls.Printing.DataGridViewPrint.Tools

    ''' <summary>Converts screen pixels (96 dpi) to the units EPPlus sheets use.</summary>
    Public Class ExcelHelper
        Public Const EMU_PER_PIXEL As Integer = 9525

        ''' <summary>
        ''' Column width in characters of the workbook's widest digit (Excel's rule: the pixels less
        ''' 5 of padding, divided by the digit width, rounded to 1/256).
        ''' </summary>
        Public Shared Function Pixel2ColumnWidth(ByVal ws As OfficeOpenXml.ExcelWorksheet, ByVal iPixels As Integer) As Double
            Dim dDigit As Double = 7
            Try
                Dim d As Double = CDbl(ws.Workbook.MaxFontWidth)
                If d > 0 Then dDigit = d
            Catch
            End Try
            Dim dWidth As Double = (iPixels - 5) / dDigit
            If dWidth < 0 Then dWidth = 0
            Return Math.Truncate(dWidth * 256 + 0.5) / 256
        End Function

        ''' <summary>Row height in points: 72 points per inch at 96 pixels per inch.</summary>
        Public Shared Function Pixel2RowHeight(ByVal iPixels As Integer) As Double
            Return iPixels * 72.0 / 96.0
        End Function

        ''' <summary>English Metric Units (EPPlus drawing offsets): 9525 per pixel.</summary>
        Public Shared Function Pixel2MTU(ByVal iPixels As Integer) As Integer
            Return iPixels * EMU_PER_PIXEL
        End Function
    End Class

End Namespace
