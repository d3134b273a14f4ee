' Schedules and runs stored reports. The constructor stores the report service and the shared log
' handler, and can also load a ScheduleTimer with one job per interval for each live
' xpr_scheduled_reports row. Each job calls RunScheduledReport with its row id. That method loads
' the report and hands it to the shared RunScheduledReportByRep, then records and logs the
' outcome. RunScheduledReportByRep skips holidays and excluded dates, generates the report, and
' then saves it, emails it, or does both according to the alert type. The log handler is Shared,
' so the most recently constructed instance decides where messages from every instance and from
' the shared method go.
Imports Schedule
Imports System.Data.Common
Imports System.IO
Imports System.Threading
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.ScheduleTimer
Public Class cScheduledReportProcessor
    Implements IDisposable

    ''' <summary>
    ''' Timer jobs bind this to RunScheduledReport with the argument array {iID, ""}, so each run
    ''' starts with an empty error string.
    ''' </summary>
    Public Delegate Sub RunScheduledReportDelegate(ByVal iScheduledReportID As Integer, ByRef sErr As String)
    ''' <summary>
    ''' Matches the parameter list of the shared RunScheduledReportByRep.
    ''' </summary>
    Public Delegate Sub RunScheduledReportObjectDelegate(ByVal sr As ScheduledReport, ByVal c_xpr As IXPressReports, ByRef sErr As String)

    ''' <summary>
    ''' Used both to query the schedules and to load and generate each report; it must be set before
    ''' SetupReportsTimer runs.
    ''' </summary>
    Private m_xpr As IXPressReports = Nothing
    ''' <summary>
    ''' Shared and overwritten by every constructor; while it is Nothing, RaiseErrorLog discards
    ''' messages.
    ''' </summary>
    Private Shared m_ErrorHandler As WriteLogDelegate = Nothing

    Private Shared Sub RaiseErrorLog(ByVal sErrorMessage As String, ByVal iType As LOG_TYPE)
        If m_ErrorHandler IsNot Nothing Then
            m_ErrorHandler(sErrorMessage, iType, LOG_SOURCE.XPRESS_REPORTS)
        End If
    End Sub

    ''' <summary>
    ''' m_xpr is assigned first because SetupReportsTimer queries through it; passing False builds a
    ''' processor that only runs reports on demand.
    ''' </summary>
    Public Sub New(ByVal lErrorHandler As WriteLogDelegate, ByVal c_xpr As IXPressReports, Optional ByVal bIncludeTimers As Boolean = True)
        m_xpr = c_xpr
        m_ErrorHandler = lErrorHandler
        If bIncludeTimers Then
            SetupReportsTimer(lErrorHandler)
        End If
    End Sub

    ''' <summary>
    ''' Created on the first SetupReportsTimer call and reused afterwards; Dispose releases it and
    ''' sets it back to Nothing.
    ''' </summary>
    Private cReportTimer As ScheduleTimer = Nothing

    ''' <summary>
    ''' Can be called again to reload schedules: handlers are attached only when the timer is first
    ''' created, and existing jobs are cleared and the timer stopped before the jobs are rebuilt. If
    ''' the query returns no table, the timer stays stopped with no jobs.
    ''' </summary>
    Public Sub SetupReportsTimer(ByVal lErrorHandler As WriteLogDelegate)
        If cReportTimer Is Nothing Then
            cReportTimer = New ScheduleTimer
            AddHandler cReportTimer.Error, AddressOf ScheduleTimerError
            AddHandler cReportTimer.Elapsed, AddressOf ScheduleTimerElapsed
        End If
        cReportTimer.ClearJobs()
        cReportTimer.Stop()

        Dim dt As DataTable = m_xpr.GetDataTableBySQL("SELECT * from xpr_scheduled_reports where deleted_at IS NULL AND interval IS NOT NULL AND interval <> ''")
        Dim iCount As Integer = 0
        If dt IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                Dim sInterval As String = NullToString(r("interval"), "")
                Dim iID = NullToInteger(r("id"))
                Dim lNew As List(Of ScheduledTime) = Nothing
                Try
                    ' One interval string can yield several ScheduledTime entries, and each
                    ' becomes a separate job for the same report id; a parse failure is logged for
                    ' that row and the loop moves on.
                    lNew = BuildIntervalFromString(sInterval)
                    If lNew IsNot Nothing Then
                        For Each sc As ScheduledTime In lNew
                            cReportTimer.AddJob(sc, New RunScheduledReportDelegate(AddressOf RunScheduledReport), {iID, ""})
                        Next
                    End If
                Catch ex As Exception
                    If lErrorHandler IsNot Nothing Then
                        lErrorHandler("Failed to add Startup Import Job for scheduled report " & iID & " : " & ex.Message, LOG_TYPE.ERROR_LOG, LOG_SOURCE.XPRESS_REPORTS)
                    End If
                End Try
                ' Counts every row read, including rows whose interval failed to parse, so the
                ' logged total is rows rather than jobs.
                iCount += 1

            Next
            ' Started only after all jobs are registered.
            cReportTimer.Start()
        End If
        If lErrorHandler IsNot Nothing Then
            lErrorHandler(iCount.ToString & " Reports Timers Setup Correctly", LOG_TYPE.DEBUG_INFO, LOG_SOURCE.XPRESS_REPORTS)
        End If
    End Sub
    ''' <summary>
    ''' Frame 0 is this method itself, so collection starts at frame 1; the depth test runs after
    ''' appending, so the default depth of 5 lists frames 1 through 6, or fewer if the stack is
    ''' shorter.
    ''' </summary>
    Private Function GetStackTraceString(Optional ByVal iDepth As Integer = 5) As String
        Dim sb As New System.Text.StringBuilder
        Try
            Dim st As System.Diagnostics.StackTrace = New System.Diagnostics.StackTrace()
            sb.AppendLine("-Calling Functions---------------------------")
            For i As Integer = 1 To st.FrameCount - 1
                sb.AppendLine(GetCallingFunction(i, st))
                If i > iDepth Then
                    Exit For
                End If
            Next
            Return sb.ToString
        Catch ex As Exception
            Return "Error Getting Stack Trace"
        End Try
    End Function

    ''' <summary>
    ''' Returns only the method name, padded with a space on each side.
    ''' </summary>
    Private Function GetCallingFunction(ByVal iDepth As Integer, ByVal stackTrace As System.Diagnostics.StackTrace) As String
        Dim tm As System.Reflection.MethodBase = stackTrace.GetFrame(iDepth).GetMethod
        Return String.Format("  {0} ", tm.Name)
    End Function

    ''' <summary>
    ''' Builds a report block with a timestamp, the application title and four-part version, the
    ''' calling method names, and the exception message and stack trace; if building fails part way,
    ''' the partial text is returned.
    ''' </summary>
    Private Function GetExceptionText(ByVal e As Exception, Optional ByVal iDepth As Integer = 20) As String
        Dim sb As New System.Text.StringBuilder
        Try
            sb.AppendLine("--------------------------------------------")
            sb.AppendLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            sb.AppendLine("Please email this file to support@reports-vendor.example")
            sb.AppendLine("along with a description of what you were doing")
            sb.AppendLine("--------------------------------------------")
            sb.AppendLine("------" & My.Application.Info.Title & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision & "------")
            sb.AppendLine("---Calling Functions---------------------------")
            sb.AppendLine(GetStackTraceString(iDepth))
            sb.AppendLine("---Exception Message--------------------------")
            sb.AppendLine(e.Message)
            sb.AppendLine("---Exception Stack Trace----------------------")
            sb.AppendLine(e.StackTrace)
        Catch ex As Exception
        End Try
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Only logs the event time; the reports themselves run through the job delegates added in
    ''' SetupReportsTimer.
    ''' </summary>
    Sub ScheduleTimerElapsed(ByVal sender As System.Object, ByVal e As Schedule.ScheduledEventArgs)
        RaiseErrorLog("Scheduled Timer Elapsed:" & e.EventTime, LOG_TYPE.DEBUG_INFO)
    End Sub

    Sub ScheduleTimerError(ByVal sender As System.Object, ByVal e As Schedule.ExceptionEventArgs)
        ' Timer failures are logged at error level with the full exception block.
        RaiseErrorLog("Scheduled Timer Error in XPressReports:" & Microsoft.VisualBasic.vbCrLf & GetExceptionText(e.Error), LOG_TYPE.ERROR_LOG)
    End Sub

    ''' <summary>
    ''' Returns False and logs nothing when the load yields Nothing or an id of -1; otherwise sErr
    ''' carries whatever the run wrote into it.
    ''' </summary>
    Public Function RunScheduledReport(ByVal iScheduledReportID As Integer, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = False
        Dim sr As ScheduledReport = m_xpr.LoadScheduledReport(iScheduledReportID, "")
        If sr IsNot Nothing AndAlso sr.id <> -1 Then
            bRes = RunScheduledReportByRep(sr, m_xpr, sErr)
            ' The status is stored before logging, on both success and failure.
            sr.UpdateStatus(bRes, sErr, sErr)
            If bRes Then
                RaiseErrorLog("RunScheduledReport Success " & sr.name & vbCrLf & sErr, LOG_TYPE.DEBUG_INFO)
            Else
                RaiseErrorLog("RunScheduledReport Error " & sr.name & vbCrLf & sErr, LOG_TYPE.ERROR_LOG)
            End If

        End If
        Return bRes
    End Function

    ''' <summary>
    ''' Shared, so callers can run an already loaded report against any IXPressReports. A Nothing
    ''' report returns False and leaves sErr unchanged.
    ''' </summary>
    Public Shared Function RunScheduledReportByRep(ByVal sr As ScheduledReport, ByVal c_xpr As IXPressReports, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = False
        Dim sAttachment As String = ""
        If sr IsNot Nothing Then

            ' Both ends of each holiday are inclusive and only dates are compared, so a holiday
            ' that starts and ends on the same day blocks the whole day. The first match stops the
            ' run with False and a debug database log entry.
            If sr.apply_holidays Then
                For Each oHoliday As Holiday In sr.liHolidays
                    If Now.Date >= oHoliday.start_date.Date And Now.Date <= oHoliday.end_date.Date Then
                        sErr = " Holiday - " & oHoliday.name & "( " & oHoliday.start_date & "-" & oHoliday.end_date & " ) applicable for scheduled report. Not Running now. " & sr.id & ":" & sr.name
                        DatabaseLogger.AddToDatabaseLog(sErr, LOG_TYPE.DEBUG_INFO, LOG_SOURCE.XPRESS_REPORTS)
                        bRes = False
                        RunScheduledReportByRep = bRes
                        Exit Function
                    End If
                Next
            End If

            If sr.exclude_timeframe_enabled Then
                ' Uses the same inclusive, date-only comparison as the holiday check.
                If Now.Date >= sr.exclude_timeframe_start_date.Date And Now.Date <= sr.exclude_timeframe_end_date.Date Then
                    sErr = "This Date Range is Excluded by the Scheduled Report. Not Running now. " & sr.id & ":" & sr.name
                    DatabaseLogger.AddToDatabaseLog(sErr, LOG_TYPE.DEBUG_INFO, LOG_SOURCE.XPRESS_REPORTS)
                    bRes = False
                    RunScheduledReportByRep = bRes
                    Exit Function
                End If
            End If

            ' Built only after the skip checks, so skipped runs never assemble parameters.
            Dim vals As XPRReportValues = sr.BuildReportValues
            Dim sExt As String = ""
            ' Any other output type leaves sExt empty, so the file name gets no extension.
            If sr.report.report_file_type = OUTPUTMODES.PDF Then
                sExt = ".pdf"
            ElseIf sr.report.report_file_type = OUTPUTMODES.CSV Then
                sExt = ".csv"
            ElseIf sr.report.report_file_type = OUTPUTMODES.EXCEL Then
                sExt = ".xlsx"
            End If
            If sr.report_alert_type = ReportAlertTypes.ALERT_EMAIL Or sr.report_alert_type = ReportAlertTypes.ALERT_EMAILFILE Then ' Email = 0, 2
                ' report_alert_filename is a composite format string that receives Now as {0}. For
                ' example, "Sales_{0:yyyyMMdd}" with a PDF report gives the temp folder, then
                ' "Sales_", then the eight-digit date, then ".pdf". A stale file with that name is
                ' deleted first.
                sAttachment = Path.GetTempPath & String.Format(sr.report_alert_filename, Now) & sExt
                If IO.File.Exists(sAttachment) Then
                    IO.File.Delete(sAttachment)
                End If
            ElseIf sr.report_alert_type = ReportAlertTypes.ALERT_FILE Then ' file = 1
                ' For file alerts report_alert_data is the target folder, joined directly to the
                ' name with no separator added.
                sAttachment = sr.report_alert_data & String.Format(sr.report_alert_filename, Now) & sExt
            End If
            Dim iMode As GenerationModes = GenerationModes.Save
            Dim sSendReportData As String = ""
            ' Only email-file alerts with non-empty alert data pass that data to GenerateReport;
            ' every other case passes an empty string.
            If sr.report_alert_type = ReportAlertTypes.ALERT_EMAILFILE And Not String.IsNullOrEmpty(sr.report_alert_data) Then
                sSendReportData = sr.report_alert_data
            End If

            Dim bData As Byte() = Nothing
            ' Always uses Save mode, so the output comes back in bData; send_empty_report and sErr
            ' are passed through.
            bRes = c_xpr.GenerateReport(sr.report, vals, iMode, bData, sSendReportData, sr.send_empty_report, sErr)
            If bRes Then
                If bData IsNot Nothing Then
                    ' Email-file alerts never write a local file; email and file alerts write the
                    ' output to the path built above.
                    If sr.report_alert_type <> ReportAlertTypes.ALERT_EMAILFILE Then ' dont save file when email only 
                        ByteArrayToFile(sAttachment, bData, False, 0)
                    End If
                End If
                If sr.report_alert_type = ReportAlertTypes.ALERT_EMAIL Then '0
                    ' Only plain email alerts send from here, and the send result replaces bRes,
                    ' so a failed send returns False even after successful generation.
                    bRes = c_xpr.SendEmailReport(sr.report_alert_data, sr.name, "", sAttachment, True, sErr)
                ElseIf sr.report_alert_type = ReportAlertTypes.ALERT_FILE Then ' created ok 
                ElseIf sr.report_alert_type = ReportAlertTypes.ALERT_EMAILFILE Then '2

                End If
            End If
        End If
        RunScheduledReportByRep = bRes
    End Function


    ''' <summary>
    ''' The timer is released only when disposing is True, but disposedValue is set either way, so
    ''' later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If cReportTimer IsNot Nothing Then
                    cReportTimer.ClearJobs()
                    cReportTimer.Dispose()
                    cReportTimer = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
