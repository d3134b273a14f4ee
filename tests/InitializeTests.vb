''' <summary>
''' Checks that a service created on fresh test databases builds all eight report tables, and that a
''' second service on the same databases keeps existing rows: a section added through the first
''' service, shut down before the second starts, is still listed.
''' </summary>
Public Class InitializeTests

    Private Shared ReadOnly ReportTables() As String = {"xpr_reports", "xpr_filters", "xpr_reports_filters", "xpr_report_sections",
        "xpr_files", "xpr_settings", "xpr_scheduled_reports", "xpr_scheduled_reports_filters"}

    <Fact>
    Public Sub InitializeCreatesTablesAndKeepsRowsOnASecondRun()
        Using dbs As New TestDatabases()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            ' sqlite_master lists the database's tables, so the schema is read directly rather
            ' than through service methods.
            Dim dt As DataTable = xpr.GetDataTableBySQL("SELECT name FROM sqlite_master WHERE type='table'", Nothing, Nothing, sErr)
            Dim lsTables As List(Of String) = dt.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("name"))).ToList()
            For Each sTable As String In ReportTables
                Assert.Contains(sTable, lsTables)
            Next
            Dim iSection As Integer = -1
            Assert.True(xpr.AddSection("Kept", 1, iSection, sErr), sErr)
            xpr.ShutdownXPressReports()

            Dim xprAgain As XPressReports.XPressReports = dbs.NewService()
            Assert.Contains(xprAgain.GetListOfSections(sErr), Function(s) s.ID = iSection)
            xprAgain.ShutdownXPressReports()
        End Using
    End Sub

End Class
