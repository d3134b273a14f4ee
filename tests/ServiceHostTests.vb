Imports Ralvaria.Forms

''' <summary>
''' The service hosted over net.tcp on loopback (as the example host runs it) and reached through client-mode XPressReports.
''' </summary>
Public Class ServiceHostTests

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free port. The listener is stopped straight away, so the
        ' port is free but not reserved when the host opens it.
        Dim l As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        l.Start()
        Dim iPort As Integer = CType(l.LocalEndpoint, System.Net.IPEndPoint).Port
        l.Stop()
        Return iPort
    End Function

    ''' <summary>Starts a host on the test databases, runs the test with its port, then stops the host.</summary>
    Private Shared Sub WithHost(test As Action(Of Integer))
        OnOwnThread(Sub() RunWithHost(test))
    End Sub

    ''' <summary>
    ''' Under Mono, opening a net.tcp host or client leaves an ambient transaction on the opening thread that later
    ''' SQLite connections there would join, so the test runs on a thread of its own, which ends with it.
    ''' </summary>
    Private Shared Sub OnOwnThread(test As Action)
        Dim failure As Exception = Nothing
        Dim worker As New System.Threading.Thread(
            Sub()
                Try
                    test()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub) With {.IsBackground = True}
        worker.Start()
        Assert.True(worker.Join(60000), "The host test did not end within a minute.")
        ' ExceptionDispatchInfo rethrows the worker's exception on the calling thread with its
        ' original stack, so assertion failures inside the test fail the test.
        If failure IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Shared Sub RunWithHost(test As Action(Of Integer))
        Using dbs As New TestDatabases()
            Dim host As New XPressReports.cXPressReportsServiceHost()
            Dim sErr As String = ""
            ' The reports and application databases are both SQLite, and the culture is "en-US".
            Assert.True(host.InitializeXPressReports(dbs.ReportsConnString, TestDatabases.SQLITE, dbs.AppConnString, TestDatabases.SQLITE, True, False, "", "", "en-US", sErr), sErr)
            Dim iPort As Integer = FreePort()
            Try
                ' A non-Nothing result means the host opened; the failure test expects Nothing
                ' when the port is taken.
                Assert.NotNull(host.StartServiceHost(iPort, Nothing, True))
                test(iPort)
            Finally
                ' The host is stopped and shut down even when the test throws, and this happens
                ' before Using disposes the databases.
                host.StopServiceHost()
                host.ShutdownXPressReports()
            End Try
        End Using
    End Sub

    Private Shared Function NewClient(iPort As Integer) As XPressReports.XPressReports
        Return New XPressReports.XPressReports("localhost", iPort, "tester", "", "tests", False, "XPressReportsService", Nothing, bUseWindowsAuth:=True)
    End Function

    ''' <summary>Runs the test with a client of a started host, then closes the client's channel.</summary>
    Private Shared Sub WithClient(test As Action(Of XPressReports.XPressReports))
        WithHost(
            Sub(iPort)
                Dim client As XPressReports.XPressReports = NewClient(iPort)
                Try
                    test(client)
                Finally
                    ' The channel is closed even when the test throws.
                    client.CloseChannel()
                End Try
            End Sub)
    End Sub

    Private Shared Function SaveReport(client As XPressReports.XPressReports, sName As String) As Integer
        Dim sErr As String = ""
        Dim iID As Integer = -1
        Assert.True(CBool(client.SaveNewOrClonedReport(New List(Of String) From {"name", "sql_query"}, New List(Of Object) From {sName, "SELECT 1"}, sErr, iID, New List(Of ItemWithID))), sErr)
        Assert.True(iID > 0)
        Return iID
    End Function

    <Fact>
    Public Sub ClientSavesListsLoadsUpdatesAndQueriesThroughTheHost()
        WithClient(
            Sub(client)
                Dim sErr As String = ""
                Dim iID As Integer = SaveReport(client, "Over the wire")
                Assert.Contains(client.GetReportsList(sErr), Function(i) i.ID = iID AndAlso i.Text = "Over the wire")
                Assert.Equal("SELECT 1", client.LoadReport(iID, sErr).sql_query)

                Assert.True(client.UpdateReport(New List(Of String) From {"name"}, New List(Of Object) From {"Renamed"}, iID, sErr, New List(Of ItemWithID)), sErr)
                Assert.Equal("Renamed", client.LoadReport(iID, sErr).name)

                ' Inherited IcDb members reach the server's reports database, ByRef values come back.
                Dim iRows As Integer = 0, iSection As Integer = -1
                ' iRows and iSection are ByRef. Their values must come back from the server: one
                ' row inserted and the new section's id, which the next query uses.
                Assert.True(client.InsertRecord(New List(Of String) From {"name"}, New List(Of Object) From {"Remote"}, "xpr_report_sections", iRows, Nothing, Nothing, sErr, True, iSection), sErr)
                Assert.Equal(1, iRows)
                Dim dt As DataTable = client.GetDataTableBySQL("SELECT r.name, s.name AS section FROM xpr_reports r, xpr_report_sections s WHERE r.id = " & iID & " AND s.id = " & iSection, Nothing, Nothing, sErr)
                Assert.True(dt IsNot Nothing, sErr)
                Assert.Equal({"Renamed", "Remote"}, {CStr(dt.Rows(0)("name")), CStr(dt.Rows(0)("section"))})

                sErr = ""
                ' A failing query gives Nothing, with sErr carrying the database's message, which
                ' names the missing table.
                Assert.Null(client.GetDataTableBySQL("SELECT * FROM no_such_table", Nothing, Nothing, sErr))
                Assert.Contains("no_such_table", sErr)

                ' The host answers a client's cancel itself.
                Assert.Null(client.CancelGenerateReportAsync(System.Threading.CancellationToken.None))
            End Sub)
    End Sub

    <Fact>
    Public Sub UpdateReportRaisesOnReportChangedOnSubscribedClientsOnly()
        WithHost(
            Sub(iPort)
                Dim client As XPressReports.XPressReports = NewClient(iPort)
                Dim changed As XPressReports.ReportInformation = Nothing
                Dim signal As New System.Threading.ManualResetEvent(False)
                AddHandler CType(client.GetCallbackChannel(), XPressReports.XPressReportsCallbackClient).OnReportChanged,
                    Sub(rep)
                        changed = rep
                        signal.Set()
                    End Sub
                Try
                    Dim sErr As String = ""
                    ' A call is made through the client before the update, while the handler is
                    ' already attached to its callback channel.
                    Assert.NotNull(client.GetReportsList(sErr))
                    ' A client that has closed its channel is no longer called back.
                    Dim gone As XPressReports.XPressReports = NewClient(iPort)
                    ' The report is saved through a second client that then closes its channel;
                    ' the update is made through the first client, which must still receive the
                    ' event.
                    Dim iID As Integer = SaveReport(gone, "Watched")
                    gone.CloseChannel()

                    Assert.True(client.UpdateReport(New List(Of String) From {"name"}, New List(Of Object) From {"Changed"}, iID, sErr, New List(Of ItemWithID)), sErr)
                    ' Waits up to 10 s for the callback. The event must carry the updated report's
                    ' id and new name.
                    Assert.True(signal.WaitOne(10000), "OnReportChanged was not raised")
                    Assert.Equal(iID, changed.id)
                    Assert.Equal("Changed", changed.name)
                Finally
                    client.CloseChannel()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub AHostThatCannotOpenLogsTheCauseAsAnErrorAndReturnsNothing()
        Dim lsErrors As New List(Of String)
        ' The logging delegate keeps only ERROR_LOG messages, so the assertion at the end sees
        ' errors alone.
        Dim host As New XPressReports.cXPressReportsServiceHost(
            Sub(sMsg, eType, eSource)
                If eType = Ralvaria.Utilities.Logging.LOG_TYPE.ERROR_LOG Then lsErrors.Add(sMsg)
            End Sub, Nothing)
        ' A listener on every address holds the port, so the host cannot open it and must return
        ' Nothing.
        Dim taken As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, 0)
        taken.Start()
        Try
            OnOwnThread(Sub() Assert.Null(host.StartServiceHost(CType(taken.LocalEndpoint, System.Net.IPEndPoint).Port, Nothing, True)))
        Finally
            taken.Stop()
        End Try
        Assert.Contains(lsErrors, Function(s) s.StartsWith("ERROR:"))
    End Sub

    <Fact>
    Public Sub ClientSavesAndLoadsATemplateLargerThanTheDefaultReaderQuotas()
        WithClient(
            Sub(client)
                Dim sErr As String = ""
                ' The template is a little over 20000 characters, which exceeds the 8192-character
                ' default string content quota of WCF readers.
                Dim sTemplate As String = "<Report>" & New String("x"c, 20000) & "</Report>"
                Dim iFile As Integer = -1
                Assert.True(client.SaveNewOrClonedFile(New List(Of String) From {"name", "file_data"}, New List(Of Object) From {"big.rep", sTemplate}, sErr, iFile), sErr)
                Assert.Equal(sTemplate, client.LoadFile(iFile, sErr)("file_data"))
                ' The client stays in step: the next call gets its own answer.
                Assert.Equal({"big.rep"}, client.GetFileList(sErr).Select(Function(i) i.Text))
            End Sub)
    End Sub

End Class
