' Stand-in for the maker's Ralvaria.Utilities logging: the logger delegate a hosting program
' hands to XPressReports, the kinds and sources of log entries, and DatabaseLogger, which
' appends entries to a log file in the application data folder.
Namespace Ralvaria.Utilities.Logging

    Public Enum LOG_TYPE
        DEBUG_INFO = 0
        ERROR_LOG = 1
        DB_ERROR = 2
    End Enum

    Public Enum LOG_SOURCE
        XPRESS_REPORTS = 0
        DATABASE = 1
    End Enum

    Public Delegate Sub WriteLogDelegate(sMsg As String, eType As LOG_TYPE, eSource As LOG_SOURCE)

    Public Class DatabaseLogger
        Private Shared ReadOnly m_oLock As New Object

        ''' <summary>The file the entries go to: XPressReports.log in the application data folder.</summary>
        Public Shared Function LogFilePath() As String
            Return GetAndCreateAppDataPath(True) & "XPressReports.log"
        End Function

        ''' <summary>Appends one line "time [type] [source] message"; a failure to write is ignored.</summary>
        Public Shared Sub AddToDatabaseLog(sMsg As String, eType As LOG_TYPE, eSource As LOG_SOURCE)
            Dim sLine As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & eType.ToString() & "] [" & eSource.ToString() & "] " & sMsg & Environment.NewLine
            SyncLock m_oLock
                Try
                    File.AppendAllText(LogFilePath(), sLine)
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub
    End Class

End Namespace
