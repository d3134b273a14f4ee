Imports XPR = XPressReports
Imports Enums = XPressReports.modXPressReportsEnums

''' <summary>
''' Report definitions, filters, sections, template files, scheduled report records and settings, kept in the
''' reports database through an XPressReports service.
''' </summary>
Public Class ReportsDbTests

    ''' <summary>
    ''' Creates a filter whose replace name is the name in braces and whose default value is "d"
    ''' followed by the name, and returns the new id that CreateFilter hands back through its last
    ''' argument; on failure the assertion shows sErr.
    ''' </summary>
    Friend Shared Function NewFilter(xpr As XPR.XPressReports, sName As String) As Integer
        Dim sErr As String = ""
        Dim iID As Integer = -1
        Dim fil As New XPR.XPRFilter With {.name = sName, .replace_name = "{" & sName & "}", .uses_query = False, .default_value = "d" & sName}
        Assert.True(xpr.CreateFilter(fil, sErr, iID), sErr)
        Return iID
    End Function

    ''' <summary>
    ''' Builds the list that report saves take: one ItemWithID per id, with the text "f" plus the id
    ''' and the id as a string, kept in the given order, which becomes the order of the report's
    ''' filters.
    ''' </summary>
    Friend Shared Function Items(ParamArray aiIDs() As Integer) As List(Of Ralvaria.Forms.ItemWithID)
        Return aiIDs.Select(Function(i) New Ralvaria.Forms.ItemWithID("f" & i, i.ToString())).ToList()
    End Function

    ''' <summary>
    ''' Saves a new report with fixed values (title is the name plus " title", query SELECT 1,
    ''' engine type 1, which GetReportType gives back as ReportManager) and returns its id; lsMore
    ''' and loMore are appended side by side, so they go together and must have equal lengths.
    ''' </summary>
    Friend Shared Function SaveReport(xpr As XPR.XPressReports, sName As String, iSection As Integer, iFile As Integer, lFilters As List(Of Ralvaria.Forms.ItemWithID),
                                      Optional lsMore As List(Of String) = Nothing, Optional loMore As List(Of Object) = Nothing) As Integer
        Dim sErr As String = ""
        Dim iID As Integer = -1
        Dim lsFields As New List(Of String) From {"name", "title", "sql_query", "report_engine_type", "parent_section_id", "file_id"}
        Dim loData As New List(Of Object) From {sName, sName & " title", "SELECT 1", 1, iSection, iFile}
        ' The single-line If puts both AddRange calls under the one condition.
        If lsMore IsNot Nothing Then lsFields.AddRange(lsMore) : loData.AddRange(loMore)
        Assert.True(CBool(xpr.SaveNewOrClonedReport(lsFields, loData, sErr, iID, lFilters)), sErr)
        Return iID
    End Function

    ''' <summary>
    ''' Stores a template file with the given name and contents and returns its new id.
    ''' </summary>
    Friend Shared Function NewFile(xpr As XPR.XPressReports, sName As String, sData As String) As Integer
        Dim sErr As String = ""
        Dim iID As Integer = -1
        Assert.True(xpr.SaveNewOrClonedFile(New List(Of String) From {"name", "file_data"}, New List(Of Object) From {sName, sData}, sErr, iID), sErr)
        Return iID
    End Function

    ''' <summary>
    ''' Runs raw SQL through the service and fails the test with the service's message when no table
    ''' comes back.
    ''' </summary>
    Friend Shared Function Query(xpr As XPR.XPressReports, sSQL As String) As DataTable
        Dim sErr As String = ""
        Dim dt As DataTable = xpr.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        Assert.True(dt IsNot Nothing, sErr)
        Return dt
    End Function

    ''' <summary>
    ''' Reads one column of every row as strings; Convert.ToString turns DBNull into "", so null
    ''' values compare as empty strings.
    ''' </summary>
    Private Shared Function Column(dt As DataTable, sName As String) As List(Of String)
        Return dt.Rows.Cast(Of DataRow).Select(Function(dr) Convert.ToString(dr(sName))).ToList()
    End Function

    <Fact>
    Public Sub ReportsAreSavedLoadedListedMovedAndDeleted()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            Dim iShown, iHidden As Integer
            Assert.True(xpr.AddSection("Shown", 1, iShown, sErr), sErr)
            Assert.True(xpr.AddSection("Hidden", 2, iHidden, sErr), sErr)
            ' Visibility is set with a direct UPDATE, which makes Hidden the only invisible
            ' section.
            xpr.ExecuteNonQuery("UPDATE xpr_report_sections SET visible = 0 WHERE id = " & iHidden, sErr)
            Dim iFile As Integer = NewFile(xpr, "sales.rep", "<Report/>")
            Dim iA As Integer = NewFilter(xpr, "A"), iB As Integer = NewFilter(xpr, "B")
            ' The filters are given as B then A, the reverse of creation, so the load below shows
            ' that a report keeps the list's order and not id order.
            Dim iRep As Integer = SaveReport(xpr, "Sales", iShown, iFile, Items(iB, iA))
            Dim iOther As Integer = SaveReport(xpr, "Other", iHidden, iFile, Items())

            Dim rep As XPR.ReportInformation = xpr.LoadReport(iRep, sErr)
            Assert.Equal("Sales title", rep.title)
            Assert.Equal("<Report/>", rep.file_data)
            ' reportman_filename is the name of the template file that the report's file_id points
            ' to.
            Assert.Equal("sales.rep", rep.reportman_filename)
            Assert.Equal({iB, iA}, rep.liFilters.Select(Function(f) f.filter_id))
            Assert.Equal({"B", "A"}, rep.liFilters.Select(Function(f) f.filter.name))
            Assert.Equal(iRep, xpr.LoadReportByName("Sales", sErr).id)
            ' The report list follows the order in which the two reports were saved.
            Assert.Equal({"Sales", "Other"}, xpr.GetReportsList(sErr).Select(Function(i) i.Text))
            Assert.Equal(Enums.ReportEngine.ReportManager, xpr.GetReportType(iRep, sErr))
            Assert.True(xpr.VerifyReportmanFileDataExists(iRep, sErr))

            ' Only reports of visible sections; the template's data comes along when asked for.
            Dim lVisible As List(Of XPR.ReportInformation) = xpr.GetVisibleReports(True, "", sErr)
            Assert.Equal({iRep}, lVisible.Select(Function(r) r.id))
            Assert.Equal("<Report/>", lVisible(0).file_data)
            ' Moving Other into the visible section makes it visible; the id list is then
            ' comma-separated text, and a space after the comma still matches both ids.
            Assert.True(xpr.SaveReportToSection(iOther, iShown, sErr), sErr)
            ' Sorted because only the set of returned reports is checked here, not its order.
            Assert.Equal({iRep, iOther}, xpr.GetVisibleReports(False, iRep & ", " & iOther, sErr).Select(Function(r) r.id).OrderBy(Function(i) i))
            Assert.Equal({iOther}, xpr.GetVisibleReports(False, iOther.ToString(), sErr).Select(Function(r) r.id))

            Assert.True(xpr.DeleteReport(iRep, sErr), sErr)
            ' A deleted report loads as an object with id -1 rather than Nothing, and none of its
            ' filter links is left with deleted_at still null.
            Assert.Equal(-1, xpr.LoadReport(iRep, sErr).id)
            Assert.Equal({"Other"}, xpr.GetReportsList(sErr).Select(Function(i) i.Text))
            Assert.Equal(0, Query(xpr, "SELECT id FROM xpr_reports_filters WHERE deleted_at IS NULL AND report_id = " & iRep).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateReportOrdersFiltersByTheListAndMarksDroppedLinksDeleted()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            Dim iA As Integer = NewFilter(xpr, "A"), iB As Integer = NewFilter(xpr, "B"), iC As Integer = NewFilter(xpr, "C")
            ' -1 for both section and file saves a report tied to neither.
            Dim iRep As Integer = SaveReport(xpr, "R", -1, -1, Items(iA, iB))

            ' C, B replaces A, B: B's link stays, C's is added, and A's row is kept but given a
            ' deleted_at time.
            Assert.True(xpr.UpdateReport(New List(Of String) From {"title"}, New List(Of Object) From {"Changed"}, iRep, sErr, Items(iC, iB)), sErr)
            Dim rep As XPR.ReportInformation = xpr.LoadReport(iRep, sErr)
            Assert.Equal("Changed", rep.title)
            Assert.Equal({iC, iB}, rep.liFilters.Select(Function(f) f.filter_id))
            ' filter_index is renumbered from 0 in the list's order.
            Assert.Equal({0, 1}, rep.liFilters.Select(Function(f) f.filter_index))
            Dim dtDropped As DataTable = Query(xpr, "SELECT filter_id FROM xpr_reports_filters WHERE deleted_at IS NOT NULL AND report_id = " & iRep)
            Assert.Equal({iA.ToString()}, Column(dtDropped, "filter_id"))

            ' A dropped filter taken back revives its own link, in its new place.
            Assert.True(xpr.UpdateReport(New List(Of String) From {"title"}, New List(Of Object) From {"Again"}, iRep, sErr, Items(iA, iC)), sErr)
            Assert.Equal({iA, iC}, xpr.LoadReport(iRep, sErr).liFilters.Select(Function(f) f.filter_id))
            ' Three link rows in all (A, B and C, counting marked ones) shows that taking A back
            ' reused its old row instead of adding a fourth.
            Assert.Equal(3, Query(xpr, "SELECT id FROM xpr_reports_filters WHERE report_id = " & iRep).Rows.Count)

            ' UpdateIndicies puts a filter at the index given for it.
            Dim htOrder As New Hashtable From {{0, iC}, {1, iA}}
            ' The Hashtable maps each index to a filter id; 0 to C and 1 to A swaps the pair
            ' loaded above.
            Assert.True(xpr.UpdateIndicies(htOrder, iRep, sErr), sErr)
            Assert.Equal({iC, iA}, xpr.LoadReport(iRep, sErr).liFilters.Select(Function(f) f.filter_id))
            ' and leaves no connection open: no open file of this process is the reports database.
            Dim psi As New Diagnostics.ProcessStartInfo("find", "/proc/" & Diagnostics.Process.GetCurrentProcess().Id & "/fd -lname " & Path.Combine(dbs.Folder, "reports.db3")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Using p As Diagnostics.Process = Diagnostics.Process.Start(psi)
                Assert.Equal("", p.StandardOutput.ReadToEnd())
            End Using

            ' An empty list drops every link.
            Assert.True(xpr.UpdateReport(New List(Of String) From {"title"}, New List(Of Object) From {"None"}, iRep, sErr, Items()), sErr)
            ' With every link marked deleted, loading gives an empty filter list rather than
            ' Nothing.
            Assert.Empty(xpr.LoadReport(iRep, sErr).liFilters)
        End Using
    End Sub

    <Fact>
    Public Sub VisibleReportsAndReportTypeAnswerForMissingOrBadIds()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            Dim iSection As Integer
            Assert.True(xpr.AddSection("S", 1, iSection, sErr), sErr)
            Dim iRep As Integer = SaveReport(xpr, "R", iSection, -1, Items())
            ' A list that holds anything but ids gives an empty result even though it starts with
            ' a valid id, and xpr_reports is still there for the next line to find the report.
            Assert.Empty(xpr.GetVisibleReports(False, iRep & ",1;DROP TABLE xpr_reports", sErr))
            Assert.Equal({iRep}, xpr.GetVisibleReports(False, iRep.ToString(), sErr).Select(Function(r) r.id))
            ' An id with no report gives Unknown rather than an error.
            Assert.Equal(Enums.ReportEngine.Unknown, xpr.GetReportType(iRep + 100, sErr))
            ' False because this report was saved with file -1 and so has no template data.
            Assert.False(xpr.VerifyReportmanFileDataExists(iRep, sErr))
            ' A name that matches no report loads an object with id -1.
            Assert.Equal(-1, xpr.LoadReportByName("None", sErr).id)
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateNamesAreRefusedWithTheirMessage()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            SaveReport(xpr, "Twice", -1, -1, Items())
            Dim iID As Integer = -1
            Dim lsFields As New List(Of String) From {"name"}
            ' A second report with the same name is refused, sErr holds exactly the message below,
            ' and the list still has a single report.
            Assert.False(CBool(xpr.SaveNewOrClonedReport(lsFields, New List(Of Object) From {"Twice"}, sErr, iID, Items())))
            Assert.Equal("Report name Twice already exists.", sErr)
            Assert.Single(xpr.GetReportsList(sErr))

            Dim iA As Integer = NewFilter(xpr, "A"), iB As Integer = NewFilter(xpr, "B")
            sErr = ""
            ' Filters use the same "Report name ... already exists." text, and CreateFilter is
            ' called here without the id argument.
            Assert.False(xpr.CreateFilter(New XPR.XPRFilter With {.name = "A"}, sErr))
            Assert.Equal("Report name A already exists.", sErr)
            Dim filB As XPR.XPRFilter = xpr.LoadFilter(iB, sErr)
            filB.name = "A"
            ' Renaming B to an existing filter's name is refused too, and B's stored name stays as
            ' it was.
            Assert.False(xpr.UpdateFilter(filB, sErr))
            Assert.Equal("B", xpr.LoadFilter(iB, sErr).name)

            Dim iFile As Integer = NewFile(xpr, "t.rep", "<Report/>")
            Dim iAgain As Integer = -1
            sErr = ""
            ' A file with a name already in use is refused, and iAgain receives the id of the file
            ' that holds that name.
            Assert.False(xpr.SaveNewOrClonedFile(New List(Of String) From {"name", "file_data"}, New List(Of Object) From {"t.rep", "x"}, sErr, iAgain))
            Assert.Equal("Report name t.rep already exists.", sErr)
            Assert.Equal(iFile, iAgain)
        End Using
    End Sub

    <Fact>
    Public Sub FiltersAreCreatedUpdatedListedAndDeleted()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            ' B is created before A, so the id order and the name order are opposite, which tells
            ' the orderings of the lists below apart.
            Dim iB As Integer = NewFilter(xpr, "B"), iA As Integer = NewFilter(xpr, "A")
            Dim fil As XPR.XPRFilter = xpr.LoadFilter(iA, sErr)
            Assert.Equal("{A}", fil.replace_name)
            fil.description = "Customers"
            fil.uses_query = True
            fil.query = "SELECT id, name FROM customers"
            Assert.True(xpr.UpdateFilter(fil, sErr), sErr)
            fil = xpr.LoadFilter(iA, sErr)
            Assert.Equal("Customers", fil.description)
            Assert.True(fil.uses_query)
            Assert.Equal("SELECT id, name FROM customers", fil.query)

            Assert.Equal(2, xpr.GetAllFilterInfo(sErr).Count)
            ' GetListOfFilters gives "name:replace_name" texts with B first, as created, while
            ' GetFiltersList puts A's id first, in name order.
            Assert.Equal({"B:{B}", "A:{A}"}, xpr.GetListOfFilters(sErr).Select(Function(i) i.Text))
            Assert.Equal({iA, iB}, xpr.GetFiltersList(sErr).Select(Function(i) i.ID))
            Assert.Equal({"A"}, xpr.GetListOfFiltersFromIDs(New List(Of Integer) From {iA}, sErr).Select(Function(f) f.name))

            Assert.True(xpr.DeleteFilter(iB, sErr), sErr)
            ' A deleted filter loads as Nothing, unlike reports, which load with id -1.
            Assert.Null(xpr.LoadFilter(iB, sErr))
            Assert.Equal({iA}, xpr.GetFiltersList(sErr).Select(Function(i) i.ID))
        End Using
    End Sub

    <Fact>
    Public Sub SectionsAreAddedUpdatedOrderedAndRemoved()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            Dim iX, iY, iZ As Integer
            Assert.True(xpr.AddSection("X", 1, iX, sErr), sErr)
            Assert.True(xpr.AddSection("Y", 2, iY, sErr), sErr)
            Assert.True(xpr.AddSection("Z", 3, iZ, sErr), sErr)
            ' UpdateSection takes name, id and sort order, while AddSection takes name, sort order
            ' and an id out.
            Assert.True(xpr.UpdateSection("W", iX, 4, sErr), sErr)
            Dim sec As XPR.XPRReportSection = xpr.LoadSection(iX, sErr)
            Assert.Equal("W", sec.name)
            Assert.Equal(4, sec.sort_order)
            ' The section list keeps the order in which the sections were added, even though W now
            ' has the highest sort order.
            Assert.Equal({"W", "Y", "Z"}, xpr.GetListOfSections(sErr).Select(Function(i) i.Text))
            xpr.ExecuteNonQuery("UPDATE xpr_report_sections SET visible = 0 WHERE id = " & iY, sErr)
            ' GetVisibleSections orders by sort_order (Z at 3, W at 4); True leaves out the hidden
            ' Y, and False includes it.
            Assert.Equal({"Z", "W"}, xpr.GetVisibleSections(True, sErr).Select(Function(s) s.name))
            Assert.Equal({"Y", "Z", "W"}, xpr.GetVisibleSections(False, sErr).Select(Function(s) s.name))

            ' The tree's order becomes the sort order.
            Using tv As New System.Windows.Forms.TreeView()
                ' Each node's key is a section id as text; UpdateAllSectionOrders gives each
                ' section its node's position, so Z, X, Y becomes the new order.
                For Each iID As Integer In {iZ, iX, iY}
                    tv.Nodes.Add(iID.ToString(), "n" & iID)
                Next
                Assert.True(xpr.UpdateAllSectionOrders(tv.Nodes, sErr), sErr)
            End Using
            Assert.Equal({"Z", "W", "Y"}, xpr.GetVisibleSections(False, sErr).Select(Function(s) s.name))

            ' DeleteSection takes the id as a number and RemoveSection takes it as text; after
            ' either, the section is gone from later lists.
            Assert.True(xpr.DeleteSection(iZ, sErr), sErr)
            Assert.True(xpr.RemoveSection(iY.ToString(), sErr), sErr)
            ' A deleted section loads as Nothing.
            Assert.Null(xpr.LoadSection(iZ, sErr))
            Assert.Equal({"W"}, xpr.GetListOfSections(sErr).Select(Function(i) i.Text))
        End Using
    End Sub

    <Fact>
    Public Sub TemplateFilesAreSavedLoadedListedAndDeleted()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            ' b.rep is stored first and so gets the lower id; both lists below still put a.rep
            ' first, ordered by name and not by id.
            Dim iB As Integer = NewFile(xpr, "b.rep", "<Report><Title>B</Title></Report>")
            Dim iA As Integer = NewFile(xpr, "a.rep", "<Report/>")
            ' LoadFile returns a Hashtable keyed by column name.
            Dim ht As Hashtable = xpr.LoadFile(iB, sErr)
            Assert.Equal("b.rep", ht("name"))
            Assert.Equal("<Report><Title>B</Title></Report>", ht("file_data"))
            Assert.Equal({"a.rep", "b.rep"}, xpr.GetListOfFiles(sErr).Select(Function(i) i.Text))
            Assert.Equal({iA, iB}, xpr.GetFileList(sErr).Select(Function(i) i.ID))
            Assert.True(xpr.DeleteFile(iB, sErr), sErr)
            ' A deleted file loads as an empty Hashtable, not Nothing.
            Assert.Empty(xpr.LoadFile(iB, sErr))
            Assert.Equal({iA}, xpr.GetFileList(sErr).Select(Function(i) i.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ScheduledReportRecordsAreCreatedLoadedUpdatedAndDeleted()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            Dim iA As Integer = NewFilter(xpr, "A"), iB As Integer = NewFilter(xpr, "B")
            Dim iRep As Integer = SaveReport(xpr, "R", -1, -1, Items(iA, iB))
            Dim sr As New XPR.ScheduledReport(xpr) With {.report_id = iRep, .name = "Nightly", .report_alert_type = 1, .report_alert_data = dbs.Folder,
                .timespan_type = Enums.DATE_RANGES.LAST_WEEK, .send_empty_report = True}
            ' Each ScheduledReportFilter is built from the filter's name and id, the value as
            ' text, the report id and the service.
            sr.liScheduledReportFilters.Add(New XPR.ScheduledReportFilter("A", iA, "7", iRep, xpr))
            Dim iSR As Integer = -1
            Assert.True(xpr.CreateScheduledReport(sr, sErr, iSR), sErr)

            Dim srLoaded As XPR.ScheduledReport = xpr.LoadScheduledReport(iSR, sErr)
            Assert.Equal("Nightly", srLoaded.name)
            ' Loading fills report from report_id and each filter row's filter.filter from its
            ' filter id, so names come back through those linked records.
            Assert.Equal(iRep, srLoaded.report.id)
            Assert.Equal(Enums.DATE_RANGES.LAST_WEEK, srLoaded.timespan_type)
            Assert.True(srLoaded.send_empty_report)
            Dim srf As XPR.ScheduledReportFilter = Assert.Single(srLoaded.liScheduledReportFilters)
            Assert.Equal("7", srf.value)
            Assert.Equal("A", srf.filter.filter.name)
            ' These databases have no holidays table, so the holiday list comes back empty rather
            ' than Nothing.
            Assert.Empty(srLoaded.liHolidays)
            Assert.Equal({"Nightly"}, xpr.GetScheduledReportsList(sErr).Select(Function(i) i.Text))

            ' The new list replaces the old: A's row is marked deleted, B's is added.
            srLoaded.name = "Weekly"
            srLoaded.liScheduledReportFilters.Clear()
            srLoaded.liScheduledReportFilters.Add(New XPR.ScheduledReportFilter("B", iB, "9", iRep, xpr))
            Assert.True(xpr.UpdateScheduledReport(srLoaded, sErr), sErr)
            srLoaded = xpr.LoadScheduledReport(iSR, sErr)
            Assert.Equal("Weekly", srLoaded.name)
            Assert.Equal({"B:9"}, srLoaded.liScheduledReportFilters.Select(Function(f) f.filter.filter.name & ":" & f.value))
            ' Updating with an empty list marks every remaining row deleted, so the load gives an
            ' empty list.
            srLoaded.liScheduledReportFilters.Clear()
            Assert.True(xpr.UpdateScheduledReport(srLoaded, sErr), sErr)
            Assert.Empty(xpr.LoadScheduledReport(iSR, sErr).liScheduledReportFilters)

            ' False records a failure with its message and True a success; the failure message
            ' survives the later success call, and the success time is no earlier than the failure
            ' time.
            Assert.True(xpr.UpdateScheduledReportErrorTimes(iSR, False, "no rows"))
            Assert.True(xpr.UpdateScheduledReportErrorTimes(iSR, True, ""))
            srLoaded = xpr.LoadScheduledReport(iSR, sErr)
            Assert.Equal("no rows", srLoaded.last_report_failure_error_message)
            Assert.True(srLoaded.last_report_failure > Date.MinValue AndAlso srLoaded.last_report_success >= srLoaded.last_report_failure)

            ' After deletion the record is gone from the list and loads with id -1.
            Assert.True(xpr.DeleteScheduledReport(iSR, sErr), sErr)
            Assert.Empty(xpr.GetScheduledReportsList(sErr))
            Assert.Equal(-1, xpr.LoadScheduledReport(iSR, sErr).id)
        End Using
    End Sub

    <Fact>
    Public Sub ScheduledReportLoadsTheHolidaysTableWhenThereIsOne()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            Dim iRep As Integer = SaveReport(xpr, "R", -1, -1, Items())
            Dim iSR As Integer = -1
            Assert.True(xpr.CreateScheduledReport(New XPR.ScheduledReport(xpr) With {.report_id = iRep, .name = "S"}, sErr, iSR), sErr)
            ' The service creates no holidays table, so the test builds one with the columns the
            ' loader reads; ExecuteNonQuery returns the number of rows affected, 1 for each
            ' insert.
            Assert.True(xpr.ExecuteNonQuery("CREATE TABLE holidays (id INTEGER PRIMARY KEY, name TEXT, start_date TICKS, end_date TICKS, repeat_yearly BOOLEAN, description TEXT, deleted_at TICKS)", sErr) >= 0, sErr)
            Assert.True(xpr.ExecuteNonQuery("INSERT INTO holidays (name, start_date, end_date, repeat_yearly) VALUES ('New Year', '2025-01-01', '2025-01-01 23:59:59', 1)", sErr) = 1, sErr)
            ' This row has deleted_at set and is left out, so exactly one holiday loads.
            Assert.True(xpr.ExecuteNonQuery("INSERT INTO holidays (name, deleted_at) VALUES ('Gone', '2024-01-01')", sErr) = 1, sErr)
            Dim hol As XPR.Holiday = Assert.Single(xpr.LoadScheduledReport(iSR, sErr).liHolidays)
            Assert.Equal("New Year", hol.name)
            ' The stored start text loads as a Date at midnight.
            Assert.Equal(New Date(2025, 1, 1), hol.start_date)
            Assert.True(hol.repeat_yearly)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreWrittenByTheServiceAndBySettersAndReadBack()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            ' The mail settings are written in one call; a separate cXPRSettings on its own
            ' cDbReports then reads them from the database, so they are not just held in the
            ' service.
            xpr.UpdateEmailSettings("smtp.local", "acct", "pw", "2525", "from@local", "admin@local", 1, 2, 3, 4)
            Dim settings As New XPR.cXPRSettings(New XPR.cDbReports(dbs.ReportsConnString, TestDatabases.SQLITE, False))
            Assert.Equal("smtp.local", settings.SmtpServer)
            ' The port is passed as text and read back as an Integer.
            Assert.Equal(2525, settings.SmtpPort)
            Assert.Equal("admin@local", settings.SmtpAdminEmailAddress)
            ' The last four arguments come back, in order, as authentication method,
            ' authentication option, SSL startup mode and security protocol.
            Assert.Equal({1, 2, 3, 4}, {settings.SmtpAuthenticationMethod, settings.SmtpAuthenticationOption, settings.SmtpSslStartupMode, settings.SmtpSecurityProtocol})

            ' With WaitToUpdateDB not set, each setter writes at once, which the new instance
            ' below shows by reading the values back.
            settings.ReportLocation = dbs.Folder
            settings.GenerationMode = Enums.GenerationModes.Print
            settings.ExportIncludeFilters = False
            Dim reread As New XPR.cXPRSettings(New XPR.cDbReports(dbs.ReportsConnString, TestDatabases.SQLITE, False))
            Assert.Equal(dbs.Folder, reread.ReportLocation)
            Assert.Equal(Enums.GenerationModes.Print, CType(reread.GenerationMode, XPR.modXPressReportsEnums.GenerationModes))
            Assert.False(reread.ExportIncludeFilters)
            ' The password written by UpdateEmailSettings is still read after the later setters,
            ' so the two kinds of writes sit side by side.
            Assert.Equal("pw", reread.SmtpPassword)
        End Using
    End Sub

    <Fact>
    Public Sub SettersWaitForSaveAllSettingsWhileWaitToUpdateDBIsSet()
        Using dbs As New TestDatabases()
            ' The service is created only so that it builds the reports database; its return value
            ' is not used.
            dbs.NewService()
            Dim db As New XPR.cDbReports(dbs.ReportsConnString, TestDatabases.SQLITE, False)
            Dim settings As New XPR.cXPRSettings(db)
            settings.SmtpServer = "first"
            ' Once WaitToUpdateDB is True, setters change only this instance, and other instances
            ' on the same database still read the old values.
            settings.WaitToUpdateDB = True
            settings.SmtpServer = "second"
            settings.SwitchOnSuccessfulQuery = False
            Assert.Equal("first", New XPR.cXPRSettings(db).SmtpServer)
            Assert.True(New XPR.cXPRSettings(db).SwitchOnSuccessfulQuery)
            ' SaveAllSettings writes the held values and then sets WaitToUpdateDB back to False.
            settings.SaveAllSettings()
            Assert.False(settings.WaitToUpdateDB)
            Assert.Equal("second", New XPR.cXPRSettings(db).SmtpServer)
            Assert.False(New XPR.cXPRSettings(db).SwitchOnSuccessfulQuery)
            ' A save after the earlier immediate write updates the smtp_server row in place
            ' instead of adding a second one.
            Assert.Equal(1, db.GetDataTableBySQL("SELECT id FROM xpr_settings WHERE name = 'smtp_server'").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DefaultValuesTakeTheFirstSortingOption()
        ' Nothing is cast to the interface so that this constructor is chosen; default values are
        ' built without any database.
        Dim rep As New XPR.ReportInformation(CType(Nothing, XPR.IcDbReports))
        Assert.Equal("", rep.BuildDefaultReportValues().sorting_value)
        ' sorting_options holds lines split by carriage returns, each "label|value"; the default
        ' takes the value of the first line, and "" when there are no options.
        rep.sorting_options = "Name|name asc" & Chr(13) & "Date|date desc"
        Assert.Equal("name asc", rep.BuildDefaultReportValues().sorting_value)
    End Sub

    <Fact>
    Public Sub FailedWritesAreReportedAndLeaveNoPartialChanges()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            Dim iA As Integer = NewFilter(xpr, "A")
            Dim iRep As Integer = SaveReport(xpr, "R", -1, -1, Items(iA))
            ' Without a filter list the filters cannot be saved, and the row change goes back with them.
            Assert.False(xpr.UpdateReport(New List(Of String) From {"title"}, New List(Of Object) From {"Changed"}, iRep, sErr, Nothing))
            Assert.Equal("R title", xpr.LoadReport(iRep, sErr).title)
            ' A scheduled report whose filter list is Nothing fails to save and leaves no record;
            ' a literal -1 is passed for the id since it is not read afterwards.
            Assert.False(xpr.CreateScheduledReport(New XPR.ScheduledReport(xpr) With {.report_id = iRep, .liScheduledReportFilters = Nothing}, sErr, -1))
            Assert.Empty(xpr.GetScheduledReportsList(sErr))

            ' A section that is not there stops the ordering, and the sections before it keep theirs.
            Dim iX As Integer
            Assert.True(xpr.AddSection("X", 5, iX, sErr), sErr)
            Using tv As New System.Windows.Forms.TreeView()
                tv.Nodes.Add(iX.ToString(), "X")
                ' The second node's key is an id 100 above X's, which no section has here.
                tv.Nodes.Add((iX + 100).ToString(), "Gone")
                Assert.False(xpr.UpdateAllSectionOrders(tv.Nodes, sErr))
            End Using
            Assert.Equal(5, xpr.LoadSection(iX, sErr).sort_order)

            ' Tables that refuse the writes: xpr_filters without a column, no xpr_reports_filters.
            Dim fil As XPR.XPRFilter = xpr.LoadFilter(iA, sErr)
            ' Without data_type in xpr_filters, UpdateFilter's write fails.
            Assert.True(xpr.ExecuteNonQuery("ALTER TABLE xpr_filters DROP COLUMN data_type", sErr) >= 0, sErr)
            Assert.False(xpr.UpdateFilter(fil, sErr))
            ' With xpr_reports_filters gone, saving a report that has a filter fails, and the
            ' report row is not kept either, so the list still holds only R.
            Assert.True(xpr.ExecuteNonQuery("DROP TABLE xpr_reports_filters", sErr) >= 0, sErr)
            Assert.False(CBool(xpr.SaveNewOrClonedReport(New List(Of String) From {"name"}, New List(Of Object) From {"New"}, sErr, -1, Items(iA))))
            Assert.Equal({"R"}, xpr.GetReportsList(sErr).Select(Function(i) i.Text))
        End Using
    End Sub

    <Fact>
    Public Sub WritesToAReportsDatabaseThatCannotBeOpenedFail()
        Using dbs As New TestDatabases()
            ' The path lies in a folder that does not exist, so the connection cannot be opened.
            Dim db As New XPR.cDbReports("Data Source=" & Path.Combine(dbs.Folder, "missing", "reports.db3"), TestDatabases.SQLITE, False)
            Dim sErr As String = ""
            ' Each write gives False here instead of throwing; only SaveAllSettings, at the end,
            ' throws.
            Assert.False(db.UpdateReport(New List(Of String) From {"title"}, New List(Of Object) From {"T"}, 1, sErr, Items()))
            Assert.False(db.CreateScheduledReport(New XPR.ScheduledReport(db), sErr, -1))
            Assert.False(db.UpdateScheduledReport(New XPR.ScheduledReport(db) With {.id = 1}, sErr))
            ' Call lets a method be invoked on a New expression as a statement.
            Assert.ThrowsAny(Of Exception)(Sub() Call New XPR.cXPRSettings(db).SaveAllSettings())
        End Using
    End Sub

End Class
