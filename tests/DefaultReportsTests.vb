Imports XPR = XPressReports

''' <summary>
''' Migrations at initialize, and default reports: exported as SQL, taken in by InitializeXPressReports of
''' another reports database, and rewritten when the service changes them.
''' </summary>
Public Class DefaultReportsTests

    ''' <summary>
    ''' Joins the first column of every result row with commas. A one-row result therefore compares
    ''' as plain text, and an empty result gives "".
    ''' </summary>
    Private Shared Function Scalar(xpr As XPR.XPressReports, sSQL As String) As String
        Dim dt As DataTable = ReportsDbTests.Query(xpr, sSQL)
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(dr) Convert.ToString(dr(0))))
    End Function

    <Fact>
    Public Sub MigrationsRunOnANewDatabaseAndNotAgain()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            ' A fresh reports database is expected to store dbVersion 17 after initialization.
            Assert.Equal("17", Scalar(xpr, "SELECT value FROM xpr_settings WHERE name = 'dbVersion'"))
            Dim sErr As String = ""
            Dim iSection As Integer
            Assert.True(xpr.AddSection("Hidden", 1, iSection, sErr), sErr)
            ' Hiding every section directly in the table makes it visible if the migration that
            ' shows sections runs again.
            xpr.ExecuteNonQuery("UPDATE xpr_report_sections SET visible = 0", sErr)
            ReportsDbTests.SaveReport(xpr, "Kept", iSection, -1, ReportsDbTests.Items())
            ' Shutting down and creating a new service runs initialization again on the same
            ' database files.
            xpr.ShutdownXPressReports()

            ' Migration 3 empties xpr_reports and 6 shows every section: neither runs again.
            xpr = dbs.NewService()
            Assert.Equal("Kept", Scalar(xpr, "SELECT name FROM xpr_reports"))
            Assert.Equal("0", Scalar(xpr, "SELECT CAST(visible AS INTEGER) FROM xpr_report_sections"))
            Assert.Equal("17", Scalar(xpr, "SELECT value FROM xpr_settings WHERE name = 'dbVersion'"))
            xpr.ShutdownXPressReports()

            ' From a stored version of 5, the later ones run.
            xpr.ExecuteNonQuery("UPDATE xpr_settings SET value = '5' WHERE name = 'dbVersion'", sErr)
            xpr = dbs.NewService()
            ' Only migrations above the stored 5 run, so the one that shows every section sets
            ' visible back to 1, and the version is written as 17 again.
            Assert.Equal("1", Scalar(xpr, "SELECT CAST(visible AS INTEGER) FROM xpr_report_sections"))
            Assert.Equal("17", Scalar(xpr, "SELECT value FROM xpr_settings WHERE name = 'dbVersion'"))
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    ''' <summary>
    ''' Builds a source report with a section, a template file and two filters, marks every row
    ''' default at version 1, and exports. A second database initialized from the two files must
    ''' then hold the same report.
    ''' </summary>
    <Fact>
    Public Sub ExportedDefaultsAreInsertedUpdatedByVersionAndMarkedDeleted()
        Using src As New TestDatabases(), dst As New TestDatabases()
            Dim xpr As XPR.XPressReports = src.NewService()
            Dim sErr As String = ""
            Dim iSection As Integer
            Assert.True(xpr.AddSection("Stock", 1, iSection, sErr), sErr)
            Dim iFile As Integer = ReportsDbTests.NewFile(xpr, "stock.rep", "<Report><DataInfo Alias=""MAIN"" SQL=""SELECT 1""/></Report>")
            Dim iA As Integer = ReportsDbTests.NewFilter(xpr, "Area"), iB As Integer = ReportsDbTests.NewFilter(xpr, "Bin")
            ' Filters are given as Bin then Area; the destination must keep that order.
            Dim iRep As Integer = ReportsDbTests.SaveReport(xpr, "Stock list", iSection, iFile, ReportsDbTests.Items(iB, iA))
            For Each sTable As String In {"xpr_report_sections", "xpr_files", "xpr_filters", "xpr_reports", "xpr_reports_filters"}
                xpr.ExecuteNonQuery("UPDATE " & sTable & " SET is_default = 1, version = 1", sErr)
            Next
            Dim sReports As String = Path.Combine(src.Folder, "defaults.sql"), sFiles As String = Path.Combine(src.Folder, "default_files.sql")
            ' With Nothing as the report list, the result text counts one exported report; the
            ' template name and the report name land in separate files.
            Dim sResult As String = xpr.SQLExport(Nothing, True, sReports, sFiles, sErr)
            Assert.Contains("1 Reports Exported", sResult)
            Assert.Contains("stock.rep", File.ReadAllText(sFiles))
            Assert.Contains("Stock list", File.ReadAllText(sReports))

            ' Creating the destination service with the two exported files takes the defaults in
            ' during initialization.
            Dim xprDst As XPR.XPressReports = dst.NewService(sReports, sFiles)
            Dim rep As XPR.ReportInformation = xprDst.LoadReportByName("Stock list", sErr)
            Assert.Equal("Stock", xprDst.LoadSection(rep.parent_section_id, sErr).name)
            Assert.Equal("stock.rep", rep.reportman_filename)
            Assert.Contains("SELECT 1", rep.file_data)
            Assert.Equal({"Bin", "Area"}, rep.liFilters.Select(Function(f) f.filter.name))
            xprDst.ShutdownXPressReports()

            ' A higher version updates its row, an equal one leaves the local row, a row gone from the files is marked deleted.
            xprDst.ExecuteNonQuery("UPDATE xpr_files SET file_data = '<Report/>'", sErr)
            ' Only the report rows move to version 2, so the destination is expected to update the
            ' title.
            xpr.ExecuteNonQuery("UPDATE xpr_reports SET title = 'Stock v2', version = 2", sErr)
            xpr.ExecuteNonQuery("UPDATE xpr_files SET file_data = '<Other/>'", sErr)
            ' Deleting Area in the source removes it from the next export, so the destination must
            ' drop it from both the report's filters and the filter list.
            Assert.True(xpr.DeleteFilter(iA, sErr), sErr)
            ' Exporting again overwrites the same two files before a new destination service reads
            ' them.
            xpr.SQLExport(Nothing, True, sReports, sFiles, sErr)
            xprDst = dst.NewService(sReports, sFiles)
            rep = xprDst.LoadReportByName("Stock list", sErr)
            Assert.Equal("Stock v2", rep.title)
            Assert.Equal("<Report/>", rep.file_data)
            Assert.Equal({"Bin"}, rep.liFilters.Select(Function(f) f.filter.name))
            Assert.Equal({"Bin"}, xprDst.GetFiltersList(sErr).Select(Function(i) i.Text))
            ' The update keeps one report row instead of adding a second.
            Assert.Equal("1", Scalar(xprDst, "SELECT COUNT(*) FROM xpr_reports"))
        End Using
    End Sub

    ''' <summary>
    ''' With a default-changes flag set, service calls that change default rows must rewrite the
    ''' default files. A second database initialized from those files must then load the report.
    ''' </summary>
    <Fact>
    Public Sub ServiceChangesRewriteTheDefaultFilesWhenDefaultChangesAreAllowed()
        Using dbs As New TestDatabases(), dst As New TestDatabases()
            Dim sReports As String = Path.Combine(dbs.Folder, "defaults.sql"), sFiles As String = Path.Combine(dbs.Folder, "default_files.sql")
            ' Both default files exist but are empty when the service starts.
            File.WriteAllText(sReports, "")
            File.WriteAllText(sFiles, "")
            Dim xpr As XPR.XPressReports = dbs.NewService(sReports, sFiles, True)
            Dim sErr As String = ""
            Dim iSection As Integer
            Assert.True(xpr.AddSection("Early", 1, iSection, sErr), sErr)
            ' Before the flag is set, adding a section leaves the reports file unchanged.
            Assert.Equal("", File.ReadAllText(sReports))

            ' The flag is a member of the IXPressReports interface, so it is set through a cast to
            ' that interface.
            CType(xpr, XPR.IXPressReports).g_bAllowDefaultReportChanges = True
            Using tv As New System.Windows.Forms.TreeView()
                ' The node key is the section id as text and the node text is the section name, as
                ' UpdateAllSectionOrders reads them.
                tv.Nodes.Add(iSection.ToString(), "Early")
                Assert.True(xpr.UpdateAllSectionOrders(tv.Nodes, sErr), sErr)
            End Using
            Dim iFile As Integer = -1
            ' iFile receives the new file's id. The file row itself is marked default at version
            ' 1.
            Assert.True(xpr.SaveNewOrClonedFile(New List(Of String) From {"name", "file_data", "is_default", "version"}, New List(Of Object) From {"f.rep", "<Report/>", True, 1}, sErr, iFile), sErr)
            Dim iFilter As Integer = ReportsDbTests.NewFilter(xpr, "Region")
            ReportsDbTests.SaveReport(xpr, "Regions", iSection, iFile, ReportsDbTests.Items(iFilter), New List(Of String) From {"is_default", "version"}, New List(Of Object) From {True, 1})
            Dim sWritten As String = File.ReadAllText(sReports)
            ' The written script holds the report name and the filter name as double-quoted text.
            Assert.Contains("""Regions""", sWritten)
            Assert.Contains("""Region""", sWritten)
            Assert.Contains("f.rep", File.ReadAllText(sFiles))

            Dim rep As XPR.ReportInformation = dst.NewService(sReports, sFiles).LoadReportByName("Regions", sErr)
            Assert.Equal("f.rep", rep.reportman_filename)
            Assert.Equal({"Region"}, rep.liFilters.Select(Function(f) f.filter.name))
        End Using
    End Sub

    ''' <summary>
    ''' Exports one selected report whose names and template contain apostrophes. Running the two
    ''' scripts on another database must recreate it with that text unchanged.
    ''' </summary>
    <Fact>
    Public Sub ASelectionExportsItsOwnSectionAndQuotedTextThatImports()
        Using src As New TestDatabases(), dst As New TestDatabases()
            Dim xpr As XPR.XPressReports = src.NewService()
            Dim sErr As String = ""
            Dim iMine, iOther As Integer
            Assert.True(xpr.AddSection("Mine", 1, iMine, sErr), sErr)
            Assert.True(xpr.AddSection("Other", 2, iOther, sErr), sErr)
            Dim iFile As Integer = ReportsDbTests.NewFile(xpr, "o'neil.rep", "<Report><Title>O'Neil's</Title></Report>")
            Dim iRep As Integer = ReportsDbTests.SaveReport(xpr, "Bob's list", iMine, iFile, ReportsDbTests.Items(ReportsDbTests.NewFilter(xpr, "Bob's area")))
            ReportsDbTests.SaveReport(xpr, "Theirs", iOther, -1, ReportsDbTests.Items())
            Dim sReports As String = Path.Combine(src.Folder, "export.sql"), sFiles As String = Path.Combine(src.Folder, "export_files.sql")
            ' Only the selected report is exported, so the Theirs report and its section Other are
            ' left out.
            xpr.SQLExport(New List(Of Integer) From {iRep}, True, sReports, sFiles, sErr)

            ' The scripts run on another reports database.
            Dim xprDst As XPR.XPressReports = dst.NewService()
            ' The files script runs before the reports script. Each result is only checked to be
            ' non-negative, with the error text shown otherwise.
            Assert.True(xprDst.ExecuteNonQuery(File.ReadAllText(sFiles), sErr) >= 0, sErr)
            Assert.True(xprDst.ExecuteNonQuery(File.ReadAllText(sReports), sErr) >= 0, sErr)
            Dim rep As XPR.ReportInformation = xprDst.LoadReportByName("Bob's list", sErr)
            ' The destination ends up with just the section of the selected report.
            Assert.Equal({"Mine"}, xprDst.GetListOfSections(sErr).Select(Function(i) i.Text))
            Assert.Equal("Mine", xprDst.LoadSection(rep.parent_section_id, sErr).name)
            Assert.Equal({"Bob's area"}, rep.liFilters.Select(Function(f) f.filter.name))
            ' The template arrives exactly as stored, apostrophes included.
            Assert.Equal("<Report><Title>O'Neil's</Title></Report>", rep.file_data)
        End Using
    End Sub

    ''' <summary>
    ''' Makes the destination's section table reject new rows, then takes in the exported defaults.
    ''' The call must fail and leave the destination's own default section in place.
    ''' </summary>
    <Fact>
    Public Sub AFailedDefaultInsertLeavesTheLocalDefaultsAsTheyWere()
        Using src As New TestDatabases(), dst As New TestDatabases()
            Dim sErr As String = ""
            Dim iSection As Integer
            Dim sReports As String = Path.Combine(src.Folder, "defaults.sql"), sFiles As String = Path.Combine(src.Folder, "default_files.sql")
            Dim xpr As XPR.XPressReports = src.NewService()
            Assert.True(xpr.AddSection("New", 1, iSection, sErr), sErr)
            xpr.ExecuteNonQuery("UPDATE xpr_report_sections SET is_default = 1, version = 1", sErr)
            xpr.SQLExport(Nothing, True, sReports, sFiles, sErr)

            ' A default section of its own, in a table that takes no new rows (it lacks a column).
            Dim xprDst As XPR.XPressReports = dst.NewService()
            Assert.True(xprDst.AddSection("Old", 1, iSection, sErr), sErr)
            xprDst.ExecuteNonQuery("UPDATE xpr_report_sections SET is_default = 1, version = 1", sErr)
            Assert.True(xprDst.ExecuteNonQuery("ALTER TABLE xpr_report_sections DROP COLUMN application_id", sErr) >= 0, sErr)
            ' A separate cDbReports on the altered database runs the default import directly and
            ' must report failure.
            Assert.False(New XPR.cDbReports(dst.ReportsConnString, TestDatabases.SQLITE, False).CreateAndUpdateOrRemoveDefaultReports(sReports, sFiles, sErr))
            ' Old is still the only undeleted section, so New was not added and Old was not marked
            ' deleted.
            Assert.Equal("Old", Scalar(xprDst, "SELECT name FROM xpr_report_sections WHERE deleted_at IS NULL"))
        End Using
    End Sub

End Class
