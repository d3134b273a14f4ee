<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' New SQLite reports and application databases in a folder of their own, as a test's service would use them.
''' </summary>
Public Class TestDatabases
    Implements IDisposable

    Public Const SQLITE As String = "System.Data.SQLite"
    Public ReadOnly Folder As String

    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "xpr-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
    End Sub

    Public ReadOnly Property ReportsConnString As String
        Get
            Return "Data Source=" & Path.Combine(Folder, "reports.db3")
        End Get
    End Property

    Public ReadOnly Property AppConnString As String
        Get
            Return "Data Source=" & Path.Combine(Folder, "app.db3")
        End Get
    End Property

    ''' <summary>
    ''' A service (not in client mode) initialized on these databases; Nothing for the default report files.
    ''' </summary>
    Public Function NewService(Optional sDefaultReportsFile As String = "", Optional sDefaultFilesFile As String = "", Optional bUpdateDefaultReportFile As Boolean = False) As XPressReports.XPressReports
        Dim xpr As New XPressReports.XPressReports()
        Dim sErr As String = ""
        Dim bOk As Boolean = xpr.InitializeXPressReports(ReportsConnString, SQLITE, AppConnString, SQLITE, True, bUpdateDefaultReportFile, sDefaultReportsFile, sDefaultFilesFile, "en-US", sErr)
        Assert.True(bOk, sErr)
        Return xpr
    End Function

    ''' <summary>
    ''' Runs statements on the application database.
    ''' </summary>
    Public Sub ExecuteOnApp(ParamArray asSQL() As String)
        Dim db As New Ralvaria.Utilities.cDb(AppConnString, SQLITE)
        For Each sSQL As String In asSQL
            Dim sErr As String = ""
            Assert.True(db.ExecuteNonQuery(sSQL, sErr) >= 0, sErr)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
