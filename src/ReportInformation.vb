' Defines two serializable data classes filled from database rows: a holiday record and a report
' definition. A report can load itself by id, reading xpr_reports joined to xpr_files and then its
' linked filters, or it can copy a row the caller has already fetched. Each column read goes
' through a NullTo helper, so database NULLs become default values instead of errors. A loaded
' report can then build default run-time values (date window, first sorting option, filter
' defaults) and list the SQL queries it carries.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Data
Imports Ralvaria.Utilities

''' <summary>
''' Only fields marked DataMember are serialized, so the connection held in m_conn is not sent along
''' with the data.
''' </summary>
<DataContract()>
Public Class Holiday
  Private m_conn As IcDbReports = Nothing

  <DataMember()>
  Public id As Integer = -1

  <DataMember()>
  Public name As String = ""

  <DataMember()>
  Public start_date As Date = Now()

  <DataMember()>
  Public end_date As Date = Now()

  <DataMember()>
  Public repeat_yearly As Boolean

  <DataMember()>
  Public description As String = ""

  ''' <summary>
  ''' The row must contain all six columns, because the DataRow indexer throws on a missing column
  ''' name; NULL id and text fall back to -1 and "".
  ''' </summary>
  Sub New(dr As DataRow, conn As IcDbReports)
    m_conn = conn

    id =    NullToInteger( dr("id"), -1)
    name =  NullToString( dr("name"), "")
    start_date =  NullToDate( dr("start_date"))
    end_date =  NullToDate( dr("end_date"))
    repeat_yearly =  NullToBoolean( dr("repeat_yearly"))
    description = NullToString( dr("description"), "")
  End Sub

End Class

''' <summary>
''' IsReference makes the serializer keep object identity, so an instance reached twice in a graph
''' is written once and referenced afterwards.
''' </summary>
<DataContract(IsReference:=True)>
Public Class ReportInformation
  Private m_conn As IcDbReports = Nothing

  <DataMember()>
  Public liFilters As New List(Of XPRReportFilter)()

  <DataMember()>
  Public id As Integer = -1

  <DataMember()>
  Public version As Integer = 0

  <DataMember()>
  Public is_default As Boolean = False

  <DataMember()>
  Public report_engine_type As Global.XPressReports.modXPressReportsEnums.ReportEngine

  <DataMember()>
  Public report_file_type As Global.XPressReports.modXPressReportsEnums.OUTPUTMODES

  <DataMember()>
  Public visible As Boolean

  <DataMember()>
  Public sort_order As Integer

  <DataMember()>
  Public name As String

  <DataMember()>
  Public description As String

  <DataMember()>
  Public center_in_grid As Boolean = False

  <DataMember()>
  Public print_levels_by_levels As Boolean = False

  <DataMember()>
  Public fit_columns_to_sheet As Boolean = True

  <DataMember()>
  Public file_id As Integer

  <DataMember()>
  Public sql_query As String

  <DataMember()>
  Public sql_query_2 As String

  <DataMember()>
  Public sql_query_3 As String

  <DataMember()>
  Public sorting_options As String

  <DataMember()>
  Public filter_text As String

  <DataMember()>
  Public font As String

  <DataMember()>
  Public font_color As Integer

  <DataMember()>
  Public is_custom As Boolean

  <DataMember()>
  Public title As String

  <DataMember()>
  Public is_start_date As Boolean

  <DataMember()>
  Public is_start_time As Boolean

  <DataMember()>
  Public is_end_date As Boolean

  <DataMember()>
  Public is_end_time As Boolean

  <DataMember()>
  Public parent_section_id As Integer

  <DataMember()>
  Public file_data As String

  <DataMember()>
  Public reportman_filename As String

  <DataMember()>
  Public limit_preview_page_one As Integer = 0

  <DataMember()>
  Public command_timeout As Integer = 0

  Sub New(conn As IcDbReports)
    ' Leaves every field at its initializer; a caller can fill the object later with
    ' FillFromDataRow.
    m_conn = conn
  End Sub

  ''' <summary>
  ''' If no matching undeleted report exists, the fields keep their initial values, so id stays -1
  ''' and callers can test for that.
  ''' </summary>
  Sub New(iReportID As Integer, connObject As IcDbReports, bIncludeFileData As Boolean, dbConn As IDbConnection)
    m_conn = connObject
    FillFromID(iReportID, bIncludeFileData, dbConn)
  End Sub

  Sub New(dr As DataRow, connObject As IcDbReports, bIncludeFileData As Boolean, dbConn As IDbConnection)
    m_conn = connObject
    ' Copies the supplied row without querying, so no filters are loaded on this path.
    FillFromDataRow(dr, bIncludeFileData)
  End Sub

  Private Sub FillFromID(iReportID As Integer, bIncludeFileData As Boolean, dbConn As IDbConnection)
    Dim sErr As String = ""
    Dim sSQL As String = ""

    ' The two queries differ only in whether file_data is selected; the read further down is
    ' guarded by the same flag, because asking for the absent column would throw.
    If bIncludeFileData Then
      sSQL = "SELECT xpr_files.name as reportman_filename, xpr_files.file_data as file_data, xpr_reports.* from xpr_reports LEFT JOIN xpr_files on xpr_files.id = xpr_reports.file_id and xpr_files.deleted_at IS NULL " &
               " where xpr_reports.deleted_at IS NULL AND xpr_reports.id=" & iReportID
    Else
      sSQL = "SELECT xpr_files.name as reportman_filename, xpr_reports.* from xpr_reports LEFT JOIN xpr_files on xpr_files.id = xpr_reports.file_id and xpr_files.deleted_at IS NULL " &
               " where xpr_reports.deleted_at IS NULL AND xpr_reports.id=" & iReportID
    End If

    Dim dtReports As DataTable = m_conn.GetDataTableBySQL(sSQL, dbConn, Nothing, sErr)
    ' A failed query or an empty result ends the load here, before the filter query runs.
    If dtReports Is Nothing OrElse dtReports.Rows.Count = 0 Then
      iReportID = -1
      Exit Sub
    End If

    ' Only the first returned row is read.
    id = NullToInteger(dtReports.Rows(0)("id"), -1)
    version = NullToInteger(dtReports.Rows(0)("version"), -1)
    is_default = NullToBoolean(dtReports.Rows(0)("is_default"))
    visible = NullToBoolean(dtReports.Rows(0)("visible"))
    ' Integers from the table are assigned to the enum fields by implicit conversion; a NULL
    ' engine falls back to ReportManager and a NULL file type to -1.
    report_engine_type = NullToInteger(dtReports.Rows(0)("report_engine_type"), Global.XPressReports.modXPressReportsEnums.ReportEngine.ReportManager)
    report_file_type = NullToInteger(dtReports.Rows(0)("report_file_type"), -1)
    sort_order = NullToInteger(dtReports.Rows(0)("sort_order"), -1)
    name = NullToString(dtReports.Rows(0)("name"), "")
    description = NullToString(dtReports.Rows(0)("description"), "")
    center_in_grid = NullToBoolean(dtReports.Rows(0)("center_in_grid"))
    print_levels_by_levels = NullToBoolean(dtReports.Rows(0)("print_levels_by_levels"))
    fit_columns_to_sheet = NullToBoolean(dtReports.Rows(0)("fit_columns_to_sheet"))
    file_id = NullToInteger(dtReports.Rows(0)("file_id"), -1)
    sql_query = NullToString(dtReports.Rows(0)("sql_query"), "")
    sql_query_2 = NullToString(dtReports.Rows(0)("sql_query_2"), "")
    sql_query_3 = NullToString(dtReports.Rows(0)("sql_query_3"), "")
    sorting_options = NullToString(dtReports.Rows(0)("sorting_options"), "")
    filter_text = NullToString(dtReports.Rows(0)("filter_text"), "")
    font = NullToString(dtReports.Rows(0)("font"), "")
    font_color = NullToInteger(dtReports.Rows(0)("font_color"), -1)
    is_custom = NullToBoolean(dtReports.Rows(0)("is_custom"))
    title = NullToString(dtReports.Rows(0)("title"), "")
    is_start_date = NullToBoolean(dtReports.Rows(0)("is_start_date"))
    is_start_time = NullToBoolean(dtReports.Rows(0)("is_start_time"))
    is_end_date = NullToBoolean(dtReports.Rows(0)("is_end_date"))
    is_end_time = NullToBoolean(dtReports.Rows(0)("is_end_time"))
    parent_section_id = NullToInteger(dtReports.Rows(0)("parent_section_id"), -1)
    limit_preview_page_one = NullToInteger(dtReports.Rows(0)("limit_preview_page_one"), 0)
    ' NULL timeout and page limit both become 0, matching the field initializers.
    command_timeout = NullToInteger(dtReports.Rows(0)("command_timeout"), 0)

    If bIncludeFileData Then
      file_data = NullToString(dtReports.Rows(0)("file_data"), "")
    End If
    ' Comes from the LEFT JOIN alias, so a report with no file, or whose file is soft-deleted,
    ' gets "".
    reportman_filename = NullToString(dtReports.Rows(0)("reportman_filename"), "")

    ' Because the WHERE clause tests rf columns, only filters actually linked to this report
    ' through an undeleted link row are returned, in filter_index order.
    Dim sSQLFilters As String = "SELECT f.*,  rf.* " &
                                "FROM xpr_filters f " &
                                "LEFT JOIN xpr_reports_filters rf " &
                                "ON f.id = rf.[filter_id] " &
                                "WHERE rf.report_id = " & iReportID &
                                " AND f.deleted_at IS NULL" &
                                " AND rf.deleted_at IS NULL" &
                                " ORDER BY filter_index asc"

    Dim dtFilters As DataTable = m_conn.GetDataTableBySQL(sSQLFilters, dbConn, Nothing, sErr)
    If dtFilters IsNot Nothing AndAlso dtFilters.Rows.Count > 0 Then
      For Each dr As DataRow In dtFilters.Rows
        Dim xprRF As New XPRReportFilter(dr, m_conn)
        ' A filter whose id is -1 after construction is not added to the list.
        If xprRF.id <> -1 Then
          liFilters.Add(xprRF)
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Uses the same column mapping as FillFromID, so a new column must be added in both places; a
  ''' Nothing row leaves the object unchanged. The row must have reportman_filename, and file_data
  ''' as well when the flag is set.
  ''' </summary>
  Public Sub FillFromDataRow(dr As DataRow, bIncludeFileData As Boolean)
    If dr IsNot Nothing Then
      id = NullToInteger(dr("id"), -1)
      version = NullToInteger(dr("version"), -1)
      is_default = NullToBoolean(dr("is_default"))
      visible = NullToBoolean(dr("visible"))
      report_engine_type = NullToInteger(dr("report_engine_type"), Global.XPressReports.modXPressReportsEnums.ReportEngine.ReportManager)
      report_file_type = NullToInteger(dr("report_file_type"), -1)
      sort_order = NullToInteger(dr("sort_order"), -1)
      name = NullToString(dr("name"), "")
      description = NullToString(dr("description"), "")
      center_in_grid = NullToBoolean(dr("center_in_grid"))
      print_levels_by_levels = NullToBoolean(dr("print_levels_by_levels"))
      fit_columns_to_sheet = NullToBoolean(dr("fit_columns_to_sheet"))
      file_id = NullToInteger(dr("file_id"), -1)
      sql_query = NullToString(dr("sql_query"), "")
      sql_query_2 = NullToString(dr("sql_query_2"), "")
      sql_query_3 = NullToString(dr("sql_query_3"), "")
      sorting_options = NullToString(dr("sorting_options"), "")
      filter_text = NullToString(dr("filter_text"), "")
      font = NullToString(dr("font"), "")
      font_color = NullToInteger(dr("font_color"), -1)
      is_custom = NullToBoolean(dr("is_custom"))
      title = NullToString(dr("title"), "")
      is_start_date = NullToBoolean(dr("is_start_date"))
      is_start_time = NullToBoolean(dr("is_start_time"))
      is_end_date = NullToBoolean(dr("is_end_date"))
      is_end_time = NullToBoolean(dr("is_end_time"))
      parent_section_id = NullToInteger(dr("parent_section_id"), -1)
      limit_preview_page_one = NullToInteger(dr("limit_preview_page_one"), 0)
      command_timeout = NullToInteger(dr("command_timeout"), 0)

      If bIncludeFileData Then
        file_data = NullToString(dr("file_data"), "")
      End If

      reportman_filename = NullToString(dr("reportman_filename"), "")
    End If
  End Sub

  ''' <summary>
  ''' Each field reads the clock separately, so the four values can differ by a few ticks. If called
  ''' at noon, start_date is noon seven days earlier and end_date noon seven days later, while
  ''' timespan_type is set to CURRENT_WEEK regardless.
  ''' </summary>
  Public Function BuildDefaultReportValues() As XPRReportValues
    Dim xprRV As New XPRReportValues
    xprRV.start_time = Now()
    xprRV.start_date = Now().AddDays(-7)
    xprRV.end_time = Now()
    xprRV.end_date = Now().AddDays(7)

    xprRV.is_end_date = Me.is_end_date
    xprRV.is_end_time = Me.is_end_time
    xprRV.is_start_date = Me.is_start_date
    xprRV.is_start_time = Me.is_start_time
    xprRV.timespan_type = modXPressReportsEnums.DATE_RANGES.CURRENT_WEEK

    ' Splitting Nothing would throw, so a missing sorting_options is passed as an empty string;
    ' with no valid pair the sorting value stays "".
    Dim liSortingOptions As List(Of KeyValuePair(Of String, String)) = BuildSortingOptionsList(If(sorting_options, ""))
    xprRV.sorting_value = ""
    If liSortingOptions IsNot Nothing AndAlso liSortingOptions.Count > 0 Then
      xprRV.sorting_value = liSortingOptions(0).Value
    End If

    ' One value per filter, in list order, which is filter_index order when the report was loaded
    ' by id.
    For Each filter As XPRReportFilter In Me.liFilters
      xprRV.lstFilterDatas.Add(New XPRReportFilterValue(filter.default_value, filter))
    Next

    Return xprRV
  End Function

  ''' <summary>
  ''' Parses text split on carriage returns, each piece being "key|value". For example "Name|name
  ''' asc" then CR then "Date|date desc" gives two pairs with keys Name and Date. Pieces are not
  ''' trimmed, so with CRLF endings every key after the first begins with the line feed.
  ''' </summary>
  Public Shared Function BuildSortingOptionsList(sFilterText As String) As List(Of KeyValuePair(Of String, String))
    Dim liSortingOptions As New List(Of KeyValuePair(Of String, String))

    Dim sPairs() As String = sFilterText.Split(Chr(13))
    If sPairs IsNot Nothing AndAlso sPairs.Count > 0 Then
      For Each sPair As String In sPairs
        ' Blank pieces and pieces without a pipe are skipped.
        If Not String.IsNullOrWhiteSpace(sPair) AndAlso sPair.Contains("|") Then
          Dim sKeyValuePair() As String = sPair.Split("|")
          ' Both sides must be non-blank; text after a second pipe is ignored, so "a|b|c" yields
          ' the pair a and b.
          If sKeyValuePair IsNot Nothing AndAlso sKeyValuePair.Count > 1 AndAlso
                  Not String.IsNullOrWhiteSpace(sKeyValuePair(0)) AndAlso
                  Not String.IsNullOrWhiteSpace(sKeyValuePair(1)) Then

            liSortingOptions.Add(New KeyValuePair(Of String, String)(sKeyValuePair(0), sKeyValuePair(1)))

          End If
        End If
      Next
    End If

    Return liSortingOptions
  End Function

  ''' <summary>
  ''' The main query is always added, even when empty or Nothing, while the second and third are
  ''' added only when non-empty. With only the first and third set, the list has two entries and
  ''' index 1 holds the third query.
  ''' </summary>
  Public Function GetQueries() As List(Of String)
    Dim lstQueries As New List(Of String)
    lstQueries.Add(Me.sql_query)
    If Not String.IsNullOrEmpty(Me.sql_query_2) Then
      lstQueries.Add(Me.sql_query_2)
    End If
    If Not String.IsNullOrEmpty(Me.sql_query_3) Then
      lstQueries.Add(Me.sql_query_3)
    End If
    Return lstQueries
  End Function
End Class
