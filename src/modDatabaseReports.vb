''' <summary>
''' Shares report-table hashtables, SQLite date and time formats, and helpers for the reports
''' database connection string and application base directory.
''' </summary>
Public Module modDatabaseReports
    Public g_htXPressReportsCreateStatements As New Hashtable
    Public g_htXPressReportsTableVersions As New Hashtable

    Public Const DAY_FORMAT_SQLITE As String = "yyyy-MM-dd"
    Public Const TIME_FORMAT_SQLITE As String = "HH:mm:ss.FFFFFFF"

    Public Function GetReportsPath()
        ' Result is a full connection string, not a bare file path.
        Return "Data Source=" & Ralvaria.Utilities.GetAndCreateAppDataPath(True) & "reports.db3"

    End Function

    Public Function App_Path() As String
        Return System.AppDomain.CurrentDomain.BaseDirectory
    End Function


End Module
