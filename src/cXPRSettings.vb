' Holds report generation, export and SMTP mail settings that are stored in a database as named
' values through m_dbConn. The constructor loads every value into the backing fields. Each
' DataMember property setter stores its value and immediately writes it under a fixed key. Setting
' WaitToUpdateDB to True suppresses those per-property writes, so a caller can change several
' settings and then persist them all in one transaction with SaveAllSettings. The same key strings
' appear in the setters, SaveAllSettings and GetSettings, so a key renamed in one place must be
' renamed in all three.
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports Ralvaria.Utilities.modGeneral

<DataContract()> Public Class cXPRSettings

    'Report Generation
    Private m_GenerationMode As modXPressReportsEnums.GenerationModes = modXPressReportsEnums.GenerationModes.SaveAndOpen   'use the enumerations here to determine what format we produce
    Private m_bSwitchOnSuccessfulQuery As Boolean = False
    Private m_sReportLocation As String = ""

    Private m_sDefaultExportLocation As String = ""
    Private m_bExportIncludeFilters As Boolean = False

    'SMTP Details for Email
    Private m_sSMTPServer As String
    Private m_sSMTPAccountName As String
    Private m_sSMTPPassword As String
    ''' <summary>
    ''' Kept as text; SmtpPort parses it on read and stores the integer it is given as its string
    ''' form.
    ''' </summary>
    Private m_sSMTPPort As String
    Private m_sSMTPFrom As String
    Private m_sSMTPAdminEmailAddress As String
    Private m_iSMTPAuthenticationMethod As Integer
    Private m_iSMTPAuthenticationOption As Integer
    Private m_iSMTPSslStartupMode As Integer
    Private m_iSMTPSecurityProtocol As Integer

    ''' <summary>
    ''' While True, SaveSettingToDB reports success without writing; SaveAllSettings clears it.
    ''' </summary>
    Private m_bWaitToUpdateDB As Boolean = False
    ''' <summary>
    ''' Set only in the constructor; every load and save goes through it.
    ''' </summary>
    Private m_dbConn As cDbReports = Nothing

    ''' <summary>
    ''' Not a DataMember, so it is left out of serialization. Set it to True before a batch of
    ''' property changes and finish with SaveAllSettings.
    ''' </summary>
    Public Property WaitToUpdateDB() As Boolean
        Get
            Return m_bWaitToUpdateDB
        End Get
        Set(ByVal value As Boolean)
            m_bWaitToUpdateDB = value
        End Set
    End Property

    <DataMember()>
    Public Property DefaultExportLocation() As String
        Get
            Return m_sDefaultExportLocation
        End Get
        Set(ByVal value As String)
            m_sDefaultExportLocation = value
            SaveSettingToDB("default_export_location", value)
        End Set
    End Property

    <DataMember()>
    Public Property ExportIncludeFilters() As Boolean
        Get
            Return m_bExportIncludeFilters
        End Get
        Set(ByVal value As Boolean)
            m_bExportIncludeFilters = value
            SaveSettingToDB("export_include_filters", value)
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Integer over the enum-typed field, converted implicitly in both directions.
    ''' </summary>
    <DataMember()>
    Public Property GenerationMode() As Integer
        Get
            Return m_GenerationMode
        End Get
        Set(ByVal value As Integer)
            m_GenerationMode = value
            SaveSettingToDB("generation_mode", value)
        End Set
    End Property

    <DataMember()>
    Public Property SwitchOnSuccessfulQuery() As Boolean
        Get
            Return m_bSwitchOnSuccessfulQuery
        End Get
        Set(ByVal value As Boolean)
            m_bSwitchOnSuccessfulQuery = value
            SaveSettingToDB("switch_on_successful_query", value)
        End Set
    End Property

    <DataMember()>
    Public Property ReportLocation() As String
        Get
            Return m_sReportLocation
        End Get
        Set(ByVal value As String)
            m_sReportLocation = value
            SaveSettingToDB("report_location", value)
        End Set
    End Property

    <DataMember()>
    Public Property SmtpServer() As String
        Get
            Return m_sSMTPServer
        End Get
        Set(ByVal value As String)
            m_sSMTPServer = value
            SaveSettingToDB("smtp_server", m_sSMTPServer)
        End Set
    End Property

    <DataMember()>
    Public Property SmtpAccountName() As String
        Get
            Return m_sSMTPAccountName
        End Get
        Set(ByVal value As String)
            m_sSMTPAccountName = value
            SaveSettingToDB("smtp_account_name", m_sSMTPAccountName)
        End Set
    End Property

    <DataMember()>
    Public Property SmtpPassword() As String
        Get
            Return m_sSMTPPassword
        End Get
        Set(ByVal value As String)
            m_sSMTPPassword = value
            SaveSettingToDB("smtp_password", m_sSMTPPassword)
        End Set
    End Property

    <DataMember()>
    Public Property SmtpPort() As Integer
        Get
            ' Integer.TryParse sets iRet to 0 on failure, so an empty or non-numeric stored value
            ' reads as 0, not -1, while "587" reads as 587.
            Dim iRet As Integer = -1
            Integer.TryParse(m_sSMTPPort, iRet)
            Return iRet
        End Get
        Set(ByVal value As Integer)
            m_sSMTPPort = value
            SaveSettingToDB("smtp_port", m_sSMTPPort)
        End Set
    End Property

    <DataMember()>
    Public Property SmtpFrom() As String
        Get
            Return m_sSMTPFrom
        End Get
        Set(ByVal value As String)
            m_sSMTPFrom = value
            SaveSettingToDB("smtp_from", m_sSMTPFrom)
        End Set
    End Property

    <DataMember()>
    Public Property SmtpAdminEmailAddress() As String
        Get
            Return m_sSMTPAdminEmailAddress
        End Get
        Set(ByVal value As String)
            m_sSMTPAdminEmailAddress = value
            SaveSettingToDB("smtp_admin_email_address", m_sSMTPAdminEmailAddress)
        End Set
    End Property
    <DataMember()>
    Public Property SmtpAuthenticationMethod() As Integer
        Get
            Return m_iSMTPAuthenticationMethod
        End Get
        Set(ByVal value As Integer)
            m_iSMTPAuthenticationMethod = value
            SaveSettingToDB("smtp_authentication_method", m_iSMTPAuthenticationMethod)
        End Set
    End Property
    <DataMember()>
    Public Property SmtpAuthenticationOption() As Integer
        Get
            Return m_iSMTPAuthenticationOption
        End Get
        Set(ByVal value As Integer)
            m_iSMTPAuthenticationOption = value
            SaveSettingToDB("smtp_authentication_option", m_iSMTPAuthenticationOption)
        End Set
    End Property
    <DataMember()>
    Public Property SmtpSslStartupMode() As Integer
        Get
            Return m_iSMTPSslStartupMode
        End Get
        Set(ByVal value As Integer)
            m_iSMTPSslStartupMode = value
            SaveSettingToDB("smtp_ssl_startup_mode", m_iSMTPSslStartupMode)
        End Set
    End Property
    <DataMember()>
    Public Property SmtpSecurityProtocol() As Integer
        Get
            Return m_iSMTPSecurityProtocol
        End Get
        Set(ByVal value As Integer)
            m_iSMTPSecurityProtocol = value
            SaveSettingToDB("smtp_security_protocol", m_iSMTPSecurityProtocol)
        End Set
    End Property

    ''' <summary>
    ''' Setters call this with only a name and value and ignore its result and sErr. SaveAllSettings
    ''' passes its own connection and transaction, so all of its writes join one transaction.
    ''' </summary>
    Private Function SaveSettingToDB(ByVal sName As String, ByVal oValue As Object, Optional ByRef sErr As String = "", Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing) As Boolean
        If m_bWaitToUpdateDB Then Return True
        Return m_dbConn.SaveXPRSetting(sName, oValue, sErr, conn, trans)
    End Function

    Public Sub SaveAllSettings()
        ' Cleared first; otherwise every SaveSettingToDB call below would return True without
        ' writing anything.
        m_bWaitToUpdateDB = False

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Dim sErr As String = ""
        Dim sConnErr As String = ""

        Try
            ' Connection problems are reported through sConnErr, which the Catch below prefers
            ' over the exception message.
            conn = m_dbConn.CreateDbConnection(sConnErr)
            conn.Open()
            trans = conn.BeginTransaction()

            ' The first failed write returns early and skips the remaining keys; the Finally block
            ' still runs.
            If Not SaveSettingToDB("default_export_location", m_sDefaultExportLocation, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("export_include_filters", m_bExportIncludeFilters, sErr, conn, trans) Then Exit Sub
            ' The enum field is stored as its integer value, matching what the GenerationMode
            ' setter writes.
            If Not SaveSettingToDB("generation_mode", CInt(m_GenerationMode), sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("switch_on_successful_query", m_bSwitchOnSuccessfulQuery, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("report_location", m_sReportLocation, sErr, conn, trans) Then Exit Sub

            'Email Server Configuration
            If Not SaveSettingToDB("smtp_server", m_sSMTPServer, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("smtp_account_name", m_sSMTPAccountName, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("smtp_password", m_sSMTPPassword, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("smtp_port", m_sSMTPPort, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("smtp_from", m_sSMTPFrom, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("smtp_admin_email_address", m_sSMTPAdminEmailAddress, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("smtp_authentication_method", m_iSMTPAuthenticationMethod, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("smtp_authentication_option", m_iSMTPAuthenticationOption, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("smtp_ssl_startup_mode", m_iSMTPSslStartupMode, sErr, conn, trans) Then Exit Sub
            If Not SaveSettingToDB("smtp_security_protocol", m_iSMTPSecurityProtocol, sErr, conn, trans) Then Exit Sub

        Catch ex As Exception
            ' The original exception is kept as the inner exception.
            Throw New Exception(If(sConnErr <> "", sConnErr, ex.Message), ex)
        Finally
            ' Runs on every way out, including the early returns above, so the transaction and
            ' connection are released each time.
            If Not trans Is Nothing Then
                trans.Commit()
                trans.Dispose()
                trans = Nothing
            End If
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
     End Sub

    ''' <summary>
    ''' Reads straight into the fields rather than through the properties, so loading writes nothing
    ''' back. If any read throws, only the five report and export settings are reset to defaults;
    ''' the SMTP fields keep whatever was read before the failure.
    ''' </summary>
    Private Sub GetSettings()
        Try
            m_GenerationMode = m_dbConn.GetXPRSetting("generation_mode", modXPressReportsEnums.GenerationModes.SaveAndOpen)
            m_sDefaultExportLocation = NullToString(m_dbConn.GetXPRSetting("default_export_location", ""), "")
            ' True is the default here and in the Catch, whereas the field initialiser is False.
            m_bExportIncludeFilters = NullToBoolean(m_dbConn.GetXPRSetting("export_include_filters", True))
            m_bSwitchOnSuccessfulQuery = NullToBoolean(m_dbConn.GetXPRSetting("switch_on_successful_query", True))
            m_sReportLocation = NullToString(m_dbConn.GetXPRSetting("report_location", ""), "")

            'Email Server Configuration
            m_sSMTPServer = NullToString(m_dbConn.GetXPRSetting("smtp_server", ""), "")
            m_sSMTPAccountName = NullToString(m_dbConn.GetXPRSetting("smtp_account_name", ""), "")
            m_sSMTPPassword = NullToString(m_dbConn.GetXPRSetting("smtp_password", ""), "")
            m_sSMTPPort = NullToString(m_dbConn.GetXPRSetting("smtp_port", ""), "")
            m_sSMTPFrom = NullToString(m_dbConn.GetXPRSetting("smtp_from", ""), "")
            m_sSMTPAdminEmailAddress = NullToString(m_dbConn.GetXPRSetting("smtp_admin_email_address", ""), "")
            m_iSMTPAuthenticationMethod = NullToInteger(m_dbConn.GetXPRSetting("smtp_authentication_method", 0), -1)
            m_iSMTPAuthenticationOption = NullToInteger(m_dbConn.GetXPRSetting("smtp_authentication_option", 0), -1)
            m_iSMTPSslStartupMode = NullToInteger(m_dbConn.GetXPRSetting("smtp_ssl_startup_mode", 0), -1)
            m_iSMTPSecurityProtocol = NullToInteger(m_dbConn.GetXPRSetting("smtp_security_protocol", 0), -1)
        Catch ex As Exception
            m_GenerationMode = modXPressReportsEnums.GenerationModes.SaveAndOpen
            m_sDefaultExportLocation = ""
            m_bExportIncludeFilters = True
            m_bSwitchOnSuccessfulQuery = True
            m_sReportLocation = ""
        End Try
    End Sub

    Public Sub New(ByVal reportDBConnection As IcDbReports)
        ' CType to the concrete cDbReports throws InvalidCastException for any other IcDbReports
        ' implementation.
        m_dbConn = CType(reportDBConnection, cDbReports)

        ' Loaded before the constructor returns, so properties read stored values, or the
        ' GetSettings defaults, from the start.
        GetSettings()
    End Sub

End Class
