Imports System.Drawing
Imports System.Drawing.Imaging
Imports Ralvaria.Controls.Printing.DataGridViewPrint

''' <summary>
''' The library's public helpers that the product's other programs call.
''' </summary>
Public Class HelperTests

    ''' <summary>
    ''' Encodes a w by h bitmap, cleared to colour c, into format fmt and returns the encoded bytes,
    ''' so tests can give real PNG, JPEG or GIF data to code that reads images from byte arrays.
    ''' </summary>
    Private Shared Function ImageBytes(w As Integer, h As Integer, c As Color, fmt As ImageFormat) As Byte()
        ' All three objects are disposed when the block ends; MemoryStream.ToArray copies the
        ' contents first, so the returned array outlives the stream.
        Using bmp As New Bitmap(w, h), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream()
            g.Clear(c)
            bmp.Save(ms, fmt)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Renders a print block onto a white w by h bitmap and returns it undisposed, so the caller
    ''' owns it; every caller here wraps it in Using. iPage and iPages fill the PageNo and Pages
    ''' codes passed to the block, and the defaults give page 1 of 1.
    ''' </summary>
    Private Shared Function Draw(blk As PrintBlock, w As Integer, h As Integer, Optional iPage As Integer = 1, Optional iPages As Integer = 1) As Bitmap
        Dim bmp As New Bitmap(w, h)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            ' The block's rectangle covers the whole bitmap, so the pixel positions the tests
            ' check are relative to the bitmap's top-left corner.
            blk.Rectangle = New RectangleF(0, 0, w, h)
            blk.Draw(g, New Dictionary(Of CodeEnum, String) From {{CodeEnum.PageNo, iPage.ToString}, {CodeEnum.Pages, iPages.ToString}})
        End Using
        Return bmp
    End Function

    ''' <summary>Bounds of the non-white pixels, or Nothing when the bitmap is blank.</summary>
    Private Shared Function Ink(bmp As Bitmap) As Rectangle?
        ' l and t start at Integer.MaxValue and r and b at -1, so the first inked pixel sets all
        ' four; r still at -1 after the scan means no pixel qualified.
        Dim l = Integer.MaxValue, t = Integer.MaxValue, r = -1, b = -1
        For y = 0 To bmp.Height - 1
            For x = 0 To bmp.Width - 1
                Dim p As Color = bmp.GetPixel(x, y)
                ' A pixel counts as ink when any channel is below 200, so near-white edge pixels
                ' are ignored while red (255, 0, 0) and black both count.
                If p.R < 200 OrElse p.G < 200 OrElse p.B < 200 Then
                    l = Math.Min(l, x) : t = Math.Min(t, y) : r = Math.Max(r, x) : b = Math.Max(b, y)
                End If
            Next
        Next
        If r < 0 Then Return Nothing
        ' FromLTRB takes an exclusive right and bottom, hence the +1: a single inked pixel at (5,
        ' 7) gives a 1 by 1 rectangle at (5, 7).
        Return Rectangle.FromLTRB(l, t, r + 1, b + 1)
    End Function

    ''' <summary>
    ''' Compares over a's dimensions only and stops at the first differing pixel; b must be at least
    ''' as large, which holds here because each pair is drawn at the same size.
    ''' </summary>
    Private Shared Function Same(a As Bitmap, b As Bitmap) As Boolean
        For y = 0 To a.Height - 1
            For x = 0 To a.Width - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Before any zoom every conversion is the identity; ZoomImage(150) scales sizes and
    ''' coordinates by 1.5 in both directions.
    ''' </summary>
    <Fact>
    Public Sub ImageInformationZoomsAndConvertsBothWays()
        Dim ii As New XPressReports.ImageInformation()
        Dim img As Image = Ralvaria.Forms.modImageProcessing.ByteArray2Image(ImageBytes(101, 51, Color.Red, ImageFormat.Png))
        ii.SetOriginalImage(img)
        ' The decoded image's sizes are odd, 101 by 51, so the rounding of halves shows in the
        ' zoomed sizes below.
        Assert.Equal({101, 51}, {ii.iWidth, ii.iHeight})

        ' Not zoomed: every conversion gives its input back.
        Dim x, y As Integer
        ii.ConvertXYToZoomed(30, 20, x, y) : Assert.Equal({30, 20}, {x, y})
        ii.ConvertZoomedToXY(30, 20, x, y) : Assert.Equal({30, 20}, {x, y})
        Assert.Equal(New PointF(30, 20), ii.ConvertPointToZoomed(New PointF(30, 20)))
        Assert.Equal(New PointF(30, 20), ii.ConvertZoomedToPoint(New PointF(30, 20)))
        Assert.Equal(New Rectangle(1, 2, 3, 4), ii.ConvertRectToZoomed(New Rectangle(1, 2, 3, 4)))
        Assert.Equal(New Rectangle(1, 2, 3, 4), ii.ConvertZoomedToRect(New Rectangle(1, 2, 3, 4)))

        ' 150 gives 1.5 times the size (rounded); the original's corner maps to the zoomed image's corner and back.
        ii.ZoomImage(150)
        ' 101 x 1.5 = 151.5 and 51 x 1.5 = 76.5; the expected 152 and 76 are the even neighbours
        ' of both, so these values pin how halves are rounded.
        Assert.Equal({152, 76}, {ii.iZoomedWidth, ii.iZoomedHeight})
        Assert.Equal(New Size(152, 76), ii.GetZoomedImage().Size)
        ' The original is the very instance passed to SetOriginalImage, not a copy.
        Assert.Same(img, ii.GetOriginalImage())
        ' The conversions use the same rounded scale: 101, 51 maps to 152, 76 and back exactly,
        ' through the integer, ByRef PointF, returning PointF and Rectangle forms.
        ii.ConvertXYToZoomed(101, 51, x, y) : Assert.Equal({152, 76}, {x, y})
        ii.ConvertZoomedToXY(152, 76, x, y) : Assert.Equal({101, 51}, {x, y})
        Dim pZ As PointF, p As PointF
        ii.ConvertPointToZoomed(New PointF(101, 51), pZ) : Assert.Equal(New PointF(152, 76), pZ)
        Assert.Equal(New PointF(152, 76), ii.ConvertPointToZoomed(New PointF(101, 51)))
        ii.ConvertZoomedToPoint(New PointF(152, 76), p) : Assert.Equal(New PointF(101, 51), p)
        Assert.Equal(New PointF(101, 51), ii.ConvertZoomedToPoint(New PointF(152, 76)))
        Assert.Equal(New Rectangle(0, 0, 152, 76), ii.ConvertRectToZoomed(New Rectangle(0, 0, 101, 51)))
        Assert.Equal(New Rectangle(0, 0, 101, 51), ii.ConvertZoomedToRect(New Rectangle(0, 0, 152, 76)))

        ' Zoom back to 0: no zoom again.
        ii.ZoomImage(0)
        Assert.Equal(New PointF(30, 20), ii.ConvertPointToZoomed(New PointF(30, 20)))
    End Sub

    <Fact>
    Public Sub ProviderFactoryClassesListSQLite()
        ' Checks that the provider factory table lists the SQLite ADO.NET provider under both its
        ' InvariantName and its Name column.
        Dim dt As DataTable = XPressReports.GenericDBProvider.GetProviderFactoryClasses()
        Assert.Contains(dt.Rows.Cast(Of DataRow), Function(dr) CStr(dr("InvariantName")) = "System.Data.SQLite" AndAlso CStr(dr("Name")) = "SQLite")
    End Sub

    <Fact>
    Public Sub PrintSettingsRoundTripAndOtherTextGivesNothing()
        ' Mono reports Duplex 0 (no such enum value) for the CUPS queue, which XmlSerializer refuses: set it as Windows would.
        Dim ps As New System.Drawing.Printing.PrinterSettings() With {.PrinterName = "PDF", .Copies = 3, .Duplex = System.Drawing.Printing.Duplex.Simplex}
        ' The settings are serialised to a string and read back; only the printer name and the
        ' copy count are compared after the round trip.
        Dim s As String = XPressReports.XPressReports.SerializePrintSettings(ps)
        Dim psBack As System.Drawing.Printing.PrinterSettings = XPressReports.XPressReports.DeSerializePrintSettings(s)
        Assert.Equal("PDF", psBack.PrinterName)
        ' Copies is a Short, hence the S suffix on the expected value.
        Assert.Equal(3S, psBack.Copies)
        ' Plain text, XML of another shape and an empty string all give Nothing instead of an
        ' exception.
        Assert.Null(XPressReports.XPressReports.DeSerializePrintSettings("not printer settings"))
        Assert.Null(XPressReports.XPressReports.DeSerializePrintSettings("<report><name>x</name></report>"))
        Assert.Null(XPressReports.XPressReports.DeSerializePrintSettings(""))
    End Sub

    <Fact>
    Public Sub SaveImageToTempFileUsesTheFormatsExtension()
        ' Each pair is an image format and the extension SaveImageToTempFile must give a file in
        ' that format; JPEG expects ".jpg", not ".jpeg".
        For Each t In {Tuple.Create(ImageFormat.Png, ".png"), Tuple.Create(ImageFormat.Jpeg, ".jpg"), Tuple.Create(ImageFormat.Gif, ".gif")}
            ' The image is decoded from bytes in that format, so its RawFormat is the format the
            ' saver has to detect.
            Dim img As Image = Ralvaria.Forms.modImageProcessing.ByteArray2Image(ImageBytes(8, 6, Color.Blue, t.Item1))
            Dim sFile As String = XPressReports.XPressReports.SaveImageToTempFile(img)
            Try
                Assert.Equal(t.Item2, Path.GetExtension(sFile))
                Using imgBack As Image = Image.FromFile(sFile)
                    ' Reading the file back and comparing format GUIDs checks that the bytes
                    ' really are in that format, not just named with its extension.
                    Assert.Equal(t.Item1.Guid, imgBack.RawFormat.Guid)
                    Assert.Equal(New Size(8, 6), imgBack.Size)
                End Using
            Finally
                ' Deleted in Finally so that a failed assertion leaves no file behind; the Using
                ' above has already released Image.FromFile's hold on it.
                File.Delete(sFile)
            End Try
        Next
    End Sub

    <Fact>
    Public Sub DefaultReportFormatAndName()
        Dim xpr As New XPressReports.XPressReports()
        ' The trailing spaces are dropped, the inner spaces become underscores, and a
        ' String.Format placeholder for a timestamp is put in front.
        Assert.Equal("{0:yyyy-MM-dd-hh-mm-ss}-Monthly_Sales_Report", xpr.BuildDefaultReportFormat("Monthly Sales Report  "))
        Dim sName As String = xpr.BuildDefaultReportName("Monthly Sales")
        ' The name fills that placeholder with the current time, so only its shape is matched,
        ' plus its date part against Now.
        Assert.Matches("^\d{4}-\d\d-\d\d-\d\d-\d\d-\d\d-Monthly_Sales$", sName)
        Assert.StartsWith(Now.ToString("yyyy-MM-dd"), sName)
    End Sub

    <Fact>
    Public Sub AddOneElementToArrayGrowsFromNothing()
        ' The array starts as Nothing; AddOneElementToArray creates it on the first call and grows
        ' it by one on each call, keeping order and element types.
        Dim ao() As Object = Nothing
        XPressReports.XPressReports.AddOneElementToArray(ao, "PARAMTITLE")
        XPressReports.XPressReports.AddOneElementToArray(ao, 7)
        Assert.Equal(New Object() {"PARAMTITLE", 7}, ao)
    End Sub

    <Fact>
    Public Sub HeaderDrawsTitleAndLogoInItsSize()
        ' A fresh GUID in the file name keeps separate runs from sharing one logo file.
        Dim sLogo As String = Path.Combine(Path.GetTempPath(), "xpr-logo-" & Guid.NewGuid().ToString("N") & ".png")
        File.WriteAllBytes(sLogo, ImageBytes(300, 150, Color.Red, ImageFormat.Png))
        Try
            Dim hdr As New XPressReports.HeaderPrintBlock("Sales", sLogo)
            Dim sz As SizeF
            Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
                ' The Graphics is needed only for measuring, so a 1 by 1 bitmap is enough; the
                ' block takes the full printable width of 700 and a height of 77.
                sz = hdr.GetSize(g, New DocumentMetrics With {.PrintAbleWidth = 700})
            End Using
            Assert.Equal(New SizeF(700, 77), sz)

            ' The logo (300x150) is drawn 150x75 at the left; the title is centred and inside the block.
            Using bmp As Bitmap = Draw(hdr, 700, 77)
                ' (5, 5) and (148, 73) lie inside a 150 by 75 logo at the top left, (152, 5) lies
                ' just right of it and (5, 76) just below it, which pins the scaled logo's size to
                ' within a few pixels.
                Assert.Equal(Color.Red.ToArgb, bmp.GetPixel(5, 5).ToArgb)
                Assert.Equal(Color.Red.ToArgb, bmp.GetPixel(148, 73).ToArgb)
                Assert.Equal(Color.White.ToArgb, bmp.GetPixel(152, 5).ToArgb)
                Assert.Equal(Color.White.ToArgb, bmp.GetPixel(5, 76).ToArgb)
            End Using
            Using bmp As Bitmap = Draw(New XPressReports.HeaderPrintBlock("Sales", ""), 700, 77)
                Dim rTitle As Rectangle? = Ink(bmp)
                Assert.True(rTitle.HasValue)
                ' With no logo the only ink is the title; left plus right within 4 of 700 puts the
                ' title's centre within 2 pixels of 350, the block's centre.
                Assert.InRange(rTitle.Value.Left + rTitle.Value.Right, 700 - 4, 700 + 4)
                Assert.InRange(rTitle.Value.Bottom, 1, 77)
            End Using

            ' No title gives "Custom Report"; a missing logo file is left out.
            Using bmpNone As Bitmap = Draw(New XPressReports.HeaderPrintBlock(Nothing, sLogo & ".missing"), 700, 77),
                  bmpCustom As Bitmap = Draw(New XPressReports.HeaderPrintBlock("Custom Report", ""), 700, 77),
                  bmpOther As Bitmap = Draw(New XPressReports.HeaderPrintBlock("Sales", ""), 700, 77)
                Assert.True(Same(bmpNone, bmpCustom))
                ' The "Sales" header differs, so the equality above comes from the drawn title and
                ' not from two blank bitmaps.
                Assert.False(Same(bmpNone, bmpOther))
            End Using
        Finally
            File.Delete(sLogo)
        End Try
    End Sub

    <Fact>
    Public Sub FooterDrawsPageNOfMRightAlignedInItsSize()
        ' The default footer is compared below with one built from the text "Page 2 of 5", so it
        ' has to fill in the page and page count codes given to Draw.
        Dim ftr As New XPressReports.FooterPrintBlock()
        Dim sz As SizeF
        Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            sz = ftr.GetSize(g, New DocumentMetrics With {.PrintAbleWidth = 400})
        End Using
        Assert.True(sz.Width > 0 AndAlso sz.Height > 0)
        ' The height is rounded up so the whole measured text fits in a bitmap of integer height.
        Dim h As Integer = CInt(Math.Ceiling(sz.Height))
        Using bmp As Bitmap = Draw(ftr, 400, h, 2, 5), bmpText As Bitmap = Draw(New XPressReports.FooterPrintBlock("Page 2 of 5"), 400, h, 2, 5),
              bmpOther As Bitmap = Draw(ftr, 400, h, 3, 5)
            ' Drawn for page 2 of 5, the default footer matches the literal text; drawn for page 3
            ' it does not.
            Assert.True(Same(bmp, bmpText))
            Assert.False(Same(bmp, bmpOther))
            Dim r As Rectangle? = Ink(bmp)
            Assert.True(r.HasValue)
            ' Right alignment: the ink ends within 8 pixels of the right edge at 400 and starts no
            ' further left than the measured width allows.
            Assert.InRange(r.Value.Right, 400 - 8, 400)
            Assert.InRange(r.Value.Left, 400 - CInt(sz.Width), 400)
            Assert.InRange(r.Value.Bottom, 1, h)
        End Using
    End Sub

End Class
