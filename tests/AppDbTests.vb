Imports XPR = XPressReports

''' <summary>
''' The application database behind the service, and the reports database reached through the IcDb members.
''' </summary>
Public Class AppDbTests

    ''' <summary>
    ''' Sets up one customers table with one row in the application database, then checks the AppDB
    ''' members against it: the connection test passes, the connection string is returned as given,
    ''' the table and its two columns are listed in declaration order, and a query reads back the
    ''' row.
    ''' </summary>
    <Fact>
    Public Sub ApplicationDatabaseIsListedQueriedAndSwitched()
        ' The Using block disposes the test databases even when an assertion throws partway
        ' through.
        Using dbs As New TestDatabases()
            dbs.ExecuteOnApp("CREATE TABLE customers (id INTEGER PRIMARY KEY, name TEXT)", "INSERT INTO customers (name) VALUES ('Ann')")
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            ' Passing sErr as the assertion message makes a failure show the service's own error
            ' text.
            Assert.True(xpr.TestConnectionFromAppDB(sErr), sErr)
            Assert.Equal(dbs.AppConnString, xpr.ReturnConnectionStringFromAppDB())
            Assert.Equal({"customers"}, xpr.GetTablesFromAppDB(sErr))
            Assert.Equal({"id", "name"}, xpr.GetFieldsForTableFromAppDB("customers", sErr))
            Assert.Equal("Ann", xpr.GetDataTableBySQLFromAppDB("SELECT name FROM customers", sErr).Rows(0)("name"))

            ' Points the application connection at a second database file in the same folder,
            ' which the test expects to list no tables.
            Dim sOther As String = "Data Source=" & Path.Combine(dbs.Folder, "other.db3")
            xpr.SetConnStringForAppDB(sOther, TestDatabases.SQLITE)
            Assert.Equal(sOther, xpr.ReturnConnectionStringFromAppDB())
            Assert.Empty(xpr.GetTablesFromAppDB(sErr))
            ' Switches the service back to the application database it was created with before the
            ' databases are disposed.
            xpr.SetConnStringForAppDB(dbs.AppConnString, TestDatabases.SQLITE)
        End Using
    End Sub

    ''' <summary>
    ''' A path under a "missing" folder must make initialization fail. On a working service,
    ''' switching to that path must make both the connection test and a query fail, each with a
    ''' non-empty message.
    ''' </summary>
    <Fact>
    Public Sub ABadApplicationConnectionStringFailsWithItsMessage()
        Using dbs As New TestDatabases()
            Dim sBad As String = "Data Source=" & Path.Combine(dbs.Folder, "missing", "app.db3")
            Dim sErr As String = ""
            Dim xprBad As New XPR.XPressReports()
            ' Initialization fails as a whole here even though the reports database it is given
            ' works.
            Assert.False(xprBad.InitializeXPressReports(dbs.ReportsConnString, TestDatabases.SQLITE, sBad, TestDatabases.SQLITE, True, False, "", "", "en-US", sErr))
            Assert.NotEqual("", sErr)

            Dim xpr As XPR.XPressReports = dbs.NewService()
            xpr.SetConnStringForAppDB(sBad, TestDatabases.SQLITE)
            ' Clearing sErr before each call means each NotEqual checks only the message written
            ' by that call.
            sErr = ""
            Assert.False(xpr.TestConnectionFromAppDB(sErr))
            Assert.NotEqual("", sErr)
            sErr = ""
            ' On failure the query returns Nothing instead of throwing.
            Assert.Null(xpr.GetDataTableBySQLFromAppDB("SELECT 1", sErr))
            Assert.NotEqual("", sErr)
            xpr.SetConnStringForAppDB(dbs.AppConnString, TestDatabases.SQLITE)
        End Using
    End Sub

    <Fact>
    Public Sub IcDbMembersReachTheReportsDatabaseAndFillAComboBox()
        Using dbs As New TestDatabases()
            Dim xpr As XPR.XPressReports = dbs.NewService()
            Dim sErr As String = ""
            Assert.Equal(0, xpr.ExecuteNonQuery("CREATE TABLE things (id INTEGER PRIMARY KEY, name VARCHAR(50), qty INTEGER)", sErr))
            Dim iBolt, iNut As Integer
            ' Columns and values are paired by position. The last argument receives the new row's
            ' id, which is 1 and then 2 on the fresh table.
            Assert.True(xpr.InsertRecord(New List(Of String) From {"name", "qty"}, New List(Of Object) From {"bolt", 5}, "things", , , , sErr, True, iBolt), sErr)
            ' A Nothing value in the list still inserts a row.
            Assert.True(xpr.InsertRecord(New List(Of String) From {"name", "qty"}, New List(Of Object) From {"nut", Nothing}, "things", , , , sErr, True, iNut), sErr)
            Assert.Equal({1, 2}, {iBolt, iNut})
            ' The return value is the number of affected rows: one row matches the bolt's id.
            Assert.Equal(1, xpr.UpdateRecord(New List(Of String) From {"qty"}, New List(Of Object) From {9}, "things", "", "WHERE id = " & iBolt, , , , sErr))

            ' The parameter is created from the same provider factory as the connection, so its
            ' type matches the provider.
            Dim p As System.Data.Common.DbParameter = System.Data.Common.DbProviderFactories.GetFactory(TestDatabases.SQLITE).CreateParameter()
            p.ParameterName = "@name"
            p.Value = "bolt"
            Dim lParams As New List(Of System.Data.Common.DbParameter) From {p}
            ' The qty value comes back as a Long, so the expected value is written 9L.
            Assert.Equal(9L, xpr.GetDataTableBySQL("SELECT qty FROM things WHERE name = @name", lParams, Nothing, Nothing, sErr).Rows(0)("qty"))
            Assert.Equal(2, xpr.GetDataTableBySQL("SELECT * FROM things", Nothing, Nothing, sErr).Rows.Count)
            Assert.True(xpr.DoRecordsExist("SELECT id FROM things WHERE name = @name", lParams, Nothing, Nothing, sErr))
            Assert.False(xpr.DoRecordsExist("SELECT id FROM things WHERE qty > 100", Nothing, Nothing, Nothing, sErr))

            ' With empty ID text, the name finds the existing nut row. With an empty name, the ID
            ' text finds the bolt. An unknown name such as washer creates a third row, id 3.
            Assert.Equal(iNut, xpr.CreateOrLookupTableRercordFromIDAndName("", "nut", "things", "name", False))
            Assert.Equal(iBolt, xpr.CreateOrLookupTableRercordFromIDAndName(iBolt.ToString(), "", "things", "name", False))
            Dim iWasher As Integer = xpr.CreateOrLookupTableRercordFromIDAndName("", "washer", "things", "name", False)
            Assert.Equal(3, iWasher)
            ' Removing washer leaves only bolt and nut for the combo box.
            Assert.Equal(1, xpr.ExecuteNonQuery("DELETE FROM things WHERE id = " & iWasher, sErr))

            Dim cbo As Object = New System.Windows.Forms.ComboBox()
            ' Items come in the query's ORDER BY name order, and the third argument picks the item
            ' whose text is nut.
            xpr.FillComboBoxFromDB(cbo, "SELECT id, name FROM things ORDER BY name", "nut")
            Dim combo As System.Windows.Forms.ComboBox = CType(cbo, System.Windows.Forms.ComboBox)
            Assert.Equal({"bolt", "nut"}, combo.Items.Cast(Of Object).Select(Function(o) o.ToString()))
            Assert.Equal(iNut, CType(combo.SelectedItem, Ralvaria.Forms.ItemWithID).ID)
            ' With empty text, the id passed last picks the bolt item.
            xpr.FillComboBoxFromDB(cbo, "SELECT id, name FROM things ORDER BY name", "", False, iBolt)
            Assert.Equal("bolt", combo.SelectedItem.ToString())
        End Using
    End Sub

End Class
