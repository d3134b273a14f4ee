Imports System.Drawing
Imports XPressReports.modXPressReportsEnums

''' <summary>
''' Report generation through the service: the built-in grid engine (CSV, Excel, PDF printed on the default
''' printer), ProcessFilters, the Report Manager engine (PDF, CSV, XLSX, printer), PreviewReportMan and the
''' async Begin/End pairs, on reports saved in the reports database and run against the application database.
''' </summary>
Public Class GenerateReportTests

    ''' <summary>
    ''' Report Manager template shared by the tests: the title shows PARAMTITLE and its Hide
    ''' attribute names PHIDELABELSFORCSVANDXLS. MAIN takes its query from an attribute and DETAIL
    ''' from its element text. The output asserted below holds customers and orders rows, not x or
    ''' y, so the report's own queries take the place of these.
    ''' </summary>
    Private Const TEMPLATE As String = "<Report><Title Hide=""PHIDELABELSFORCSVANDXLS"">{PARAMTITLE}</Title>" &
        "<DataInfo Alias=""MAIN"" SQL=""SELECT 1 AS x""/><DataInfo Alias=""DETAIL"">SELECT 2 AS y</DataInfo>" &
        "<Param Alias=""PARAMTITLE"" Value=""Template title""/><Param Alias=""PHIDELABELSFORCSVANDXLS"" Value=""FALSE""/></Report>"

    ''' <summary>
    ''' Adds two customers and two orders. "Bob, Jr." carries a comma so the CSV checks can show how
    ''' each engine treats it. Extra rows leave id out, so the INTEGER PRIMARY KEY column numbers
    ''' them 3, 4 and on; iExtra 43 gives 45 rows.
    ''' </summary>
    Private Shared Sub FillCustomers(dbs As TestDatabases, Optional iExtra As Integer = 0)
        dbs.ExecuteOnApp("CREATE TABLE customers (id INTEGER PRIMARY KEY, name TEXT, city TEXT)",
                         "CREATE TABLE orders (id INTEGER PRIMARY KEY, customer_id INTEGER, amount REAL)",
                         "INSERT INTO customers VALUES (1, 'Ann', 'Oslo'), (2, 'Bob, Jr.', 'Rome')",
                         "INSERT INTO orders VALUES (1, 1, 12.5), (2, 2, 7.25)")
        For i As Integer = 1 To iExtra
            dbs.ExecuteOnApp("INSERT INTO customers (name, city) VALUES ('Extra" & i & "', 'Town')")
        Next
    End Sub

    ''' <summary>Saves a report (and its template, when given) through the service and loads it back.</summary>
    Private Shared Function SaveReport(xpr As XPressReports.XPressReports, eEngine As ReportEngine, eType As OUTPUTMODES, sSQL As String,
                                       Optional sTitle As String = "Customers", Optional sSQL2 As String = "", Optional sTemplate As String = "",
                                       Optional liFilters As List(Of Integer) = Nothing) As XPressReports.ReportInformation
        Dim sErr As String = ""
        ' A fresh GUID name per call keeps the reports and template files saved in one database
        ' apart.
        Dim sName As String = "R" & Guid.NewGuid().ToString("N")
        Dim lsFields As New List(Of String) From {"name", "title", "report_engine_type", "report_file_type", "sql_query", "sql_query_2"}
        ' Values line up by position with lsFields. The engine and file type enums are stored as
        ' their integer values.
        Dim loData As New List(Of Object) From {sName, sTitle, CInt(eEngine), CInt(eType), sSQL, sSQL2}
        ' The template is saved first as a file. The id it receives through iFile is then stored
        ' on the report as file_id.
        If sTemplate <> "" Then
            Dim iFile As Integer = -1
            Assert.True(xpr.SaveNewOrClonedFile(New List(Of String) From {"name", "file_data"}, New List(Of Object) From {sName, sTemplate}, sErr, iFile), sErr)
            lsFields.Add("file_id")
            loData.Add(iFile)
        End If
        ' Each filter id becomes an ItemWithID with empty text and the id as text. No filters
        ' gives an empty list, not Nothing.
        Dim liwi As List(Of Ralvaria.Forms.ItemWithID) = (If(liFilters, New List(Of Integer))).Select(Function(i) New Ralvaria.Forms.ItemWithID("", i.ToString)).ToList()
        Dim iID As Integer = -1
        Assert.True(CBool(xpr.SaveNewOrClonedReport(lsFields, loData, sErr, iID, liwi)), sErr)
        ' The report is returned as loaded back, so callers test what was stored, including the
        ' filter list.
        Return xpr.LoadReport(iID, sErr)
    End Function

    ''' <summary>
    ''' Runs GenerateReport with the report's default values and no printer settings. sErr is
    ''' cleared first so a message from an earlier call cannot survive a success. Nothing comes back
    ''' on failure, so callers can assert on it and read sErr.
    ''' </summary>
    Private Shared Function Generate(xpr As XPressReports.XPressReports, rep As XPressReports.ReportInformation, ByRef sErr As String,
                                     Optional eMode As GenerationModes = GenerationModes.Save, Optional bEmpty As Boolean = False) As Byte()
        Dim ba() As Byte = Nothing
        sErr = ""
        Dim bOk As Boolean = xpr.GenerateReport(rep, rep.BuildDefaultReportValues(), eMode, ba, Nothing, bEmpty, sErr)
        Return If(bOk, ba, Nothing)
    End Function

    Private Shared Function TextLines(ba() As Byte) As String()
        ' True detects the encoding from a byte order mark, so a BOM never ends up in front of the
        ' first header.
        Using sr As New StreamReader(New MemoryStream(ba), True)
            ' CRLF is listed before LF so it splits as one break. Empty entries are dropped, so a
            ' trailing newline adds no blank line.
            Return sr.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Private Shared Function PdfToText(sFile As String) As String
        ' Needs pdftotext on the path. -layout keeps columns on their lines, and "-" sends the
        ' text to standard output.
        Dim psi As New ProcessStartInfo("pdftotext", "-layout """ & sFile & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            ' Output is read to the end before WaitForExit, so a full output pipe cannot block the
            ' process while it waits.
            Dim s As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' A failed run gives Nothing; WaitForPrinted skips that file and tries it again on its
            ' next pass.
            Return If(p.ExitCode = 0, s, Nothing)
        End Using
    End Function

    Private Shared Function PdfBytesToText(ba() As Byte) As String
        ' pdftotext reads from a path, so the bytes go through a temporary file, deleted in
        ' Finally even when conversion fails.
        Dim sFile As String = Path.GetTempFileName()
        Try
            File.WriteAllBytes(sFile, ba)
            Return PdfToText(sFile)
        Finally
            File.Delete(sFile)
        End Try
    End Function

    ''' <summary>The text of a PDF that cups-pdf writes to ~/PDF after dtSince holding sMarker (spaces aside); Nothing after a minute.</summary>
    Private Shared Function WaitForPrinted(sMarker As String, dtSince As DateTime) As String
        Dim sFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While sw.Elapsed.TotalSeconds < 60
            If Directory.Exists(sFolder) Then
                ' Only PDFs written since dtSince, less two seconds of slack, are read, so prints
                ' from earlier runs are skipped. Both times are UTC.
                For Each sFile As String In Directory.GetFiles(sFolder, "*.pdf").Where(Function(f) File.GetLastWriteTimeUtc(f) >= dtSince.AddSeconds(-2))
                    Dim s As String = PdfToText(sFile)
                    ' pdftotext may split a word where the glyphs stand apart ("7ca1" as "7 ca1").
                    If s IsNot Nothing AndAlso s.Replace(" ", "").Contains(sMarker.Replace(" ", "")) Then Return s
                Next
            End If
            ' Polls every half second, so at most about 120 passes fit in the minute.
            Threading.Thread.Sleep(500)
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws a solid SteelBlue image of the given size. Its height of 30 pixels sets the row height
    ''' checked in the Excel test.
    ''' </summary>
    Private Shared Function PngBytes(w As Integer, h As Integer) As Byte()
        Using bmp As New Bitmap(w, h), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream()
            g.Clear(Color.SteelBlue)
            bmp.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Runs of pixel rows holding dark pixels: the text lines of a preview page.</summary>
    Private Shared Function CountTextLines(baPng() As Byte) As Integer
        ' A pixel row counts as ink when any pixel is below half brightness. A line is counted
        ' wherever an ink row follows a blank one, so rows blank, ink, ink, blank, ink give 2.
        Using bmp As New Bitmap(New MemoryStream(baPng))
            Dim iLines As Integer = 0
            Dim bInLine As Boolean = False
            For y As Integer = 0 To bmp.Height - 1
                Dim bInk As Boolean = False
                For x As Integer = 0 To bmp.Width - 1
                    ' The scan of a row stops at its first dark pixel, since one is enough and
                    ' GetPixel is slow.
                    If bmp.GetPixel(x, y).GetBrightness() < 0.5F Then bInk = True : Exit For
                Next
                If bInk AndAlso Not bInLine Then iLines += 1
                bInLine = bInk
            Next
            Return iLines
        End Using
    End Function

    <Fact>
    Public Sub GridViewCsvHasAHeaderAndALinePerRowAndNoRowsFollowTheEmptyReportFlag()
        Using dbs As New TestDatabases()
            FillCustomers(dbs)
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim rep As XPressReports.ReportInformation = SaveReport(xpr, ReportEngine.GridView, OUTPUTMODES.CSV, "SELECT id, name, city FROM customers ORDER BY id")
            Dim sErr As String = ""
            Dim ba() As Byte = Generate(xpr, rep, sErr)
            Assert.True(ba IsNot Nothing, sErr)
            ' Commas inside a value are dropped.
            Assert.Equal({"id,name,city", "1,Ann,Oslo", "2,Bob Jr.,Rome"}, TextLines(ba))

            rep.sql_query = "SELECT id, name FROM customers WHERE id > 9"
            ' A query with no rows fails with this message unless the empty-report flag is set.
            ' With the flag, it yields the header line alone.
            Assert.Null(Generate(xpr, rep, sErr))
            Assert.Equal("No Data Available", sErr)
            Assert.Equal({"id,name"}, TextLines(Generate(xpr, rep, sErr, bEmpty:=True)))

            rep.sql_query = "SELECT nothing FROM nowhere"
            ' A query that cannot run reports the same message, even with the empty-report flag.
            Assert.Null(Generate(xpr, rep, sErr, bEmpty:=True))
            Assert.Equal("No Data Available", sErr)
            ' SQL holding only whitespace counts as empty.
            rep.sql_query = " "
            Assert.Null(Generate(xpr, rep, sErr))
            Assert.Equal("SQL is empty!", sErr)
            Dim baNone() As Byte = Nothing
            ' No report at all fails before any query runs.
            Assert.False(xpr.GenerateReport(Nothing, Nothing, GenerationModes.Save, baNone, Nothing, False, sErr))
            Assert.Equal("No Report Available", sErr)
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub GridViewExcelNamesTheSheetByTheTitleAndPlacesAnImageColumnAsAPicture()
        Using dbs As New TestDatabases()
            Dim baPng() As Byte = PngBytes(40, 30)
            ' The PNG goes in as a hex blob literal. Desk has a NULL photo, so only Lamp's picture
            ' is expected in the sheet.
            dbs.ExecuteOnApp("CREATE TABLE products (id INTEGER, name TEXT, photo BLOB)",
                             "INSERT INTO products VALUES (1, 'Lamp', X'" & BitConverter.ToString(baPng).Replace("-", "") & "'), (2, 'Desk', NULL)")
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim rep As XPressReports.ReportInformation = SaveReport(xpr, ReportEngine.GridView, OUTPUTMODES.EXCEL, "SELECT id, name, photo FROM products ORDER BY id", "Product list")
            Dim sErr As String = ""
            Dim ba() As Byte = Generate(xpr, rep, sErr)
            Assert.True(ba IsNot Nothing, sErr)
            Using pck As New OfficeOpenXml.ExcelPackage(New MemoryStream(ba))
                Dim ws As OfficeOpenXml.ExcelWorksheet = Assert.Single(pck.Workbook.Worksheets)
                Assert.Equal("Product list", ws.Name)
                Assert.Equal({"id", "name", "photo"}, {ws.Cells(1, 1).Text, ws.Cells(1, 2).Text, ws.Cells(1, 3).Text})
                Assert.Equal({"1", "Lamp", "2", "Desk"}, {ws.Cells(2, 1).Text, ws.Cells(2, 2).Text, ws.Cells(3, 1).Text, ws.Cells(3, 2).Text})
                ' The image cell keeps no value; the picture is a drawing placed over it.
                Assert.Null(ws.Cells(2, 3).Value)
                Dim pic As OfficeOpenXml.Drawing.ExcelPicture = Assert.IsType(Of OfficeOpenXml.Drawing.ExcelPicture)(Assert.Single(ws.Drawings))
                ' EPPlus positions are zero-based: column 2 and row 1 are the third column and the
                ' second row, which is Lamp's photo cell.
                Assert.Equal(2, pic.From.Column)
                Assert.Equal(1, pic.From.Row)
                ' The row is sized to fit the picture: 30 pixels at 96 per inch become 30 × 72 /
                ' 96 = 22.5 points.
                Assert.Equal(30 * 72.0 / 96.0, ws.Row(2).Height)
            End Using
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub GridViewPdfSavesToTheOutputAndPrintsTheTitleAndRowsOnTheGivenPrinter()
        Using dbs As New TestDatabases()
            FillCustomers(dbs)
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim rep As XPressReports.ReportInformation = SaveReport(xpr, ReportEngine.GridView, OUTPUTMODES.PDF, "SELECT id, name, city FROM customers ORDER BY id", "Saved grid")
            Dim sErr As String = ""
            ' Without printer settings, the PDF bytes come back in the output.
            Assert.NotEmpty(Generate(xpr, rep, sErr))

            ' Printer settings print the pages there.
            Dim sTitle As String = "Grid " & Guid.NewGuid().ToString("N").Substring(0, 10)
            rep.title = sTitle
            ' New PrinterSettings start on the default printer. They reach GenerateReport as text
            ' made by SerializePrintSettings.
            Dim ps As New Printing.PrinterSettings With {.Duplex = Printing.Duplex.Simplex}
            ' Taken before the call, so the printed file's write time falls after it.
            Dim dtStart As DateTime = DateTime.UtcNow
            Dim ba() As Byte = Nothing
            Assert.True(xpr.GenerateReport(rep, rep.BuildDefaultReportValues(), GenerationModes.Save, ba, XPressReports.XPressReports.SerializePrintSettings(ps), False, sErr), sErr)
            Dim sText As String = WaitForPrinted(sTitle, dtStart)
            Assert.True(sText IsNot Nothing, "No printed PDF with the title arrived in ~/PDF")
            ' The printed rows keep the comma in "Bob, Jr.", unlike the grid CSV.
            For Each s As String In {"name", "city", "Ann", "Oslo", "Bob, Jr.", "Rome", "Page 1 of 1"}
                Assert.Contains(s, sText)
            Next
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub ProcessFiltersReplacesQueryAndDirectFiltersDatesTimesAndAppendsTheSortOrder()
        Using dbs As New TestDatabases()
            ' The minute column is compared below with the report times given as minutes of the
            ' day.
            dbs.ExecuteOnApp("CREATE TABLE sales (id INTEGER, region_id INTEGER, amount REAL, sold_on TEXT, minute INTEGER)",
                             "INSERT INTO sales VALUES (1, 1, 5, '2024-03-02', 600), (2, 2, 20, '2024-03-05', 700), (3, 3, 30, '2024-03-06', 720), (4, 2, 40, '2024-04-09', 700)")
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            ' Filter lists are read from the reports database (as FillComboBoxFromDB reads them).
            Assert.True(xpr.ExecuteNonQuery("CREATE TABLE regions (id INTEGER, name TEXT)", sErr) >= 0, sErr)
            Assert.True(xpr.ExecuteNonQuery("INSERT INTO regions VALUES (1, 'North'), (2, 'South'), (3, 'East')", sErr) >= 0, sErr)
            Dim iRegion, iMin As Integer
            ' A query filter offers the ids from its id_name column; with no value chosen, all of
            ' them go into the SQL.
            Assert.True(xpr.CreateFilter(New XPressReports.XPRFilter With {.name = "Region", .replace_name = "{REGION}", .uses_query = True,
                .query = "SELECT id, name FROM regions", .id_name = "id", .value_name = "name"}, sErr, iRegion), sErr)
            ' A direct filter takes its value as typed.
            Assert.True(xpr.CreateFilter(New XPressReports.XPRFilter With {.name = "Minimum", .replace_name = "{MIN}", .uses_query = False}, sErr, iMin), sErr)
            Dim rep As XPressReports.ReportInformation = SaveReport(xpr, ReportEngine.GridView, OUTPUTMODES.CSV,
                "SELECT id FROM sales WHERE region_id IN ({region}) AND amount >= {MIN} AND sold_on BETWEEN ':PStartDate' AND '@EndDate'" &
                " AND minute BETWEEN :PDayStart AND :PEndTime AND '@StartTime' < '@EndTime'", liFilters:=New List(Of Integer) From {iRegion, iMin})
            ' Filters come back in the order their ids were given.
            Assert.Equal({"Region", "Minimum"}, rep.liFilters.Select(Function(f) f.filter.name).ToArray())

            Dim rv As XPressReports.XPRReportValues = rep.BuildDefaultReportValues()
            ' Index 1 is Minimum, the direct filter.
            rv.lstFilterDatas(1).sValue = "10"
            rv.start_date = New Date(2024, 3, 1) : rv.end_date = New Date(2024, 3, 31)
            ' 8:30 is 8 × 60 + 30 = 510 minutes and 17:15 is 17 × 60 + 15 = 1035. The 500
            ' milliseconds show up as .5 in the time text.
            rv.start_time = New Date(2024, 1, 1, 8, 30, 0) : rv.end_time = New Date(2024, 1, 1, 17, 15, 0, 500)
            rv.sorting_value = "ORDER BY amount DESC"
            Dim sSQL As String = rep.sql_query
            Assert.True(xpr.ProcessFilters(sSQL, rv, sErr), sErr)
            ' The unset Region gives every query id, 1, 2 and 3, followed by -1. :PStartDate and
            ' @EndDate become yyyy-MM-dd dates, and the minute markers become minutes.
            ' '@StartTime' and '@EndTime' become time text, and the sort order is appended after a
            ' space.
            Assert.Equal("SELECT id FROM sales WHERE region_id IN (1, 2, 3, -1) AND amount >= 10 AND sold_on BETWEEN '2024-03-01' AND '2024-03-31'" &
                " AND minute BETWEEN 510 AND 1035 AND '08:30:00' < '17:15:00.5' ORDER BY amount DESC", sSQL)
            ' Without filters, dates or times there is nothing to replace, and that succeeds.
            Dim sPlain As String = "SELECT id FROM sales"
            Assert.True(xpr.ProcessFilters(sPlain, New XPressReports.XPRReportValues(), sErr), sErr)

            ' A chosen value replaces the query's ids; the report's SQL so filled runs on the application DB.
            rv.lstFilterDatas(0).sValue = "2"
            Dim ba() As Byte = Nothing
            Assert.True(xpr.GenerateReport(rep, rv, GenerationModes.Save, ba, Nothing, False, sErr), sErr)
            Assert.Equal({"id", "2"}, TextLines(ba))
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub ReportManagerWritesPdfCsvAndXlsxFromTheTemplatesDatasets()
        Using dbs As New TestDatabases()
            FillCustomers(dbs)
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            ' The template makes this a Report Manager report, and sql_query_2 feeds its second
            ' dataset.
            Dim rep As XPressReports.ReportInformation = SaveReport(xpr, ReportEngine.ReportManager, OUTPUTMODES.PDF, "SELECT id, name FROM customers ORDER BY id",
                "Customer orders", "SELECT customer_id, amount FROM orders ORDER BY id", TEMPLATE)
            Dim sErr As String = ""
            Dim ba() As Byte = Generate(xpr, rep, sErr)
            Assert.True(ba IsNot Nothing, sErr)
            Dim sText As String = PdfBytesToText(ba)
            ' The PDF holds the report's title in place of the template's, rows from both
            ' datasets, and the page footer.
            For Each s As String In {"Customer orders", "name", "Bob, Jr.", "customer_id", "12.5", "7.25", "Page 1 of 1"}
                Assert.Contains(s, sText)
            Next

            ' CSV and Excel leave the title out (PHIDELABELSFORCSVANDXLS).
            rep.report_file_type = OUTPUTMODES.CSV
            ba = Generate(xpr, rep, sErr)
            Assert.True(ba IsNot Nothing, sErr)
            Assert.Equal({"id,name", "1,Ann", "2,""Bob, Jr.""", "customer_id,amount", "1,12.5", "2,7.25"}, TextLines(ba))

            rep.report_file_type = OUTPUTMODES.EXCEL
            ba = Generate(xpr, rep, sErr)
            Assert.True(ba IsNot Nothing, sErr)
            Using pck As New OfficeOpenXml.ExcelPackage(New MemoryStream(ba))
                Dim ws As OfficeOpenXml.ExcelWorksheet = Assert.Single(pck.Workbook.Worksheets)
                ' Excel stacks the datasets on one sheet. Rows 1 to 3 hold the customers, row 4
                ' the orders header and row 5 the first order, whose amount is 12.5.
                Assert.Equal({"id", "Ann", "Bob, Jr.", "customer_id", "12.5"}, {ws.Cells(1, 1).Text, ws.Cells(2, 2).Text, ws.Cells(3, 2).Text, ws.Cells(4, 1).Text, ws.Cells(5, 2).Text})
            End Using

            ' No rows: no PDF pages.
            rep.report_file_type = OUTPUTMODES.PDF
            rep.sql_query = "SELECT id FROM customers WHERE id > 9"
            rep.sql_query_2 = "SELECT id FROM orders WHERE id > 9"
            Dim baEmpty() As Byte = Nothing
            ' With both datasets empty there are no pages, and the call fails.
            Assert.False(xpr.GenerateReport(rep, rep.BuildDefaultReportValues(), GenerationModes.Save, baEmpty, Nothing, False, sErr))
            Assert.Equal("No Data Available for Print", sErr)
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub ReportManagerPrintModeSendsThePagesToTheDefaultPrinter()
        Using dbs As New TestDatabases()
            FillCustomers(dbs)
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim sTitle As String = "Reportman " & Guid.NewGuid().ToString("N").Substring(0, 10)
            Dim rep As XPressReports.ReportInformation = SaveReport(xpr, ReportEngine.ReportManager, OUTPUTMODES.PDF, "SELECT id, name, city FROM customers ORDER BY id", sTitle, sTemplate:=TEMPLATE)
            Dim dtStart As DateTime = DateTime.UtcNow
            Dim sErr As String = ""
            Dim ba() As Byte = Nothing
            ' Print mode without printer settings goes to the default printer, and success leaves
            ' sErr empty.
            Assert.True(xpr.GenerateReport(rep, rep.BuildDefaultReportValues(), GenerationModes.Print, ba, Nothing, False, sErr), sErr)
            Assert.Equal("", sErr)
            Dim sText As String = WaitForPrinted(sTitle, dtStart)
            Assert.True(sText IsNot Nothing, "No printed PDF with the title arrived in ~/PDF")
            For Each s As String In {"Ann", "Oslo", "Bob, Jr.", "Page 1 of 1"}
                Assert.Contains(s, sText)
            Next
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub PreviewReportManReturnsTheAskedPageAndLimitsPageOne()
        Using dbs As New TestDatabases()
            FillCustomers(dbs, 43)  ' 45 rows: 40 on page 1, 5 on page 2
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            ' The template's second dataset gets a query without rows.
            Dim lsQueries As New List(Of String) From {"SELECT id, name FROM customers ORDER BY id", "SELECT id FROM customers WHERE id < 0"}
            Dim rv As New XPressReports.XPRReportValues()
            Dim sErr As String = ""
            ' Pages are 595 by 842 pixels and numbered from 0. PARAMTITLE is set to "Preview", and
            ' iLimit caps the rows on a page; 0 leaves the usual 40.
            Dim Preview As Func(Of Integer, Integer, Byte()) = Function(iPage, iLimit) xpr.PreviewReportMan(lsQueries, TEMPLATE, sErr, 595, 842, iPage,
                {"PARAMTITLE"}, {"Preview"}, rv, iLimit, 0)

            Dim baPage1() As Byte = Preview(0, 0)
            Assert.True(baPage1 IsNot Nothing, sErr)
            Using bmp As New Bitmap(New MemoryStream(baPage1))
                Assert.Equal(New Size(595, 842), bmp.Size)
            End Using
            ' title, column names, rows, footer
            Assert.Equal(43, CountTextLines(baPage1))
            ' Page 2 repeats the title, column names and footer around the last 5 rows: 3 + 5 = 8.
            Assert.Equal(8, CountTextLines(Preview(1, 0)))
            ' Index 2 is the third page, which the message names as page 3.
            Assert.Null(Preview(2, 0))
            Assert.StartsWith("No Page 3 available", sErr)
            ' A limit of 5 leaves 5 rows on page 1, with the same three other lines.
            Assert.Equal(3 + 5, CountTextLines(Preview(0, 5)))

            lsQueries(0) = lsQueries(1)
            ' With the first query also returning no rows, nothing is previewed.
            Assert.Null(Preview(0, 0))
            Assert.Equal("No Data Available for Preview", sErr)
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub AsyncPairsGiveWhatThePlainCallsGive()
        Using dbs As New TestDatabases()
            FillCustomers(dbs)
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim rep As XPressReports.ReportInformation = SaveReport(xpr, ReportEngine.GridView, OUTPUTMODES.CSV, "SELECT id, name FROM customers ORDER BY id")
            Dim sErr As String = ""
            Dim baPlain() As Byte = Generate(xpr, rep, sErr)

            Dim rdc As New XPressReports.ReportDataContract With {.Report = rep, .XPRReportValues = rep.BuildDefaultReportValues(), .GenerationMode = GenerationModes.Save}
            ' End takes the IAsyncResult from Begin, and the bytes must equal the plain call's
            ' exactly.
            Dim rdcOut As XPressReports.ReportDataContract = xpr.EndGenerateReportAsync(xpr.BeginGenerateReportAsync(rdc, Nothing, "state"))
            Assert.True(rdcOut.Success, rdcOut.ErrorInfo)
            Assert.Equal(baPlain, rdcOut.ReportData)

            Dim lsQueries As New List(Of String) From {"SELECT id, name FROM customers"}
            Dim baPreview() As Byte = xpr.PreviewReportMan(lsQueries, TEMPLATE, sErr, 300, 420, 0, Nothing, Nothing, rep.BuildDefaultReportValues(), 0, 0)
            ' Carries the same arguments as the plain preview call above, without sErr.
            Dim rpc As New XPressReports.ReportPreviewDataContract(lsQueries, TEMPLATE, 300, 420, 0, Nothing, Nothing, rep.BuildDefaultReportValues(), 0, 0)
            Dim rpcOut As XPressReports.ReportPreviewDataContract = xpr.EndPreviewReportManAsync(xpr.BeginPreviewReportManAsync(rpc, Nothing, Nothing))
            Assert.True(rpcOut.Success, rpcOut.ErrorInfo)
            Assert.Equal(baPreview, rpcOut.ReportImageData)

            Dim sSQL As String = "SELECT name FROM customers ORDER BY id"
            Dim dtPlain As DataTable = xpr.GetDataTableBySQLFromAppDB(sSQL, sErr)
            Dim gdc As XPressReports.GetDataTableBySQLFromAppDBDataContract = xpr.EndGetDataTableBySQLFromAppDBAsync(
                xpr.BeginGetDataTableBySQLFromAppDBAsync(New XPressReports.GetDataTableBySQLFromAppDBDataContract(sSQL), Nothing, Nothing))
            ' Rows are compared by their first column only.
            Assert.Equal(dtPlain.Rows.Cast(Of DataRow).Select(Function(r) r(0)), gdc.DTResult.Rows.Cast(Of DataRow).Select(Function(r) r(0)))

            ' Failures: what the plain call reports, or a fault where it throws.
            rdc = New XPressReports.ReportDataContract With {.Report = Nothing, .XPRReportValues = rep.BuildDefaultReportValues()}
            ' A missing report gives Success False with the plain call's message.
            rdcOut = xpr.EndGenerateReportAsync(xpr.BeginGenerateReportAsync(rdc, Nothing, Nothing))
            Assert.False(rdcOut.Success)
            Assert.Equal("No Report Available", rdcOut.ErrorInfo)
            gdc = xpr.EndGetDataTableBySQLFromAppDBAsync(xpr.BeginGetDataTableBySQLFromAppDBAsync(New XPressReports.GetDataTableBySQLFromAppDBDataContract("SELECT * FROM nowhere"), Nothing, Nothing))
            ' A failing query leaves DTResult as Nothing, and the error in sErr names the table.
            Assert.Null(gdc.DTResult)
            Assert.Contains("nowhere", gdc.sErr)
            rdc = New XPressReports.ReportDataContract With {.Report = rep, .XPRReportValues = Nothing}
            ' Missing report values raise a FaultException from End instead of returning a failed
            ' contract.
            Assert.Throws(Of ServiceModel.FaultException)(Sub() xpr.EndGenerateReportAsync(xpr.BeginGenerateReportAsync(rdc, Nothing, Nothing)))
            xpr.ShutdownXPressReports()
        End Using
    End Sub

End Class
