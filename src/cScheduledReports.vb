' Holds one scheduled run of a report and turns it into the values a run needs. A schedule is
' loaded from xpr_scheduled_reports by id, or built from a report's current values when it is
' first created. Either way its filter values and the non-deleted holidays are gathered.
' BuildReportValues merges the stored filter values with report defaults and works out the date
' range, and UpdateStatus writes the outcome of a run back to the table. The shared m_conn serves
' every query and is handed to each filter and holiday, and BuildReportValues needs report to be
' set, which only a successful load or the report-based constructor does.
Option Strict Off
Option Explicit On
Imports Ralvaria.Utilities.modGeneral
Imports System.Runtime.Serialization
<DataContract>
Public Class ScheduledReport

    ''' <summary>
    ''' Connection used for every query and update here; each constructor sets it and passes it on
    ''' to the filters and holidays it creates.
    ''' </summary>
    Private m_conn As IcDbReports = Nothing
    ''' <summary>
    ''' -1 means not loaded: the id-based constructor leaves or resets it to -1 when the row or its
    ''' report cannot be found.
    ''' </summary>
    <DataMember> Public id As Integer = -1
    <DataMember> Public report_id As Integer = -1
    <DataMember> Public report As ReportInformation = Nothing
    <DataMember> Public name As String = ""
    <DataMember> Public interval As String = ""
    <DataMember> Public last_report_success As Date
    <DataMember> Public last_report_failure As Date
    ''' <summary>
    ''' Besides run errors, the id-based constructor puts its own load failures here, so callers
    ''' read it to learn why id is -1 or report is Nothing.
    ''' </summary>
    <DataMember> Public last_report_failure_error_message As String
    <DataMember> Public report_alert_type As Integer
    <DataMember> Public report_alert_data As String
    <DataMember> Public report_alert_filename As String
    ''' <summary>
    ''' Only CUSTOM_RANGE uses the timespan_custom_* fields below; every other value is turned into
    ''' dates by cDbReports.ConvertTimeSpanTextToDates.
    ''' </summary>
    <DataMember> Public timespan_type As modXPressReportsEnums.DATE_RANGES
    <DataMember> Public timespan_custom_is_relative_date As Boolean
    <DataMember> Public timespan_custom_is_relative_time As Boolean
    ''' <summary>
    ''' Reference moment saved with a custom range; the distances from it to the start and end are
    ''' what get reapplied at run time when the range is relative.
    ''' </summary>
    <DataMember> Public timespan_custom_relative_now As Date = Now
    <DataMember> Public timespan_custom_relative_start As Date = Now
    <DataMember> Public timespan_custom_relative_end As Date = Now
    <DataMember> Public exclude_timeframe_enabled As Boolean
    <DataMember> Public exclude_timeframe_start_date As Date = Now
    <DataMember> Public exclude_timeframe_end_date As Date = Now
    ''' <summary>
    ''' BuildReportValues uses an entry only if its filter, that filter's inner filter and its
    ''' filter_id are all set; the others fall back to report defaults.
    ''' </summary>
    <DataMember> Public liScheduledReportFilters As List(Of ScheduledReportFilter) = New List(Of ScheduledReportFilter)
    <DataMember> Public send_empty_report As Boolean
    <DataMember> Public apply_holidays As Boolean
    ''' <summary>
    ''' Filled with every non-deleted row of the holidays table, not just holidays tied to this
    ''' schedule.
    ''' </summary>
    <DataMember> Public liHolidays As List(Of Holiday) = New List(Of Holiday)
    <DataMember> Public sorting_value As String = ""

    ''' <summary>
    ''' Records one run's outcome both in memory and in the row matched by id, and returns the
    ''' result of UpdateRecord, which fills sErr on failure.
    ''' </summary>
    Public Function UpdateStatus(bRet As Boolean, sErrorMessage As String, ByRef sErr As String) As Integer
        Dim lstFields As List(Of String) = New List(Of String)
        Dim lstValues As List(Of Object) = New List(Of Object)

        ' A success writes only its timestamp, so an earlier failure time and message stay in the
        ' row.
        If bRet Then
            lstFields.Add("last_report_success")
            lstValues.Add(UtcNowForDBInsert)
            last_report_success = UtcNowForDBInsert
        Else
            lstFields.Add("last_report_failure")
            lstValues.Add(UtcNowForDBInsert)
            last_report_failure = UtcNowForDBInsert
            lstFields.Add("last_report_failure_error_message")
            lstValues.Add(sErrorMessage)
            last_report_failure_error_message = sErrorMessage
        End If

        ' updated_at is written on every call, whichever branch ran.
        lstFields.Add("updated_at")
        lstValues.Add(UtcNowForDBInsert)
        Return m_conn.UpdateRecord(lstFields, lstValues, "xpr_scheduled_reports", m_conn.ConnectionString, " WHERE id=" & id, 0, Nothing, Nothing, sErr)
    End Function

    ''' <summary>
    ''' Works in two passes: the schedule's own filter values first, then the report's default value
    ''' for each report filter not yet covered, matched by id.
    ''' </summary>
    Public Function BuildReportValues() As XPRReportValues
        Dim ret As New XPRReportValues

        ret.sorting_value = sorting_value

        ' A stored filter whose filter_id matched no report filter at load time has filter Nothing
        ' and is skipped here, so the default pass below supplies its value.
        For Each srf As ScheduledReportFilter In liScheduledReportFilters
            If srf.filter IsNot Nothing Then
                If srf.filter.filter IsNot Nothing Then
                    If srf.filter_id <> -1 Then
                        Dim rfv As New XPRReportFilterValue(srf.value, srf.filter)
                        ret.lstFilterDatas.Add(rfv)
                    End If
                End If
            End If
        Next

        ' report must not be Nothing here. Example: report filters 3 and 5 with a stored value
        ' only for 3 give the stored value for 3 and the default for 5.
        For Each rf As XPRReportFilter In report.liFilters
            Dim bFound As Boolean = False
            For Each rfv In ret.lstFilterDatas
                If rfv.id = rf.id Then
                    bFound = True
                End If
            Next
            If bFound = False Then
                Dim rfvDefault As New XPRReportFilterValue(rf.default_value, rf)
                ret.lstFilterDatas.Add(rfvDefault)
            End If
        Next


        ret.is_start_date = report.is_start_date
        ret.is_end_date = report.is_end_date
        ret.is_start_time = report.is_start_time
        ret.is_end_time = report.is_end_time

        ' Dates are only worked out when the report uses at least one date or time part; otherwise
        ' the date and time fields of ret keep their defaults.
        If ret.is_start_date Or ret.is_end_date Or ret.is_start_time Or ret.is_end_time Then
            Dim dtStart As Date
            Dim dtEnd As Date

            BuildThisReportDateTimes(Me.timespan_type, dtStart, dtEnd)

            ret.timespan_type = Me.timespan_type

            If ret.is_start_date Then
                ret.start_date = dtStart
            End If

            If ret.is_end_date Then
                ret.end_date = dtEnd
            End If

            ' start_time takes the same dtStart as start_date, and end_time the same dtEnd as
            ' end_date.
            If ret.is_start_time Then
                ret.start_time = dtStart
            End If

            If ret.is_end_time Then
                ret.end_time = dtEnd
            End If

        End If

        Return ret
    End Function

    ''' <summary>
    ''' Fills dtStart and dtEnd for the chosen range type, using the saved custom fields for
    ''' CUSTOM_RANGE and the shared conversion for all others.
    ''' </summary>
    Private Sub BuildThisReportDateTimes(tt As Global.XPressReports.modXPressReportsEnums.DATE_RANGES, ByRef dtStart As Date, ByRef dtEnd As Date)
        If tt = modXPressReportsEnums.DATE_RANGES.CUSTOM_RANGE Then
            If Me.timespan_custom_is_relative_date = True Then
                Dim dStartSpan As TimeSpan = New TimeSpan()
                Dim dEndSpan As TimeSpan = New TimeSpan()
                ' Subtracting the saved start and end from the saved reference moment gives how
                ' far before that moment each one lay.
                dStartSpan = timespan_custom_relative_now - timespan_custom_relative_start
                dEndSpan = timespan_custom_relative_now - timespan_custom_relative_end

                If Me.timespan_custom_is_relative_time = True Then
                    ' Full offsets including time: saved now Jan 10 10:00 and start Jan 3 08:00
                    ' give 7 days 2 hours, so a run at Jan 20 12:00 starts Jan 13 10:00.
                    dtStart = Now - dStartSpan
                    dtEnd = Now - dEndSpan
                Else
                    ' Without relative time the whole days between the saved dates are taken back
                    ' from today.
                    dtStart = Now.Date.AddDays(-(timespan_custom_relative_now.Date - timespan_custom_relative_start.Date).Days)
                    dtEnd = Now.Date.AddDays(-(timespan_custom_relative_now.Date - timespan_custom_relative_end.Date).Days)

                    ' Only whole days are shifted, and the clock time is taken from the saved
                    ' start and end: with a saved start of Jan 3 08:00 seven days before the saved
                    ' now, a run on Jan 20 at any hour starts Jan 13 08:00.
                    dtStart = New Date(dtStart.Year, dtStart.Month, dtStart.Day, timespan_custom_relative_start.Hour, timespan_custom_relative_start.Minute, timespan_custom_relative_start.Second)
                    dtEnd = New Date(dtEnd.Year, dtEnd.Month, dtEnd.Day, timespan_custom_relative_end.Hour, timespan_custom_relative_end.Minute, timespan_custom_relative_end.Second)
                End If

            Else
                ' A fixed custom range is used exactly as saved, so it does not move with the run
                ' date.
                dtStart = Me.timespan_custom_relative_start
                dtEnd = Me.timespan_custom_relative_end
            End If
        Else
            cDbReports.ConvertTimeSpanTextToDates(tt, dtStart, dtEnd)
        End If
    End Sub

    ''' <summary>
    ''' Empty schedule with only the connection set; the caller fills in the fields.
    ''' </summary>
    Sub New(conn As IcDbReports)
        m_conn = conn
        Me.id = -1
    End Sub

    ''' <summary>
    ''' Builds an unsaved schedule (id -1) from a report and its current values; when rv is Nothing
    ''' no filters or holidays are added and the timespan fields keep their defaults.
    ''' </summary>
    Sub New(sName As String, rep As ReportInformation, rv As XPRReportValues, alert_type As Integer, conn As IcDbReports)
        m_conn = conn
        Me.id = -1
        Me.report_id = rep.id
        Me.report = rep
        Me.name = sName
        Me.interval = ""
        Me.report_alert_type = alert_type
        Me.report_alert_filename = rep.name
        Me.exclude_timeframe_enabled = False
        Me.exclude_timeframe_start_date = Now
        Me.exclude_timeframe_end_date = Now
        Me.apply_holidays = False
        Me.timespan_custom_relative_now = Now

        If rv IsNot Nothing Then
            Me.timespan_type = rv.timespan_type
            ' Marked relative by date, so the saved range keeps its distance from today's
            ' reference moment on later runs.
            Me.timespan_custom_is_relative_date = True
            Me.timespan_custom_relative_now = Now
            ' Adds the time of day of start_time to start_date, e.g. Jan 3 00:00 plus 08:00 gives
            ' Jan 3 08:00; the end is built the same way.
            Me.timespan_custom_relative_start = rv.start_date + rv.start_time.TimeOfDay
            Me.timespan_custom_relative_end = rv.end_date + rv.end_time.TimeOfDay

            sorting_value = rv.sorting_value

            For Each rfv As XPRReportFilterValue In rv.lstFilterDatas
                ' Each value becomes an unsaved filter named "name : replace_name" that keeps the
                ' report filter id and value.
                Dim sf As ScheduledReportFilter = New ScheduledReportFilter(rfv.name & " : " & rfv.replace_name, rfv.id, rfv.sValue, report_id, m_conn)
                liScheduledReportFilters.Add(sf)
            Next

            ' Holidays are only loaded when rv is given.
            Dim dtHolidays As DataTable = m_conn.GetDataTableBySQL("SELECT * from holidays where deleted_at IS NULL")
            If dtHolidays IsNot Nothing Then
                If dtHolidays.Rows.Count > 0 Then
                    For Each row As DataRow In dtHolidays.Rows
                        Dim hol As Holiday = New Holiday(row, m_conn)
                        If hol.id <> -1 Then
                            liHolidays.Add(hol)
                        End If
                    Next
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Loads a schedule row, then its report, its filters and the holidays; each failure returns
    ''' early with a message in last_report_failure_error_message.
    ''' </summary>
    Sub New(iID As Integer, conn As IcDbReports)
        m_conn = conn
        Dim dtReports As DataTable = m_conn.GetDataTableBySQL("SELECT * from xpr_scheduled_reports  where deleted_at IS NULL AND id=" & iID)
        If dtReports Is Nothing Then
            Me.id = -1
            Me.last_report_failure_error_message = "Scheduled Report not found"
            Return
        End If
        If dtReports.Rows.Count = 0 Then
            Me.id = -1
            Me.last_report_failure_error_message = "Scheduled Report not found"
            Return
        End If

        Me.id = NullToInteger(dtReports.Rows(0)("id"), -1)
        Dim iReportId As Integer = NullToInteger(dtReports.Rows(0)("report_id"), -1)
        Me.name = NullToString(dtReports.Rows(0)("name"))
        Me.interval = NullToString(dtReports.Rows(0)("interval"))
        Me.last_report_success = NullToDate(dtReports.Rows(0)("last_report_success"))
        Me.last_report_failure = NullToDate(dtReports.Rows(0)("last_report_failure"))
        Me.last_report_failure_error_message = NullToString(dtReports.Rows(0)("last_report_failure_error_message"))
        Me.report_alert_type = NullToInteger(dtReports.Rows(0)("report_alert_type"), -1)
        Me.report_alert_filename = NullToString(dtReports.Rows(0)("report_alert_filename"))
        Me.report_alert_data = NullToString(dtReports.Rows(0)("report_alert_data"))
        Me.sorting_value = NullToString(dtReports.Rows(0)("sorting_value"))
        ' Option Strict Off lets the integer from the row convert to the enum without a cast.
        Me.timespan_type = NullToInteger(dtReports.Rows(0)("timespan_type"), -1)
        ' The column timespan_custom_is_relative feeds the relative-date flag.
        Me.timespan_custom_is_relative_date = NullToBoolean(dtReports.Rows(0)("timespan_custom_is_relative"))
        Me.timespan_custom_is_relative_time = NullToBoolean(dtReports.Rows(0)("timespan_custom_is_relative_time"))
        Me.timespan_custom_relative_now = NullToDate(dtReports.Rows(0)("timespan_custom_relative_now"))
        Me.timespan_custom_relative_start = NullToDate(dtReports.Rows(0)("timespan_custom_relative_start"))
        Me.timespan_custom_relative_end = NullToDate(dtReports.Rows(0)("timespan_custom_relative_end"))
        Me.exclude_timeframe_enabled = NullToBoolean(dtReports.Rows(0)("exclude_timeframe_enabled"))
        Me.exclude_timeframe_start_date = NullToDate(dtReports.Rows(0)("exclude_timeframe_start_date"))
        Me.exclude_timeframe_end_date = NullToDate(dtReports.Rows(0)("exclude_timeframe_end_date"))
        Me.apply_holidays = NullToBoolean(dtReports.Rows(0)("apply_holidays"))
        Me.send_empty_report = NullToBoolean(dtReports.Rows(0)("send_empty_report"))

        Me.report_id = iReportId
        ' Unlike the other failures, this keeps the loaded id but leaves report Nothing, so
        ' BuildReportValues cannot be called on it.
        If iReportId <= 0 Then
            Me.last_report_failure_error_message = "No Report Specified"
            Return
        End If


        ' The report's filter list is needed below to attach each stored filter to its definition.
        Me.report = New ReportInformation(iReportId, m_conn, True, Nothing)
        If Me.report Is Nothing Then
            Me.id = -1
            Me.last_report_failure_error_message = "Report Not Found"
            Return
        End If
        If Me.report.id = -1 Then
            Me.id = -1
            Me.last_report_failure_error_message = "Report Not Found"
            Return
        End If
        ' Each stored filter is attached to the report filter with the same id and named from it;
        ' one with no match is still added, with filter Nothing and an empty name.
        Dim dtFilters As DataTable = m_conn.GetDataTableBySQL("SELECT * from xpr_scheduled_reports_filters where deleted_at IS NULL and scheduled_report_id=" & Me.id)
        If dtFilters IsNot Nothing Then
            If dtFilters.Rows.Count > 0 Then
                For Each row As DataRow In dtFilters.Rows
                    Dim srf As ScheduledReportFilter = New ScheduledReportFilter(row, m_conn)
                    If srf.id <> -1 Then
                        For Each rf As XPRReportFilter In report.liFilters
                            If srf.filter_id = rf.id Then
                                srf.filter = rf
                                srf.sDisplayName = rf.filter.name & " : " & rf.filter.replace_name
                                Exit For
                            End If
                        Next

                        liScheduledReportFilters.Add(srf)
                    End If
                Next
            End If
        End If


        Dim dtHolidays As DataTable = m_conn.GetDataTableBySQL("SELECT * from holidays where deleted_at IS NULL")
        If dtHolidays IsNot Nothing Then
            If dtHolidays.Rows.Count > 0 Then
                For Each row As DataRow In dtHolidays.Rows
                    Dim hol As Holiday = New Holiday(row, m_conn)
                    If hol.id <> -1 Then
                        liHolidays.Add(hol)
                    End If
                Next
            End If
        End If

    End Sub

End Class

''' <summary>
''' One filter value stored for a schedule, linked through filter_id to a report filter definition
''' in filter.
''' </summary>
<DataContract>
Public Class ScheduledReportFilter
    Private m_conn As IcDbReports = Nothing
    <DataMember> Public id As Integer = -1
    <DataMember> Public scheduled_report_id As Integer = -1
    <DataMember> Public filter_id As Integer = -1
    <DataMember> Public sDisplayName As String = ""
    <DataMember> Public value As String = ""

    <DataMember> Public filter As XPRReportFilter = Nothing
    ''' <summary>
    ''' Reads only the stored columns; filter and sDisplayName are left for the loading schedule to
    ''' set by matching filter_id.
    ''' </summary>
    Sub New(dr As DataRow, conn As IcDbReports)
        m_conn = conn
        id = NullToInteger(dr("id"), -1)
        scheduled_report_id = NullToInteger(dr("scheduled_report_id"), -1)
        filter_id = NullToInteger(dr("filter_id"), -1)
        value = NullToString(dr("value"))
    End Sub

    ''' <summary>
    ''' Creates an unsaved filter (id and scheduled_report_id both -1) and builds its
    ''' XPRReportFilter at once, passing the id of -1 as the first argument.
    ''' </summary>
    Sub New(sName As String, iFilterId As Integer, sValue As String, iReportId As Integer, conn As IcDbReports)
        m_conn = conn
        id = -1
        scheduled_report_id = -1
        sDisplayName = sName
        filter_id = iFilterId
        Me.filter = New XPRReportFilter(id, iReportId, filter_id, sValue, -1, m_conn)
        value = sValue
    End Sub
End Class
