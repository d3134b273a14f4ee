Imports XPressReports

''' <summary>
''' Scheduled reports: the timer, run now with file, e-mail and print alerts, the status recorded, holidays and
''' excluded ranges, and the dates that reach the report's SQL.
''' </summary>
Public Class ScheduledReportTests

    ''' <summary>
    ''' The quoted placeholders are returned as four text columns; RunDates reads them from the
    ''' first data row and joins columns 0 and 1 into the start, and columns 2 and 3 into the end,
    ''' so the test sees exactly the values the service put into the SQL.
    ''' </summary>
    Private Const DATES_SQL As String = "SELECT '@StartDate' AS sd, '@StartTime' AS st, '@EndDate' AS ed, '@EndTime' AS et"

    ''' <summary>A report saved through the service, loaded back with its file data.</summary>
    Private Shared Function NewReport(xpr As XPressReports.XPressReports, sName As String, sSQL As String, engine As ReportEngine, fileType As OUTPUTMODES, Optional iFileId As Integer = -1) As ReportInformation
        ' lsFields and loData are parallel lists: the name at index i is saved with the value at
        ' index i. The engine and file type are stored as their integer values.
        Dim lsFields As New List(Of String) From {"name", "title", "sql_query", "report_engine_type", "report_file_type"}
        Dim loData As New List(Of Object) From {sName, sName, sSQL, CInt(engine), CInt(fileType)}
        ' file_id is added only for a positive id, so the default of -1 saves a report with no
        ' template file.
        If iFileId > 0 Then
            lsFields.Add("file_id")
            loData.Add(iFileId)
        End If
        Dim sErr As String = ""
        Dim iId As Integer = -1
        ' sErr carries the service's message into the failure text. iId receives the new report's
        ' id, and the report is then loaded back so callers see the stored fields.
        Assert.True(CBool(xpr.SaveNewOrClonedReport(lsFields, loData, sErr, iId, New List(Of Ralvaria.Forms.ItemWithID))), sErr)
        Return xpr.LoadReport(iId, sErr)
    End Function

    Private Shared Function SalesReport(dbs As TestDatabases, xpr As XPressReports.XPressReports, Optional sSQL As String = "SELECT id, amount FROM sales ORDER BY id") As ReportInformation
        ' The table is created if missing, emptied and refilled, so every call leaves exactly the
        ' rows (1,10) and (2,20), even when several reports share one database.
        dbs.ExecuteOnApp("CREATE TABLE IF NOT EXISTS sales (id INTEGER PRIMARY KEY, amount INTEGER)", "DELETE FROM sales", "INSERT INTO sales VALUES (1, 10), (2, 20)")
        ' The Guid suffix keeps report names distinct when one test builds several sales reports.
        Return NewReport(xpr, "Sales " & Guid.NewGuid().ToString("N"), sSQL, ReportEngine.GridView, OUTPUTMODES.CSV)
    End Function

    ''' <summary>A scheduled report built as a client builds it, saved when bSave.</summary>
    Private Shared Function NewSchedule(xpr As XPressReports.XPressReports, rep As ReportInformation, alert As ReportAlertTypes, sAlertData As String, Optional sInterval As String = "", Optional bSave As Boolean = True) As ScheduledReport
        ' Nothing is passed for the report values; the local-time test passes an XPRReportValues
        ' in that position instead.
        Dim sr As New ScheduledReport("Scheduled " & rep.name, rep, Nothing, alert, xpr)
        sr.report_alert_data = sAlertData
        ' The run date fills {0}, and the tests expect the service to append the .csv extension,
        ' giving "Sales_" plus the yyyyMMdd date plus ".csv".
        sr.report_alert_filename = "Sales_{0:yyyyMMdd}"
        sr.interval = sInterval
        If bSave Then
            Dim sErr As String = ""
            Dim iId As Integer = -1
            ' Only a saved schedule gets an id. Unsaved ones are either created later by the
            ' caller or run directly with RunReportNow.
            Assert.True(xpr.CreateScheduledReport(sr, sErr, iId), sErr)
            Assert.True(iId > 0)
        End If
        Return sr
    End Function

    Private Shared Function Folder(dbs As TestDatabases, sName As String) As String
        ' The trailing separator lets callers append a file name by plain concatenation, as the
        ' run-now and RunDates code do.
        Return Directory.CreateDirectory(Path.Combine(dbs.Folder, sName)).FullName & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Polls every 100 ms until the folder holds at least iCount files or the timeout passes. It
    ''' never throws on timeout and returns whatever is there, so callers assert on the count
    ''' themselves.
    ''' </summary>
    Private Shared Function WaitForFiles(sFolder As String, iCount As Integer, Optional iTimeoutMs As Integer = 20000) As String()
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        While Directory.GetFiles(sFolder).Length < iCount AndAlso sw.ElapsedMilliseconds < iTimeoutMs
            Threading.Thread.Sleep(100)
        End While
        Return Directory.GetFiles(sFolder)
    End Function

    ''' <summary>A six-field cron expression for the second iSeconds from now.</summary>
    Private Shared Function CronIn(iSeconds As Integer) As String
        ' The fields are second, minute and hour of local time, with the rest wildcards. For
        ' example, 5 seconds from 14:03:58 gives "3 4 14 * * *".
        Dim t As Date = Now.AddSeconds(iSeconds)
        Return t.Second & " " & t.Minute & " " & t.Hour & " * * *"
    End Function

    Private Shared Sub AssertRecent(d As Date)
        ' The window is measured on UtcNow, from two minutes before to one minute after, so a
        ' recorded stamp of Date.MinValue or one far off fails.
        Assert.InRange(d, DateTime.UtcNow.AddMinutes(-2), DateTime.UtcNow.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub TheTimerRunsAScheduledReportLoadedAtInitialization()
        Using dbs As New TestDatabases()
            Dim sOut As String = Folder(dbs, "out")
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            ' Two expressions are joined by a semicolon. The five-field one fires only at midnight
            ' on 1 January, so the file here comes from the six-field one, five seconds ahead.
            Dim sr As ScheduledReport = NewSchedule(xpr, SalesReport(dbs, xpr), ReportAlertTypes.ALERT_FILE, sOut, "0 0 1 1 *;" & CronIn(5))
            ' The first service is shut down after saving, so the second one can only find the
            ' schedule by loading it from the database at initialization.
            xpr.ShutdownXPressReports()

            Dim xprAgain As XPressReports.XPressReports = dbs.NewService()
            Dim asFiles() As String = WaitForFiles(sOut, 1)
            Assert.Equal({"Sales_" & Now.ToString("yyyyMMdd") & ".csv"}, asFiles.Select(Function(f) Path.GetFileName(f)).ToArray())
            ' The success stamp is written after the file appears, so the pause gives the service
            ' time to record it.
            Threading.Thread.Sleep(500)
            AssertRecent(xprAgain.LoadScheduledReport(sr.id).last_report_success)
            xprAgain.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub UpdateAndDeleteRebuildTheJobsAndShutdownStopsThem()
        Using dbs As New TestDatabases()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim rep As ReportInformation = SalesReport(dbs, xpr)
            Dim sOut As String = Folder(dbs, "out")
            ' The schedule is saved with a yearly expression, then changed to fire every second. A
            ' file in sOut proves UpdateScheduledReport replaced the job. The HHmmss name makes
            ' each second's run a new file, so counts can be compared.
            Dim sr As ScheduledReport = NewSchedule(xpr, rep, ReportAlertTypes.ALERT_FILE, sOut, "0 0 1 1 *")
            sr.report_alert_filename = "{0:HHmmss}"
            sr.interval = "* * * * * *"
            Dim sErr As String = ""
            Assert.True(xpr.UpdateScheduledReport(sr, sErr), sErr)
            Assert.NotEmpty(WaitForFiles(sOut, 1))

            Assert.True(xpr.DeleteScheduledReport(sr.id, sErr), sErr)
            ' The first pause lets a run already under way finish before the count is taken. A
            ' further 2.5 s with no new file shows the deleted job no longer fires.
            Threading.Thread.Sleep(1500)
            Dim iAfterDelete As Integer = Directory.GetFiles(sOut).Length
            Threading.Thread.Sleep(2500)
            Assert.Equal(iAfterDelete, Directory.GetFiles(sOut).Length)

            Dim sOut2 As String = Folder(dbs, "out2")
            ' The schedule is built unsaved and then created directly, and sr2.id receives the new
            ' id through CreateScheduledReport's id argument.
            Dim sr2 As ScheduledReport = NewSchedule(xpr, rep, ReportAlertTypes.ALERT_FILE, sOut2, "* * * * * *", False)
            sr2.report_alert_filename = "{0:HHmmss}"
            Assert.True(xpr.CreateScheduledReport(sr2, sErr, sr2.id), sErr)
            Assert.NotEmpty(WaitForFiles(sOut2, 1))
            xpr.ShutdownXPressReports()
            ' As after the delete, a settling pause is followed by a second count, which must
            ' match to show shutdown stopped the every-second job.
            Threading.Thread.Sleep(1500)
            Dim iAfterShutdown As Integer = Directory.GetFiles(sOut2).Length
            Threading.Thread.Sleep(2500)
            Assert.Equal(iAfterShutdown, Directory.GetFiles(sOut2).Length)
        End Using
    End Sub

    <Fact>
    Public Sub RunNowWritesTheFileAndRecordsSuccess()
        Using dbs As New TestDatabases()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim sOut As String = Folder(dbs, "out")
            Dim sr As ScheduledReport = NewSchedule(xpr, SalesReport(dbs, xpr), ReportAlertTypes.ALERT_FILE, sOut)
            Dim sErr As String = ""
            Assert.True(xpr.RunScheduledReportNow(sr.id, sErr), sErr)
            Dim sFile As String = sOut & "Sales_" & Now.ToString("yyyyMMdd") & ".csv"
            ' The expected text is exact: a header from the column names, then each row, with
            ' every line ending in CRLF, including the last.
            Assert.Equal("id,amount" & vbCrLf & "1,10" & vbCrLf & "2,20" & vbCrLf, File.ReadAllText(sFile))
            Dim srLoaded As ScheduledReport = xpr.LoadScheduledReport(sr.id)
            AssertRecent(srLoaded.last_report_success)
            ' Date.MinValue here means no failure was ever recorded.
            Assert.Equal(Date.MinValue, srLoaded.last_report_failure)

            ' An unsaved scheduled report runs the same way.
            File.Delete(sFile)
            ' The unsaved run writes the same file name, which is why the file is deleted first;
            ' File.Exists then proves this run wrote it.
            Dim srUnsaved As ScheduledReport = NewSchedule(xpr, sr.report, ReportAlertTypes.ALERT_FILE, sOut, "", False)
            Assert.True(xpr.RunReportNow(srUnsaved, sErr), sErr)
            Assert.True(File.Exists(sFile))
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub AnEmailAlertSendsTheReportAsAnAttachment()
        Using dbs As New TestDatabases(), smtp As New SmtpReceiver()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            ' The SMTP host is loopback on the receiver's port, with a sender address; the
            ' remaining arguments are empty strings and zeros.
            xpr.UpdateEmailSettings("127.0.0.1", "", "", smtp.Port.ToString(), "reports@example.test", "", 0, 0, 0, 0)
            ' For an e-mail alert, the alert data is a semicolon-separated recipient list, and
            ' both addresses are expected as recipients in this order.
            Dim sr As ScheduledReport = NewSchedule(xpr, SalesReport(dbs, xpr), ReportAlertTypes.ALERT_EMAIL, "boss@example.test;clerk@example.test")
            Dim sErr As String = ""
            Assert.True(xpr.RunScheduledReportNow(sr.id, sErr), sErr)
            Dim msg As SmtpReceiver.Message = Assert.Single(smtp.Messages)
            Assert.Equal({"boss@example.test", "clerk@example.test"}, msg.Recipients.ToArray())
            Assert.Contains("Subject: " & sr.name, msg.Data)
            Assert.Contains("Sales_" & Now.ToString("yyyyMMdd") & ".csv", msg.Data)
            ' The raw message must carry the schedule name as subject, the dated CSV name, and the
            ' Base64 of the CSV's ASCII bytes as the attachment body.
            Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("id,amount" & vbCrLf & "1,10" & vbCrLf & "2,20" & vbCrLf)), msg.Data)
            AssertRecent(xpr.LoadScheduledReport(sr.id).last_report_success)
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub FailuresAreRecordedWithTheirMessage()
        Using dbs As New TestDatabases(), smtp As New SmtpReceiver()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            xpr.UpdateEmailSettings("127.0.0.1", "", "", smtp.Port.ToString(), "reports@example.test", "", 0, 0, 0, 0)
            Dim sErr As String = ""
            ' The SQL matches no rows, so the run returns False, records "No Data Available" with
            ' a recent failure stamp, and leaves the success stamp unset.
            Dim srEmpty As ScheduledReport = NewSchedule(xpr, SalesReport(dbs, xpr, "SELECT * FROM sales WHERE id < 0"), ReportAlertTypes.ALERT_FILE, Folder(dbs, "out"))
            Assert.False(xpr.RunScheduledReportNow(srEmpty.id, sErr))
            Dim srLoaded As ScheduledReport = xpr.LoadScheduledReport(srEmpty.id)
            AssertRecent(srLoaded.last_report_failure)
            Assert.Equal("No Data Available", srLoaded.last_report_failure_error_message)
            Assert.Equal(Date.MinValue, srLoaded.last_report_success)

            ' With Refuse set, the receiver answers with this line, and its text must reach the
            ' recorded failure message.
            smtp.Refuse = "550 5.7.1 Relaying denied here"
            Dim srMail As ScheduledReport = NewSchedule(xpr, SalesReport(dbs, xpr), ReportAlertTypes.ALERT_EMAIL, "boss@example.test")
            sErr = ""
            Assert.False(xpr.RunScheduledReportNow(srMail.id, sErr))
            Assert.Contains("Relaying denied here", xpr.LoadScheduledReport(srMail.id).last_report_failure_error_message)
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub APrintAlertPrintsTheReport()
        Using dbs As New TestDatabases()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            dbs.ExecuteOnApp("CREATE TABLE sales (id INTEGER PRIMARY KEY, amount INTEGER)", "INSERT INTO sales VALUES (1, 10), (2, 20)")
            Dim sErr As String = ""
            Dim iFile As Integer = -1
            Dim sTemplate As String = "<Report><Title>{PARAMTITLE}</Title><DataInfo Alias=""MAIN"" SQL=""SELECT 1""/><Param Alias=""PARAMTITLE"" Value=""""/></Report>"
            ' The template is saved as a file record, and its id becomes the report's file_id, so
            ' the ReportManager engine renders from it.
            Assert.True(xpr.SaveNewOrClonedFile(New List(Of String) From {"name", "file_data"}, New List(Of Object) From {"sales.rep", sTemplate}, sErr, iFile), sErr)
            Dim rep As ReportInformation = NewReport(xpr, "Printed sales", "SELECT id, amount FROM sales", ReportEngine.ReportManager, OUTPUTMODES.PDF, iFile)
            ' The default printer's settings, as a client's print dialog gives them (Mono leaves Duplex at 0, no such value).
            Dim ps As New Drawing.Printing.PrinterSettings() With {.Duplex = Drawing.Printing.Duplex.Default}
            ' The serialized settings string is the schedule's alert data for this alert type.
            Dim sPrinter As String = XPressReports.XPressReports.SerializePrintSettings(ps)
            Assert.False(String.IsNullOrEmpty(sPrinter))
            Dim sr As ScheduledReport = NewSchedule(xpr, rep, ReportAlertTypes.ALERT_EMAILFILE, sPrinter)

            Dim sPdf As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
            Directory.CreateDirectory(sPdf)
            ' Files already in the PDF folder are counted first, so the wait below looks for one
            ' more, with a longer 30 s limit.
            Dim iBefore As Integer = Directory.GetFiles(sPdf).Length
            Assert.True(xpr.RunScheduledReportNow(sr.id, sErr), sErr)
            Assert.Equal("", sErr)
            Assert.True(WaitForFiles(sPdf, iBefore + 1, 30000).Length > iBefore, "no print job arrived in " & sPdf)
            AssertRecent(xpr.LoadScheduledReport(sr.id).last_report_success)
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub AHolidayOrAnExcludedRangeStopsTheRun()
        Using dbs As New TestDatabases()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            ' The holidays table as the hosting product keeps it in the reports database.
            Assert.True(xpr.ExecuteNonQuery("CREATE TABLE holidays (id INTEGER PRIMARY KEY, name VARCHAR(255), description VARCHAR(255), start_date TICKS, end_date TICKS, repeat_yearly BOOLEAN DEFAULT 0 NOT NULL, created_at TICKS, updated_at TICKS, deleted_at TICKS)", sErr) >= 0, sErr)
            Dim lsFields As New List(Of String) From {"name", "start_date", "end_date", "deleted_at"}
            ' "Feast" runs from yesterday to midday tomorrow, so it covers today. "Gone" also
            ' covers today but has deleted_at set, and only "Feast" is expected to be loaded, so
            ' deleted holidays are left out.
            Assert.True(xpr.InsertRecord(lsFields, New List(Of Object) From {"Feast", Today.AddDays(-1), Today.AddDays(1).AddHours(12), DBNull.Value}, "holidays", sErr:=sErr), sErr)
            Assert.True(xpr.InsertRecord(lsFields, New List(Of Object) From {"Gone", Today, Today, Now}, "holidays", sErr:=sErr), sErr)
            Dim rep As ReportInformation = SalesReport(dbs, xpr)
            Dim sOut As String = Folder(dbs, "out")

            Dim srHoliday As ScheduledReport = NewSchedule(xpr, rep, ReportAlertTypes.ALERT_FILE, sOut, "", False)
            srHoliday.apply_holidays = True
            Assert.True(xpr.CreateScheduledReport(srHoliday, sErr, srHoliday.id), sErr)
            Assert.Equal({"Feast"}, xpr.LoadScheduledReport(srHoliday.id).liHolidays.Select(Function(h) h.name).ToArray())
            ' The run is refused with the holiday's name in both sErr and the stored failure
            ' message, and no file is written.
            Assert.False(xpr.RunScheduledReportNow(srHoliday.id, sErr))
            Assert.Contains("Holiday - Feast", sErr)
            Assert.Contains("Holiday - Feast", xpr.LoadScheduledReport(srHoliday.id).last_report_failure_error_message)
            Assert.Empty(Directory.GetFiles(sOut))

            Dim srExcluded As ScheduledReport = NewSchedule(xpr, rep, ReportAlertTypes.ALERT_FILE, sOut, "", False)
            srExcluded.exclude_timeframe_enabled = True
            ' The excluded range ends today, so today falls inside it and the run is refused. The
            ' range used for srRuns, from tomorrow to three days ahead, does not include today.
            srExcluded.exclude_timeframe_start_date = Today.AddDays(-3)
            srExcluded.exclude_timeframe_end_date = Today
            Assert.True(xpr.CreateScheduledReport(srExcluded, sErr, srExcluded.id), sErr)
            Assert.False(xpr.RunScheduledReportNow(srExcluded.id, sErr))
            Assert.StartsWith("This Date Range is Excluded", sErr)
            Assert.Empty(Directory.GetFiles(sOut))

            ' Without apply_holidays and outside its excluded range the same report runs.
            Dim srRuns As ScheduledReport = NewSchedule(xpr, rep, ReportAlertTypes.ALERT_FILE, sOut, "", False)
            srRuns.exclude_timeframe_enabled = True
            srRuns.exclude_timeframe_start_date = Today.AddDays(1)
            srRuns.exclude_timeframe_end_date = Today.AddDays(3)
            Assert.True(xpr.CreateScheduledReport(srRuns, sErr, srRuns.id), sErr)
            Assert.True(xpr.RunScheduledReportNow(srRuns.id, sErr), sErr)
            ' Exactly one file, because the two refused runs wrote nothing.
            Assert.Single(Directory.GetFiles(sOut))
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    ''' <summary>Runs the dates report once and gives the start and end that reached its SQL.</summary>
    Private Shared Function RunDates(xpr As XPressReports.XPressReports, sr As ScheduledReport, sOut As String, bSaved As Boolean) As Date()
        Dim sErr As String = ""
        ' A fixed name lets the output path be known, and the file is deleted after reading so
        ' each call reads only its own output.
        sr.report_alert_filename = "dates"
        If bSaved Then
            Assert.True(xpr.CreateScheduledReport(sr, sErr, sr.id), sErr)
            Assert.True(xpr.RunScheduledReportNow(sr.id, sErr), sErr)
        Else
            Assert.True(xpr.RunReportNow(sr, sErr), sErr)
        End If
        ' Index 1 skips the CSV header row.
        Dim asValues() As String = File.ReadAllLines(sOut & "dates.csv")(1).Split(","c)
        File.Delete(sOut & "dates.csv")
        ' The date and time columns are joined with a space and parsed in the invariant culture.
        Return {Date.Parse(asValues(0) & " " & asValues(1), Globalization.CultureInfo.InvariantCulture),
                Date.Parse(asValues(2) & " " & asValues(3), Globalization.CultureInfo.InvariantCulture)}
    End Function

    <Fact>
    Public Sub NamedRangesReachTheSQL()
        Using dbs As New TestDatabases()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim sOut As String = Folder(dbs, "out")
            Dim rep As ReportInformation = NewReport(xpr, "Dates", DATES_SQL, ReportEngine.GridView, OUTPUTMODES.CSV)
            Dim d As Date = Today
            ' (DayOfWeek + 6) Mod 7 counts the days since Monday. Sunday is 0, which gives 6 days
            ' back; Monday is 1, which gives 0.
            Dim dMonday As Date = d.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7))
            Dim dFirst As New Date(d.Year, d.Month, 1)
            Dim expected As New Dictionary(Of DATE_RANGES, Date()) From {
                {DATE_RANGES.TODAY, {d, d}},
                {DATE_RANGES.YESTERDAY, {d.AddDays(-1), d.AddDays(-1)}},
                {DATE_RANGES.CURRENT_WEEK, {dMonday, d}},
                {DATE_RANGES.LAST_WEEK, {dMonday.AddDays(-7), dMonday.AddDays(-1)}},
                {DATE_RANGES.CURRENT_MONTH, {dFirst, d}},
                {DATE_RANGES.LAST_MONTH, {dFirst.AddMonths(-1), dFirst.AddDays(-1)}},
                {DATE_RANGES.CURRENT_YEAR, {New Date(d.Year, 1, 1), d}}}
            For Each kv As KeyValuePair(Of DATE_RANGES, Date()) In expected
                Dim sr As ScheduledReport = NewSchedule(xpr, rep, ReportAlertTypes.ALERT_FILE, sOut, "", False)
                sr.timespan_type = kv.Key
                Dim adRun() As Date = RunDates(xpr, sr, sOut, False)
                ' The end runs to the last second of the end day. For YESTERDAY, the end is
                ' yesterday plus one day minus one second, which is yesterday at 23:59:59.
                Assert.Equal({kv.Value(0), kv.Value(1).AddDays(1).AddSeconds(-1)}, adRun)
            Next
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub CustomRangesReachTheSQLRelativeOrFixed()
        Using dbs As New TestDatabases()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim sOut As String = Folder(dbs, "out")
            Dim rep As ReportInformation = NewReport(xpr, "Dates", DATES_SQL, ReportEngine.GridView, OUTPUTMODES.CSV)
            ' Saved ten days ago at noon: from seven days before that at 08:00 to the day before at 18:00.
            Dim dSaved As Date = Today.AddDays(-10).AddHours(12)
            Dim NewCustom = Function(bRelativeDate As Boolean, bRelativeTime As Boolean) As ScheduledReport
                                Dim sr As ScheduledReport = NewSchedule(xpr, rep, ReportAlertTypes.ALERT_FILE, sOut, "", False)
                                sr.timespan_type = DATE_RANGES.CUSTOM_RANGE
                                sr.timespan_custom_is_relative_date = bRelativeDate
                                sr.timespan_custom_is_relative_time = bRelativeTime
                                sr.timespan_custom_relative_now = dSaved
                                ' From dSaved, the start is 7 days 4 hours earlier (day -17 at
                                ' 08:00) and the end is 18 hours earlier (day -11 at 18:00). The
                                ' relative date-and-time case applies these spans to now.
                                sr.timespan_custom_relative_start = dSaved.AddDays(-7).Date.AddHours(8)
                                sr.timespan_custom_relative_end = dSaved.AddDays(-1).Date.AddHours(18)
                                Return sr
                            End Function

            ' Relative by date: the same days back from today, at the saved clock times.
            Assert.Equal({Today.AddDays(-7).AddHours(8), Today.AddDays(-1).AddHours(18)}, RunDates(xpr, NewCustom(True, False), sOut, True))

            ' Relative by date and time: the same spans back from now.
            Dim dBefore As Date = Now.AddSeconds(-1)
            Dim adRun() As Date = RunDates(xpr, NewCustom(True, True), sOut, True)
            Dim dAfter As Date = Now.AddSeconds(1)
            ' dBefore and dAfter bracket the run with a one-second margin, and each bound is
            ' shifted back by the same span as the start or end.
            Assert.InRange(adRun(0), dBefore - New TimeSpan(7, 4, 0, 0), dAfter - New TimeSpan(7, 4, 0, 0))
            Assert.InRange(adRun(1), dBefore - New TimeSpan(18, 0, 0), dAfter - New TimeSpan(18, 0, 0))

            ' Fixed: the saved dates themselves.
            Assert.Equal({dSaved.AddDays(-7).Date.AddHours(8), dSaved.AddDays(-1).Date.AddHours(18)}, RunDates(xpr, NewCustom(False, False), sOut, True))
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub ARangeSavedFromEnteredValuesRunsInTheServersLocalTime()
        ' TZ is saved and then replaced. ClearCachedData makes TimeZoneInfo read the new zone, and
        ' the Finally block restores the old value and clears the cache again.
        Dim sTZ As String = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo") ' a server nine hours ahead of UTC
        TimeZoneInfo.ClearCachedData()
        Try
            Using dbs As New TestDatabases()
                Dim xpr As XPressReports.XPressReports = dbs.NewService()
                Dim sOut As String = Folder(dbs, "out")
                Dim rep As ReportInformation = NewReport(xpr, "Dates", DATES_SQL, ReportEngine.GridView, OUTPUTMODES.CSV)
                ' The dates and the clock times are given in separate fields: start on day -7 at
                ' 08:00, end on day -1 at 18:00.
                Dim rv As New XPRReportValues With {.timespan_type = DATE_RANGES.CUSTOM_RANGE, .start_date = Today.AddDays(-7), .start_time = Today.AddHours(8),
                    .end_date = Today.AddDays(-1), .end_time = Today.AddHours(18)}
                Dim sr As New ScheduledReport("Entered", rep, rv, ReportAlertTypes.ALERT_FILE, xpr) With {.report_alert_data = sOut, .timespan_custom_is_relative_time = True}
                Dim adRun() As Date = RunDates(xpr, sr, sOut, True)
                ' One minute of slack is allowed. The expected values are the entered local times
                ' themselves, with no nine-hour shift.
                Assert.InRange(adRun(0), Today.AddDays(-7).AddHours(8), Today.AddDays(-7).AddHours(8).AddMinutes(1))
                Assert.InRange(adRun(1), Today.AddDays(-1).AddHours(18), Today.AddDays(-1).AddHours(18).AddMinutes(1))
                xpr.ShutdownXPressReports()
            End Using
        Finally
            Environment.SetEnvironmentVariable("TZ", sTZ)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

End Class
