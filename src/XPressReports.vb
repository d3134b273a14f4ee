Imports System.ServiceModel
Imports System.Text
Imports MailBee
Imports Ralvaria.Controls.Printing.DataGridViewPrint
Imports Ralvaria.Controls.Printing.DataGridViewPrint.Tools
Imports Ralvaria.Email
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.APP_TYPE
Imports Ralvaria.Utilities.Logging

Imports Reportman.Drawing
Imports Reportman.Reporting

Imports OfficeOpenXml

''' <summary>
''' Each public interface member checks bClient: a client instance forwards the call through a WCF
''' duplex proxy to a remote service, while a non-client instance does the work itself against two
''' database wrappers, g_DbReportConn for report definitions and g_DbAppConn for the application
''' data the reports query. The attribute makes WCF dispatch callbacks to an instance of this type
''' on several threads at once, without marshalling to a synchronization context, and puts exception
''' details into faults.
''' </summary>
<CallbackBehavior(IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class XPressReports
	Implements IXPressReports
	Implements IDisposable

	''' <summary>
	''' Lazily built and opened by XPressReportsProxy, which replaces it whenever its state is
	''' neither Opened nor Opening. CloseProxyClient and CloseChannel set it back to Nothing, and
	''' TimerhandlerAPI pings it directly.
	''' </summary>
	Private _XPRProxyClient As XPressReportsProxyClient = Nothing

	''' <summary>
	''' Assigned only by the client constructor. It is handed to the duplex proxy as the object that
	''' receives server callbacks, and GetCallbackChannel returns it, so on a non-client instance it
	''' stays Nothing.
	''' </summary>
	Private m_callbackClient As IXPressReportsCallbacks = Nothing
	''' <summary>
	''' Shared by every instance in the process and filled on the service side by SubscribeClient.
	''' The key is the callback's GetHashCode, converted to String. The value pairs the client's
	''' remote address text with its callback channel. A concurrent dictionary is used because
	''' ConcurrencyMode.Multiple lets subscribe, unsubscribe and the ReportChanged broadcast run on
	''' different threads at the same time.
	''' </summary>
	Shared connectedClients As New System.Collections.Concurrent.ConcurrentDictionary(Of String, KeyValuePair(Of String, IXPressReportsCallbacks))

	''' <summary>
	''' Keep-alive timer owned by the client side. CreateXPRTimer replaces it and CloseXPRTimer or
	''' CloseChannel disposes it. Each tick runs TimerhandlerAPI.
	''' </summary>
	Private tmrServiceStatus As System.Threading.Timer = Nothing

	''' <summary>
	''' May stay Nothing, in which case LogXPressReportsEvent and RaiseErrorLog drop their messages
	''' silently.
	''' </summary>
	Protected m_Logger As WriteLogDelegate = Nothing
	''' <summary>
	''' Selects the role for every public member. Only the networked constructor sets it to True.
	''' The parameterless and logger constructors set it to False and build local database wrappers.
	''' </summary>
	Protected bClient As Boolean = False

	Private _binding As System.ServiceModel.Channels.Binding = Nothing
	Private _remoteAddress As System.ServiceModel.EndpointAddress = Nothing

	''' <summary>
	''' Sent as the UserName message credential by SetupCredentials. The client constructor fills
	''' both values from the current Windows identity when no user name is given.
	''' </summary>
	Private _username As String = "", _password As String = ""

	Private m_sServiceHostName As String = "", m_iXPRPort As Integer,
		m_sClientName As String = ""
	''' <summary>
	''' Used only when Windows authentication is off. With False, the endpoint carries a DNS
	''' identity built from _certificateIdentity and the service certificate is not validated. With
	''' True, the address has no explicit identity and the certificate must pass PeerOrChainTrust.
	''' </summary>
	Private _validateCertificate As Boolean = False, _certificateIdentity As String = "XPressReportsService"

	''' <summary>
	''' Chooses between the default transport security of NetTcpBinding and the
	''' username-over-certificate setup in BuildBinding. It also decides whether XPressReportsProxy
	''' sets credentials and a certificate validation mode at all.
	''' </summary>
	Private m_bUseWindowsAuth As Boolean = False

	''' <summary>
	''' Wrapper over the database that stores report definitions, filters, sections, files and
	''' schedules. Most server-side members delegate straight to it.
	''' </summary>
	Private g_DbReportConn As cDbReports
	''' <summary>
	''' Wrapper over the application database that report queries run against.
	''' InitializeXPressReports and SetConnStringForAppDB replace or repoint it.
	''' </summary>
	Private g_DbAppConn As Ralvaria.Utilities.IcDb
	Private g_AllowSettingsChange As Boolean = True
	Private g_AllowReportsChanges As Boolean = True
	''' <summary>
	''' Created lazily by InitializeXPressReports or SendEmailReport. UpdateEmailSettings does
	''' nothing while it is still Nothing.
	''' </summary>
	Private g_Settings As cXPRSettings = Nothing
	''' <summary>
	''' The long-lived scheduler built during initialization. Schedule create, update and delete
	''' calls ask it to rebuild its timers. ShutdownXPressReports disposes it.
	''' </summary>
	Private g_ScheduledReportProcessor As cScheduledReportProcessor = Nothing
	''' <summary>
	''' Set only after a fully successful server initialization. From then on
	''' InitializeXPressReports returns True at once, whatever arguments it receives.
	''' </summary>
	Private g_bXPressReportsInitialized As Boolean = False
	''' <summary>
	''' Together with g_bAllowDefaultReportChanges, gates BuildDefaultSQLExportFile, which rewrites
	''' the default-reports SQL files after each change to reports, filters, sections or files.
	''' </summary>
	Private g_bUpdateDefaultReportFile As Boolean = False
	''' <summary>
	''' Target paths for the default-reports export. InitializeXPressReports overwrites them only
	''' with non-empty values, so an empty argument keeps the earlier path.
	''' </summary>
	Private g_sSQLDefaultReportsFile As String = ""
	Private g_sSQLDefaultReportsFilesFilename As String = ""
	''' <summary>
	''' Still False when New_Init_NonClient passes it to the cDbReports constructor. The interface
	''' property setter later pushes new values into g_DbReportConn.
	''' </summary>
	Private g_bAllowDefaultReportChanges As Boolean = False

	Private disposedValue As Boolean ' To detect redundant calls
	''' <summary>
	''' In milliseconds, and used as both the first delay and the period of the keep-alive timer.
	''' CreateXPRTimer resets it to 5000, so changing it elsewhere has no lasting effect.
	''' </summary>
	Private m_iConnectionInterval As Integer = 5000

	Protected Shared Function BuildEndpointURL(ByVal sHost As String, ByVal iPort As Integer) As String
		Return "net.tcp://" & sHost & ":" & iPort & "/xpress_reports"
	End Function

	''' <summary>
	''' Builds the binding used for each new proxy. Message size and reader quotas are raised to
	''' their maximum so large tables and report bytes fit in one message. Close, send and receive
	''' timeouts are ten minutes to allow long report runs, while opening gives up after ten
	''' seconds. Without Windows authentication the user name and password travel as message
	''' credentials over certificate-secured transport, which is why SetupCredentials and the
	''' certificate settings in XPressReportsProxy are needed.
	''' </summary>
	Protected Shared Function BuildBinding(bUseWindowsAuth As Boolean) As Global.System.ServiceModel.NetTcpBinding
		Dim ntbTCP As New NetTcpBinding
		ntbTCP.MaxReceivedMessageSize = Integer.MaxValue 'Send Larger Data Sets To Client in Multiple Calls
		ntbTCP.ReaderQuotas = Global.System.Xml.XmlDictionaryReaderQuotas.Max
		' A process-wide ServicePointManager setting, reapplied each time a binding is built. It
		' affects the process's HTTP connections, not just this binding.
		System.Net.ServicePointManager.DefaultConnectionLimit = 200
		ntbTCP.OpenTimeout = New TimeSpan(0, 0, 10)
		ntbTCP.CloseTimeout = New TimeSpan(0, 10, 0)
		ntbTCP.SendTimeout = New TimeSpan(0, 10, 0)
		ntbTCP.ReceiveTimeout = New TimeSpan(0, 10, 0)
		' Windows authentication keeps NetTcpBinding's default transport security and client
		' credential type. Only the username path switches to TransportWithMessageCredential.
		If bUseWindowsAuth = False Then
			ntbTCP.Security.Transport.ClientCredentialType = Global.System.ServiceModel.TcpClientCredentialType.None
			ntbTCP.Security.Message.ClientCredentialType = Global.System.ServiceModel.MessageCredentialType.UserName
			ntbTCP.Security.Mode = Global.System.ServiceModel.SecurityMode.TransportWithMessageCredential
			ntbTCP.MaxReceivedMessageSize = Integer.MaxValue  'Send Larger Data Sets To Client in Multiple Calls
		End If
		' The reliable session is ordered and drops after five minutes without traffic. The
		' client's keep-alive ping every five seconds (TimerhandlerAPI) keeps it well inside that
		' window.
		If ntbTCP.ReliableSession IsNot Nothing Then
			ntbTCP.ReliableSession.Enabled = True
			ntbTCP.ReliableSession.Ordered = True
			ntbTCP.ReliableSession.InactivityTimeout = New TimeSpan(0, 5, 0)
		End If
		Return ntbTCP
	End Function

	''' <summary>
	''' Shared by the two non-client constructors. It builds both database wrappers from the saved
	''' My.Settings connection strings, so a non-client instance can answer calls before
	''' InitializeXPressReports replaces or repoints them.
	''' </summary>
	Private Sub New_Init_NonClient()
		g_DbReportConn = New cDbReports(My.Settings.ConnectionString, My.Settings.ConnectionType, g_bAllowDefaultReportChanges)
		g_DbAppConn = New Ralvaria.Utilities.cDb(My.Settings.AppDBConnectionString, My.Settings.AppDBConnectionType)
		bClient = False
	End Sub
	''' <summary>
	''' In-process or service-side instance without a logger, so LogXPressReportsEvent and
	''' RaiseErrorLog write nothing.
	''' </summary>
	Public Sub New()
		New_Init_NonClient()
	End Sub
	''' <summary>
	''' Service-side instance that reports through the given logger delegate.
	''' </summary>
	Public Sub New(Logger As WriteLogDelegate)
		m_Logger = Logger
		New_Init_NonClient()
	End Sub

	''' <summary>
	''' Client constructor: it stores connection details only and does not contact the service. The
	''' proxy is opened lazily by the first member call that goes through XPressReportsProxy. The
	''' database wrappers stay Nothing, so on this instance every database-backed member relies on
	''' its bClient branch.
	''' </summary>
	Public Sub New(sHostName As String, iPort As Integer,
		sUsername As String, sPassword As String, sClientName As String, bValidateCertID As Boolean, sCertIdentity As String,
		Logger As WriteLogDelegate, Optional bUseWindowsAuth As Boolean = False)

		' The callback object must exist before the first proxy is built, because the duplex
		' client is constructed around it.
		m_callbackClient = New XPressReportsCallbackClient
		m_Logger = Logger

		m_sClientName = sClientName
		m_iXPRPort = iPort
		m_sServiceHostName = sHostName

		_username = sUsername
		_password = sPassword
		_validateCertificate = bValidateCertID
		_certificateIdentity = sCertIdentity

		m_bUseWindowsAuth = bUseWindowsAuth

		' With no user name given, the logged-on Windows account name becomes the user name and
		' that account's SID string becomes the password sent by SetupCredentials.
		If String.IsNullOrEmpty(_username) Then
			Dim cur As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent
			_username = cur.Name
			_password = cur.User.Value
		End If

		bClient = True
	End Sub

	''' <summary>
	''' With no message, the entry text comes from GetCallingFunction on a fresh stack trace. Many
	''' server-side members call this with no arguments for that reason. bError only chooses between
	''' ERROR_LOG and DEBUG_INFO.
	''' </summary>
	Private Sub LogXPressReportsEvent(Optional ByVal sMessage As String = Nothing, Optional ByVal bError As Boolean = False)
		If m_Logger IsNot Nothing Then
			If sMessage Is Nothing Then
				Dim st As New StackTrace
				sMessage = GetCallingFunction(1, st)
			End If
			If bError Then
				m_Logger.Invoke(sMessage, LOG_TYPE.ERROR_LOG, LOG_SOURCE.XPRESS_REPORTS)
			Else
				m_Logger.Invoke(sMessage, LOG_TYPE.DEBUG_INFO, LOG_SOURCE.XPRESS_REPORTS)
			End If
		End If
	End Sub

	''' <summary>
	''' Lets callers hold an IXPressReports the same way in both roles. A client gets the opened
	''' duplex proxy, and a non-client instance returns itself.
	''' </summary>
	Public Function GetProxy() As IXPressReports Implements IXPressReports.GetProxy
		If (bClient = True) Then
			Return XPressReportsProxy()
		Else
			Return Me
		End If
	End Function

	''' <summary>
	''' Typed duplex client over the service contract. Most members pass their arguments unchanged
	''' to Channel, so ByRef outputs such as sErr come back from the service. The callback object
	''' given to the constructor receives ReportChanged and other callback calls on this side.
	''' </summary>
	Private Class XPressReportsProxyClient
		Inherits DuplexClientBase(Of IXPressReports)
		Implements IXPressReports

		Public Sub New(callbackObject As Object, binding As System.ServiceModel.Channels.Binding,
					   remoteAddress As System.ServiceModel.EndpointAddress)
			' DuplexClientBase wraps callbackObject in an instance context, so server callbacks
			' reach XPressReportsCallbackClient.
			MyBase.New(callbackObject, binding, remoteAddress)
		End Sub

		Public Function ConnectionString() As String Implements IXPressReports.ConnectionString
			Return Channel.ConnectionString()
		End Function

		Public Function ConnectionType() As String Implements IXPressReports.ConnectionType
			Return Channel.ConnectionType()
		End Function

		Public Function RunScheduledReportNow(iScheduledReportID As Integer, ByRef sErr As String) As Boolean Implements IXPressReports.RunScheduledReportNow
			Return Channel.RunScheduledReportNow(iScheduledReportID, sErr)
		End Function

		Public Function RunReportNow(sr As ScheduledReport, ByRef sErr As String) As Boolean Implements IXPressReports.RunReportNow
			Return Channel.RunReportNow(sr, sErr)
		End Function

		Public Sub SetConnStringForAppDB(sConn As String, sConnType As String) Implements IXPressReports.SetConnStringForAppDB
			Channel.SetConnStringForAppDB(sConn, sConnType)
		End Sub

		Public Sub ShutdownXPressReports() Implements IXPressReports.ShutdownXPressReports
			Channel.ShutdownXPressReports()
		End Sub

		Public Sub UpdateEmailSettings(sSmtpServer As String, sSmtpAccountName As String, sSmtpPassword As String, sSmtpPort As String, sSmtpFrom As String, sSMTPAdminEmailAddress As String, iSmtpAuthenticationMethod As Integer, iSmtpAuthenticationOption As Integer, iSMTPSslStartupMode As Integer, iSMTPSecurityProtocol As Integer) Implements IXPressReports.UpdateEmailSettings
			Channel.UpdateEmailSettings(sSmtpServer, sSmtpAccountName, sSmtpPassword, sSmtpPort, sSmtpFrom, sSMTPAdminEmailAddress, iSmtpAuthenticationMethod, iSmtpAuthenticationOption, iSMTPSslStartupMode, iSMTPSecurityProtocol)
		End Sub

		Public Sub SetConnString(sConnString As String, sConnType As String) Implements IXPressReports.SetConnString
			Channel.SetConnString(sConnString, sConnType)
		End Sub

		Public Sub AddNewDBParameter(ByRef cmd As Common.DbCommand, sFieldName As String, oData As Object) Implements IXPressReports.AddNewDBParameter
			Channel.AddNewDBParameter(cmd, sFieldName, oData)
		End Sub

		Public Sub CloseCmdAndConn(ByRef cmd As Common.DbCommand, ByRef conn As Common.DbConnection) Implements IXPressReports.CloseCmdAndConn
			Throw New NotImplementedException()
		End Sub

		Public Sub FillComboBoxFromDB(ByRef cbo As Object, sSQL As String, Optional sItemToSelect As String = "", Optional bForceSelection As Boolean = False, Optional iItemIDToSelect As Integer = -1, Optional bHasIdField As Boolean = True, Optional sFieldToSelect As String = "name", Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional bHasListIdField As Boolean = False) Implements IXPressReports.FillComboBoxFromDB
			Channel.FillComboBoxFromDB(cbo, sSQL, sItemToSelect, bForceSelection, iItemIDToSelect, bHasIdField, sFieldToSelect, conn, trans, bHasListIdField)
		End Sub

		''' <summary>
		''' Used both as an explicit connectivity check and as the periodic keep-alive from
		''' TimerhandlerAPI.
		''' </summary>
		Public Function Connect() As Boolean Implements IXPressReports.Connect
			Return Channel.Connect()
		End Function

		''' <summary>
		''' Auto-implemented, so the value lives on this proxy object only and is not sent to the
		''' service.
		''' </summary>
		Public Property g_bAllowDefaultReportChanges As Boolean Implements IXPressReports.g_bAllowDefaultReportChanges

		Public Property g_AllowReportsChanges() As Boolean Implements IXPressReports.g_AllowReportsChanges
			Get
				Throw New NotImplementedException("no bueno")
			End Get
			Set(value As Boolean)
				Throw New NotImplementedException("no bueno")
			End Set
		End Property

		Public Function BuildDefaultReportFormat(sName As String) As String Implements IXPressReports.BuildDefaultReportFormat
			Return Channel.BuildDefaultReportFormat(sName)
		End Function

		Public Function BuildDefaultReportName(sName As String) As String Implements IXPressReports.BuildDefaultReportName
			Return Channel.BuildDefaultReportName(sName)
		End Function

		''' <summary>
		''' baFileDataOut and sErr are ByRef, so the generated bytes and any error text come back
		''' from the service in the reply.
		''' </summary>
		Public Function GenerateReport(rep As ReportInformation, rv As XPRReportValues, genMode As modXPressReportsEnums.GenerationModes, ByRef baFileDataOut() As Byte, printSettings As String, bGenerateEmptyReport As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.GenerateReport
			Return Channel.GenerateReport(rep, rv, genMode, baFileDataOut, printSettings, bGenerateEmptyReport, sErr)
		End Function

		Public Function GetDataTableBySQLFromAppDB(sSQL As String, ByRef sErr As String) As DataTable Implements IXPressReports.GetDataTableBySQLFromAppDB
			Return Channel.GetDataTableBySQLFromAppDB(sSQL, sErr)
		End Function

		Public Function GetFieldsForTableFromAppDB(sTable As String, ByRef sErr As String) As List(Of String) Implements IXPressReports.GetFieldsForTableFromAppDB
			Return Channel.GetFieldsForTableFromAppDB(sTable, sErr)
		End Function

		Public Function GetTablesFromAppDB(ByRef sErr As String) As List(Of String) Implements IXPressReports.GetTablesFromAppDB
			Return Channel.GetTablesFromAppDB(sErr)
		End Function

		Public Function InitializeXPressReports(sReportsConnString As String, sReportsConnType As String, sAppConnString As String, sAppConnType As String,
												bAllowReportsChanges As Boolean, bUpdateDefaultReportFile As Boolean, sSQLDefaultReportsFile As String, sSQLDefaultReportsFilesFilename As String, sCurrentCultureInfo As String, ByRef sErr As String) As Boolean Implements IXPressReports.InitializeXPressReports
			Return Channel.InitializeXPressReports(sReportsConnString, sReportsConnType, sAppConnString, sAppConnType, bAllowReportsChanges, bUpdateDefaultReportFile, sSQLDefaultReportsFile, sSQLDefaultReportsFilesFilename, sCurrentCultureInfo, sErr)
		End Function

		''' <summary>
		''' Returns PNG bytes rendered on the service, or Nothing. sErr comes back ByRef with the
		''' reason.
		''' </summary>
		Public Function PreviewReportMan(sReportQuery As List(Of String), sReportData As String, ByRef sErr As String, iWidth As Integer, iHeight As Integer, iPage As Integer, aoParamNames() As Object, aoParamValues() As Object, rv As XPRReportValues, iLimitOnPreview As Integer, iCommandTimeout As Integer) As Byte() Implements IXPressReports.PreviewReportMan
			Return Channel.PreviewReportMan(sReportQuery, sReportData, sErr, iWidth, iHeight, iPage, aoParamNames, aoParamValues, rv, iLimitOnPreview, iCommandTimeout)
		End Function

		Public Function ProcessFilters(ByRef sSQL As String, rd As XPRReportValues, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.ProcessFilters
			Return Channel.ProcessFilters(sSQL, rd, sErr)
		End Function

		Public Function ReturnConnectionStringFromAppDB() As String Implements IXPressReports.ReturnConnectionStringFromAppDB
			Return Channel.ReturnConnectionStringFromAppDB()
		End Function

		Public Function SendEmailReport(sEmailAddresses As String, sSubject As String, sBody As String, sAttachmentFilename As String, bSynchronous As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.SendEmailReport
			Return Channel.SendEmailReport(sEmailAddresses, sSubject, sBody, sAttachmentFilename, bSynchronous, sErr)
		End Function

		Public Function TestConnectionFromAppDB(Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.TestConnectionFromAppDB
			Return Channel.TestConnectionFromAppDB(sErr)
		End Function

		Public Function ReplaceFilterParamsWithDataFromQuery(ByRef sFullString As String, sPlaceholder As String, sQuery As String, sIdName As String, sValueName As String, sErr As String, sValues As String) As Boolean Implements IXPressReports.ReplaceFilterParamsWithDataFromQuery
			Return Channel.ReplaceFilterParamsWithDataFromQuery(sFullString, sPlaceholder, sQuery, sIdName, sValueName, sErr, sValues)
		End Function

		Function AddSection(sSectionName As String, iSortOrder As Integer, ByRef iSectionID As Integer, ByRef sErr As String) As Boolean Implements IXPressReports.AddSection
			Return Channel.AddSection(sSectionName, iSortOrder, iSectionID, sErr)
		End Function

		Function CreateFilter(fil As XPRFilter, ByRef sErr As String, Optional ByRef iLastInsertedId As Integer = -1) As Boolean Implements IXPressReports.CreateFilter
			Return Channel.CreateFilter(fil, sErr, iLastInsertedId)
		End Function

		Public Function CreateScheduledReport(sr As ScheduledReport, ByRef sErr As String, ByRef iReportID As Integer) As Boolean Implements IXPressReports.CreateScheduledReport
			Return Channel.CreateScheduledReport(sr, sErr, iReportID)
		End Function

		Public Function DeleteFile(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteFile
			Return Channel.DeleteFile(iID, sErr)
		End Function

		Public Function DeleteFilter(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteFilter
			Return Channel.DeleteFilter(iID, sErr)
		End Function

		Public Function DeleteReport(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteReport
			Return Channel.DeleteReport(iID, sErr)
		End Function

		Public Function DeleteScheduledReport(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteScheduledReport
			Return Channel.DeleteScheduledReport(iID, sErr)
		End Function

		Public Function DeleteSection(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteSection
			Return Channel.DeleteSection(iID, sErr)
		End Function

		Public Function GetAllFilterInfo(ByRef sErr As String) As List(Of XPRFilter) Implements IXPressReports.GetAllFilterInfo
			Return Channel.GetAllFilterInfo(sErr)
		End Function

		Function GetFileList(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetFileList
			Return Channel.GetFileList(sErr)
		End Function

		Function GetFiltersList(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetFiltersList
			Return Channel.GetFiltersList(sErr)
		End Function

		Function GetListOfFiles(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetListOfFiles
			Return Channel.GetListOfFiles(sErr)
		End Function

		Function GetListOfFilters(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetListOfFilters
			Return Channel.GetListOfFilters(sErr)
		End Function

		Function GetListOfFiltersFromIDs(liwiReports As List(Of Integer), Optional sErr As String = "") As List(Of XPRFilter) Implements IXPressReports.GetListOfFiltersFromIDs
			Return Channel.GetListOfFiltersFromIDs(liwiReports, sErr)
		End Function

		Public Function GetVisibleSections(bVisible As Boolean, ByRef sErr As String) As List(Of XPRReportSection) Implements IXPressReports.GetVisibleSections
			Return Channel.GetVisibleSections(bVisible, sErr)
		End Function

		Public Function GetListOfSections(ByRef sErr As String) As List(Of ItemWithID) Implements IXPressReports.GetListOfSections
			Return Channel.GetListOfSections(sErr)
		End Function
		Function GetReportsList(ByRef sErr As String) As List(Of ItemWithID) Implements IXPressReports.GetReportsList
			Return Channel.GetReportsList(sErr)
		End Function

		Function GetReportType(iId As Integer, Optional ByRef sErr As String = "") As modXPressReportsEnums.ReportEngine Implements IXPressReports.GetReportType
			Return Channel.GetReportType(iId, sErr)
		End Function

		Function GetScheduledReportsList(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetScheduledReportsList
			Return Channel.GetScheduledReportsList(sErr)
		End Function

		Function LoadFile(iID As Integer, Optional ByRef sErr As String = "") As Hashtable Implements IXPressReports.LoadFile
			Return Channel.LoadFile(iID, sErr)
		End Function

		Function LoadFilter(iID As Integer, Optional ByRef sErr As String = "") As XPRFilter Implements IXPressReports.LoadFilter
			Return Channel.LoadFilter(iID, sErr)
		End Function

		Function LoadReport(iID As Integer, Optional ByRef sErr As String = "") As ReportInformation Implements IXPressReports.LoadReport
			Return Channel.LoadReport(iID, sErr)
		End Function

		Function LoadReportByName(sName As String, Optional ByRef sErr As String = "") As ReportInformation Implements IXPressReports.LoadReportByName
			Return Channel.LoadReportByName(sName, sErr)
		End Function

		Function LoadScheduledReport(iID As Integer, Optional ByRef sErr As String = "") As ScheduledReport Implements IXPressReports.LoadScheduledReport
			Return Channel.LoadScheduledReport(iID, sErr)
		End Function
		Function LoadSection(iID As Integer, Optional ByRef sErr As String = "") As XPRReportSection Implements IXPressReports.LoadSection
			Return Channel.LoadSection(iID, sErr)
		End Function

		Function RemoveSection(iSectionId As String, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.RemoveSection
			Return Channel.RemoveSection(iSectionId, sErr)
		End Function

		Function SaveNewOrClonedFile(lsFields As List(Of String), loData As List(Of Object), ByRef sErr As String, Optional ByRef iLastInsertedId As Integer = -1) As Boolean Implements IXPressReports.SaveNewOrClonedFile
			Return Channel.SaveNewOrClonedFile(lsFields, loData, sErr, iLastInsertedId)
		End Function

		Public Function SaveNewOrClonedReport(lsFields As List(Of String), loData As List(Of Object), ByRef sErr As String, ByRef iLastInsertedId As Integer, liwiFilters As List(Of Ralvaria.Forms.ItemWithID)) As Object Implements IXPressReports.SaveNewOrClonedReport
			Return Channel.SaveNewOrClonedReport(lsFields, loData, sErr, iLastInsertedId, liwiFilters)
		End Function

		Function SaveReportToSection(iReportID As Integer, iSectionId As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.SaveReportToSection
			Return Channel.SaveReportToSection(iReportID, iSectionId, sErr)
		End Function

		Function SQLExport(liReports As List(Of Integer), bIncludeFilters As Boolean, sFilePath As String, sReportFilesSQLFilePath As String, ByRef sErr As String) As String Implements IXPressReports.SQLExport
			Return Channel.SQLExport(liReports, bIncludeFilters, sFilePath, sReportFilesSQLFilePath, sErr)
		End Function

		Public Function UpdateAllSectionOrders(tvw As TreeNodeCollection, ByRef sErr As String) As Boolean Implements IXPressReports.UpdateAllSectionOrders
			Return Channel.UpdateAllSectionOrders(tvw, sErr)
		End Function

		Public Function UpdateFilter(fil As XPRFilter, sErr As String) As Boolean Implements IXPressReports.UpdateFilter
			Return Channel.UpdateFilter(fil, sErr)
		End Function

		Function UpdateIndicies(htOrder As Hashtable, iReportId As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.UpdateIndicies
			Return Channel.UpdateIndicies(htOrder, iReportId, sErr)
		End Function

		Function UpdateReport(lsFields As List(Of String), loData As List(Of Object), iRowId As Integer, ByRef sErr As String, lwiFilters As List(Of ItemWithID)) As Boolean Implements IXPressReports.UpdateReport
			Return Channel.UpdateReport(lsFields, loData, iRowId, sErr, lwiFilters)
		End Function

		Public Function UpdateScheduledReport(sr As ScheduledReport, ByRef sErr As String) As Boolean Implements IXPressReports.UpdateScheduledReport
			Return Channel.UpdateScheduledReport(sr, sErr)
		End Function

		Public Function UpdateScheduledReportErrorTimes(iScheduledReportID As Integer, bSuccess As Boolean, sErrorMsg As String) As Boolean Implements IXPressReports.UpdateScheduledReportErrorTimes
			Return Channel.UpdateScheduledReportErrorTimes(iScheduledReportID, bSuccess, sErrorMsg)
		End Function

		Public Function UpdateSection(sSectionName As String, iSectionId As Integer, iSortOrder As Integer, ByRef sErr As String) As Boolean Implements IXPressReports.UpdateSection
			Return Channel.UpdateSection(sSectionName, iSectionId, iSortOrder, sErr)
		End Function

		Function VerifyReportmanFileDataExists(iId As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.VerifyReportmanFileDataExists
			Return Channel.VerifyReportmanFileDataExists(iId, sErr)
		End Function
		Function CreateOrLookupTableRercordFromIDAndName(sIDValue As String, sNameValue As String, sTablename As String, sfieldname As String, bPartialNameSearch As Boolean, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer Implements IXPressReports.CreateOrLookupTableRercordFromIDAndName
			Return Channel.CreateOrLookupTableRercordFromIDAndName(sIDValue, sNameValue, sTablename, sfieldname, bPartialNameSearch, conn, trans, sErr)
		End Function
		Function DBTypeName(sDbType As String) As String Implements IXPressReports.DBTypeName
			Return Channel.DBTypeName(sDbType)
		End Function
		Function DoRecordsExist(sSQL As String, Optional oParamaters As List(Of Common.DbParameter) = Nothing, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DoRecordsExist
			Return Channel.DoRecordsExist(sSQL, oParamaters, conn, trans, sErr)
		End Function
		Function ExecuteNonQuery(ByRef sSQL As String, Optional ByRef sErr As String = "", Optional connection As Common.DbConnection = Nothing, Optional transaction As Common.DbTransaction = Nothing) As Integer Implements IXPressReports.ExecuteNonQuery
			Return Channel.ExecuteNonQuery(sSQL, sErr, connection, transaction)
		End Function
		Function ExecuteNonQuery(ByRef sSQL As String, lstParams As List(Of Common.DbParameter), Optional ByRef sErr As String = "", Optional connection As Common.DbConnection = Nothing, Optional transaction As Common.DbTransaction = Nothing) As Integer Implements IXPressReports.ExecuteNonQuery
			Return Channel.ExecuteNonQuery(sSQL, lstParams, sErr, connection, transaction)
		End Function
		Function ExecuteStoredProcedure(ByRef sProcedureName As String, ByRef lstParams As List(Of Common.DbParameter), Optional ByRef sErr As String = "", Optional connection As Common.DbConnection = Nothing, Optional transaction As Common.DbTransaction = Nothing) As Integer Implements IXPressReports.ExecuteStoredProcedure
			Return Channel.ExecuteStoredProcedure(sProcedureName, lstParams, sErr, connection, transaction)
		End Function
		Function GetDataRowsBySQL(sSQL As String, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataRowCollection Implements IXPressReports.GetDataRowsBySQL
			Return Channel.GetDataRowsBySQL(sSQL, conn, trans, sErr)
		End Function
		Function GetDataTableBySQL(sSQL As String, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable Implements IXPressReports.GetDataTableBySQL
			' Passes Nothing for the connection and transaction, so the service runs the query on
			' its own connection whatever the caller supplied. The overload below does the same.
			Return Channel.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
		End Function
		Function GetDataTableBySQL(sSQL As String, lstParams As List(Of Common.DbParameter), Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable Implements IXPressReports.GetDataTableBySQL
			Return Channel.GetDataTableBySQL(sSQL, lstParams, Nothing, Nothing, sErr)
		End Function
		Function GetExceptionText(e As Exception, Optional iDepth As Integer = 5) As String Implements IXPressReports.GetExceptionText
			Return Channel.GetExceptionText(e, iDepth)
		End Function
		Function GetSQLForFullName() As String Implements IXPressReports.GetSQLForFullName
			Return Channel.GetSQLForFullName()
		End Function

		Function InsertRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As Common.DbConnection = Nothing, Optional ByRef trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iLastInsertedID As Integer = -1) As Boolean Implements IXPressReports.InsertRecord
			Return Channel.InsertRecord(lsFields, loData, sTable, iRowsAffected, conn, trans, sErr, bCloseConn, iLastInsertedID)
		End Function
		Function SQL_LAST_INSERTED_IDENTITY() As String Implements IXPressReports.SQL_LAST_INSERTED_IDENTITY
			Return Channel.SQL_LAST_INSERTED_IDENTITY()
		End Function
		Function TestConnection(Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.TestConnection
			Return Channel.TestConnection(sErr)
		End Function
		Function UpdateRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, sConnString As String, Optional ByRef sWhere As String = "", Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True) As Integer Implements IXPressReports.UpdateRecord
			Return Channel.UpdateRecord(lsFields, loData, sTable, sConnString, sWhere, iRowsAffected, conn, trans, sErr, bCloseConn)
		End Function

		''' <summary>
		''' Begin/End pairs map to asynchronous contract operations: the service runs the work on a
		''' pool thread and the End call blocks until it finishes.
		''' </summary>
		Public Function BeginGenerateReportAsync(rep As ReportDataContract, callback As AsyncCallback, state As Object) As IAsyncResult Implements IXPressReports.BeginGenerateReportAsync
			Return Channel.BeginGenerateReportAsync(rep, callback, state)
		End Function

		Public Function EndGenerateReportAsync(result As IAsyncResult) As ReportDataContract Implements IXPressReports.EndGenerateReportAsync
			Return Channel.EndGenerateReportAsync(result)
		End Function

		Public Function BeginPreviewReportManAsync(ReportInfo As ReportPreviewDataContract, callback As AsyncCallback, state As Object) As IAsyncResult Implements IXPressReports.BeginPreviewReportManAsync
			Return Channel.BeginPreviewReportManAsync(ReportInfo, callback, state)
		End Function

		Public Function EndPreviewReportManAsync(result As IAsyncResult) As ReportPreviewDataContract Implements IXPressReports.EndPreviewReportManAsync
			Return Channel.EndPreviewReportManAsync(result)
		End Function

		''' <summary>
		''' Returns the raw channel rather than this wrapper, so calls made on the result skip this
		''' class.
		''' </summary>
		Public Function GetProxy() As IXPressReports Implements IXPressReports.GetProxy
			Return Channel
		End Function

		Public Function CancelGenerateReportAsync(ct As System.Threading.CancellationToken) As IAsyncResult Implements IXPressReports.CancelGenerateReportAsync
			Return Channel.CancelGenerateReportAsync(ct)
		End Function

		Public Function BeginGetDataTableBySQLFromAppDBAsync(ReportInfo As GetDataTableBySQLFromAppDBDataContract, callback As AsyncCallback, state As Object) As IAsyncResult Implements IXPressReports.BeginGetDataTableBySQLFromAppDBAsync
			Return Channel.BeginGetDataTableBySQLFromAppDBAsync(ReportInfo, callback, state)
		End Function

		Public Function EndGetDataTableBySQLFromAppDBAsync(result As IAsyncResult) As GetDataTableBySQLFromAppDBDataContract Implements IXPressReports.EndGetDataTableBySQLFromAppDBAsync
			Return Channel.EndGetDataTableBySQLFromAppDBAsync(result)
		End Function

		Public Function GetVisibleReports(bIncludeFileData As Boolean, sReportIDs As String, ByRef sErr As String) As List(Of ReportInformation) Implements IXPressReports.GetVisibleReports
			Return Channel.GetVisibleReports(bIncludeFileData, sReportIDs, sErr)
		End Function


		''' <summary>
		''' After every successful open, XPressReportsProxy calls this so the service registers this
		''' side's callback channel in connectedClients.
		''' </summary>
		Public Sub SubscribeClient() Implements IXPressReports.SubscribeClient
			Channel.SubscribeClient()
		End Sub

		Public Sub UnsubscribeClient() Implements IXPressReports.UnsubscribeClient
			Channel.UnsubscribeClient()
		End Sub

		Public Function GetCallbackChannel() As IXPressReportsCallbacks Implements IXPressReports.GetCallbackChannel
			Throw New NotImplementedException()
		End Function
	End Class

	''' <summary>
	''' Returns a usable proxy, building and opening one when needed. A proxy in any state other
	''' than Opened or Opening (Created, Closing, Closed or Faulted) is aborted and dropped. A new
	''' one gets an address, binding and certificate policy for the configured authentication mode.
	''' An unopened proxy then gets credentials, is opened, subscribes for callbacks and restarts
	''' the keep-alive timer. An open failure is logged, not thrown, so the returned proxy is
	''' unopened and the caller's next call on it fails.
	''' </summary>
	Private Function XPressReportsProxy() As IXPressReports
		If (Not _XPRProxyClient Is Nothing) AndAlso
		   Not ((_XPRProxyClient.State = ServiceModel.CommunicationState.Opened) Or (_XPRProxyClient.State = ServiceModel.CommunicationState.Opening)) Then

			' creating a new one will overlap with the unclosed client.  Closing - setting to nothing will mean it is recreated below
			_XPRProxyClient.Abort()
			' After Abort the object is already closed, so this Close has no further effect. The
			' field is cleared so the next block builds a fresh client.
			_XPRProxyClient.Close()
			_XPRProxyClient = Nothing
		End If
		If _XPRProxyClient Is Nothing Then
			Dim remoteAddress As EndpointAddress = Nothing
			If (m_bUseWindowsAuth = True) Then
				remoteAddress = New EndpointAddress(BuildEndpointURL(m_sServiceHostName, m_iXPRPort))
			Else
				If _validateCertificate = False Then
					' The DNS identity tells WCF which name to expect in the service certificate
					' (by default "XPressReportsService") instead of the host name in the URL.
					remoteAddress = New EndpointAddress(New Uri(BuildEndpointURL(m_sServiceHostName, m_iXPRPort)), System.ServiceModel.EndpointIdentity.CreateDnsIdentity(_certificateIdentity))
				Else
					remoteAddress = New EndpointAddress(BuildEndpointURL(m_sServiceHostName, m_iXPRPort))
				End If
			End If
			_XPRProxyClient = New XPressReportsProxyClient(m_callbackClient, BuildBinding(m_bUseWindowsAuth), remoteAddress)
			If (m_bUseWindowsAuth = False) Then
				If _validateCertificate = True Then
					' PeerOrChainTrust accepts a certificate that is installed as trusted or
					' chains to a trusted root. None, in the other branch, skips the check.
					_XPRProxyClient.ChannelFactory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = ServiceModel.Security.X509CertificateValidationMode.PeerOrChainTrust
				Else
					_XPRProxyClient.ChannelFactory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = ServiceModel.Security.X509CertificateValidationMode.None
				End If
			End If
			' Both handlers are empty. A closed or faulted factory is only noticed by the state
			' test at the top of this method on the next call.
			AddHandler _XPRProxyClient.ChannelFactory.Closed, AddressOf ConnectionToServer_Closed
			AddHandler _XPRProxyClient.ChannelFactory.Faulted, AddressOf ConnectionToServer_Faulted
		End If
		' Skips a proxy that is already Opened or Opening. Faulted is also excluded, though the
		' replacement step above has already swapped out a faulted proxy.
		If (_XPRProxyClient.State <> ServiceModel.CommunicationState.Opened AndAlso _XPRProxyClient.State <> ServiceModel.CommunicationState.Opening AndAlso _XPRProxyClient.State <> CommunicationState.Faulted) Then
			If (m_bUseWindowsAuth = False) Then
				' Credentials must be set before Open, because WCF makes client credentials
				' read-only once the channel is open.
				SetupCredentials(_XPRProxyClient.ClientCredentials)
			End If
			Try
				If _XPRProxyClient.State <> ServiceModel.CommunicationState.Opened Then
					_XPRProxyClient.Open()
				End If
				' Subscribing again after each open means the service keeps one entry per open
				' channel, keyed by that callback's hash.
				_XPRProxyClient.SubscribeClient()
				CreateXPRTimer()
			Catch ex As Exception
				RaiseErrorLog("Error Opening Reports Connection:" + GetExceptionText(ex, 5), "Error")
			End Try
		End If
		Return _XPRProxyClient
	End Function

	''' <summary>
	''' Copies the stored user name and password into the proxy's credentials only when both are
	''' non-empty. Otherwise the credentials keep their defaults.
	''' </summary>
	Private Sub SetupCredentials(ByRef clientCredentials As System.ServiceModel.Description.ClientCredentials)
		'Setup the credentials
		If (Not String.IsNullOrEmpty(_username)) AndAlso (Not String.IsNullOrEmpty(_password)) Then
			clientCredentials.UserName.UserName = _username
			clientCredentials.UserName.Password = _password
		End If
	End Sub
	''' <summary>
	''' Attached to the channel factory's Closed event in XPressReportsProxy. It takes no action.
	''' </summary>
	Private Sub ConnectionToServer_Closed(sender As Object, e As EventArgs)
	End Sub
	''' <summary>
	''' Attached to the channel factory's Faulted event. Recovery happens when XPressReportsProxy
	''' sees the Faulted state on the next call.
	''' </summary>
	Private Sub ConnectionToServer_Faulted(sender As Object, e As EventArgs)
	End Sub

	''' <summary>
	''' Fills two tables keyed by table name: ht gets the parenthesised column list of each
	''' report-storage table, without a CREATE TABLE prefix, and htVersion gets that table's schema
	''' version number. Existing keys are overwritten, so repeated calls leave the same contents.
	''' RunCreationStatements passes the result to AddReportTablesToDatabase.
	''' </summary>
	Public Shared Sub AddXPressReportsCreateTableStatements(ByRef ht As Hashtable, ByRef htVersion As Hashtable)
		htVersion("xpr_reports") = 8
		' Report definitions. report_engine_type and report_file_type hold the values
		' GenerateReport compares against ReportEngine and OUTPUTMODES. sql_query, title,
		' limit_preview_page_one, command_timeout and the grid printing flags are read by
		' GenerateReport through ReportInformation members of the same names.
		ht("xpr_reports") = "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0," +
			 "visible BOOLEAN DEFAULT 1, " +
			"report_engine_type INTEGER DEFAULT 0, " +
			 "report_file_type INTEGER DEFAULT 1, " +
			"sort_order INTEGER DEFAULT 1, " +
			"name VARCHAR(255), " +
			"description VARCHAR(255), " +
			"is_default BOOLEAN DEFAULT 0 NOT NULL, " +
			"version INTEGER DEFAULT 0 NOT NULL, " +
			"center_in_grid BOOLEAN DEFAULT 0 NOT NULL, " +
	   "print_levels_by_levels BOOLEAN DEFAULT 0 NOT NULL, " +
	   "fit_columns_to_sheet BOOLEAN DEFAULT 1 NOT NULL, " +
	   "file_id INTEGER, " +
	   "sql_query TEXT, " +
	   "sql_query_2 TEXT, " +
	   "sql_query_3 TEXT, " +
	   "sorting_options TEXT, " +
	   "filter_text TEXT, " +
	   "font VARCHAR (255), " +
	   "font_color INTEGER, " +
		 "is_custom BOOLEAN DEFAULT 0 NOT NULL, " +
	   "title VARCHAR(255), " +
	  "is_start_date BOOLEAN DEFAULT 1 NOT NULL, " +
	   "is_end_date BOOLEAN DEFAULT 1 NOT NULL, " +
	   "is_start_time BOOLEAN DEFAULT 1 NOT NULL, " +
	   "is_end_time BOOLEAN DEFAULT 1 NOT NULL, " +
	   "parent_section_id INTEGER, " +
	   "limit_preview_page_one INTEGER DEFAULT 0, " +
	   "command_timeout INTEGER DEFAULT 0, " +
	   "created_at TICKS, " +
	   "updated_at TICKS, " +
	   "deleted_at TICKS " +
")"
		' Filter definitions. replace_name is the placeholder token substituted in report SQL.
		' uses_query, query, id_name and value_name decide whether ProcessFilters fills it from a
		' lookup query or from a direct value.
		htVersion("xpr_filters") = 2
		ht("xpr_filters") = "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0," +
		 "name VARCHAR(255), " +
		 "is_default BOOLEAN DEFAULT 0 NOT NULL, " +
		 "version INTEGER DEFAULT 0 NOT NULL, " +
		 "replace_name VARCHAR(255), " +
		 "description VARCHAR(255), " +
		 "uses_query BOOLEAN DEFAULT 1 NOT NULL, " +
		 "load_data BOOLEAN DEFAULT 1 NOT NULL, " +
		 "query TEXT, " +
		 "id_name VARCHAR(255), " +
		 "value_name VARCHAR(255), " +
		 "contains_all_filter BOOLEAN DEFAULT 1 NOT NULL, " +
		 "single_selection BOOLEAN DEFAULT 0 NOT NULL, " +
		 "default_value VARCHAR(255), " +
		"data_type VARCHAR(255), " +
		"created_at TICKS, " +
		"updated_at TICKS, " +
		"deleted_at TICKS " +
")"
		' Link table between reports and filters. filter_index orders a report's filters and
		' default_value holds a per-report default.
		htVersion("xpr_reports_filters") = 2
		ht("xpr_reports_filters") = "(id INTEGER PRIMARY KEY, " +
			"application_id INTEGER DEFAULT 0," +
			"is_default BOOLEAN DEFAULT 0 NOT NULL, " +
			"version INTEGER DEFAULT 0 NOT NULL, " +
			"report_id INTEGER, " +
			"filter_id INTEGER, " +
			"default_value VARCHAR(255), " +
			"filter_index INTEGER, " +
			 "created_at TICKS, " +
		   "updated_at TICKS, " +
		   "deleted_at TICKS " +
")"
		' Named, ordered groups of reports. xpr_reports.parent_section_id refers to them.
		htVersion("xpr_report_sections") = 2
		ht("xpr_report_sections") = "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0," +
			"visible BOOLEAN DEFAULT 1, " +
		   "is_default BOOLEAN DEFAULT 0 NOT NULL, " +
			"version INTEGER DEFAULT 0 NOT NULL, " +
			"sort_order INTEGER DEFAULT 1, " +
			"name VARCHAR(255), " +
		 "created_at TICKS, " +
		 "updated_at TICKS, " +
		 "deleted_at TICKS " +
")"
		' Stored report template files. file_data holds the template text that GenerateReport
		' turns into bytes for the Reportman engine.
		htVersion("xpr_files") = 2
		ht("xpr_files") = "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0," +
		 "is_default BOOLEAN DEFAULT 0 NOT NULL, " +
		 "version INTEGER DEFAULT 0 NOT NULL, " +
			"name VARCHAR(255)," +
		"updated_at TICKS, " +
			"file_data TEXT, " +
		 "created_at TICKS, " +
		 "deleted_at TICKS " +
		") "
		' Name/value pairs such as the SMTP settings read and written through cXPRSettings.
		htVersion("xpr_settings") = 2
		ht("xpr_settings") = "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0," +
			"name VARCHAR(255), " +
			"value VARCHAR(255), " +
		 "created_at TICKS, " +
		 "updated_at TICKS, " +
		 "deleted_at TICKS" +
")"
		' Schedules for running a stored report. They record the last success and failure, where
		' output goes (report_alert_*) and how the time window is computed (timespan_* and
		' exclude_timeframe_*).
		htVersion("xpr_scheduled_reports") = 7
		ht("xpr_scheduled_reports") = "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0," +
			"report_id INTEGER, " +
			 "name VARCHAR(255)," +
			"interval TEXT, " +
			 "last_report_success TICKS, " +
			 "last_report_failure TICKS, " +
			 "last_report_failure_error_message TEXT, " +
			"report_alert_type INTEGER, " +
			 "report_alert_data TEXT, " +
			 "report_alert_filename TEXT, " +
			 "sorting_value TEXT," +
			  "timespan_type INTEGER, " +
			  "send_empty_report BOOLEAN DEFAULT 0 NOT NULL," +
			     "timespan_custom_is_relative BOOLEAN DEFAULT 1 NOT NULL, " +
		 "timespan_custom_is_relative_time BOOLEAN DEFAULT 1 NOT NULL, " +
		 "timespan_custom_relative_now TICKS, " +
		 "timespan_custom_relative_start TICKS, " +
		 "timespan_custom_relative_end TICKS, " +
		 "exclude_timeframe_enabled BOOLEAN DEFAULT 0 NOT NULL, " +
		 "exclude_timeframe_start_date TICKS, " +
		 "exclude_timeframe_end_date TICKS, " +
		 "apply_holidays BOOLEAN DEFAULT 0 NOT NULL, " +
		"updated_at TICKS, " +
		 " created_at TICKS, " +
		 "deleted_at TICKS " +
") "
		' Per-schedule filter values: one row per schedule and filter, with the value to apply
		' when the schedule runs.
		htVersion("xpr_scheduled_reports_filters") = 2
		ht("xpr_scheduled_reports_filters") = "(id INTEGER PRIMARY KEY, application_id INTEGER DEFAULT 0,scheduled_report_id INTEGER, filter_id INTEGER, value TEXT, created_at TICKS, updated_at TICKS, deleted_at TICKS )"
	End Sub

	''' <summary>
	''' Returns the reports connection string.
	''' </summary>
	''' <returns></returns>
	Public Function ConnectionString() As String Implements IXPressReports.ConnectionString
		' On a client the string is the service's reports connection, as the service sees it.
		If (bClient = True) Then
			Return XPressReportsProxy.ConnectionString()
		Else
			Return g_DbReportConn.ConnectionString
		End If
	End Function

	''' <summary>
	''' Returns the Report connections type.
	''' </summary>
	''' <returns></returns>
	Public Function ConnectionType() As String Implements IXPressReports.ConnectionType
		If (bClient = True) Then
			Return XPressReportsProxy.ConnectionType()
		Else
			Return g_DbReportConn.ConnectionType
		End If
	End Function

	''' <summary>
	''' A type of "info", in any letter case, is logged as DEBUG_INFO. Every other type, such as
	''' "Error", is logged as ERROR_LOG.
	''' </summary>
	Private Sub RaiseErrorLog(ByVal sErrorMessage As String, sType As String)
		If m_Logger IsNot Nothing Then
			m_Logger.Invoke(sErrorMessage, IIf(sType.ToLower = "info", LOG_TYPE.DEBUG_INFO, LOG_TYPE.ERROR_LOG), LOG_SOURCE.XPRESS_REPORTS)
		End If
	End Sub


	''' <summary>
	''' Creates the Report Builder Database if it doesn't exist, opens the DB, creates tables
	''' if they don't exist, and updates TV for saved reports.	
	''' If bUpdateDefaultReports is true, then add/update the reports to reference the SQL file
	''' after building the tables.
	''' </summary>
	''' <param name="sReportsConnString">Connection to use for the Report DB.</param>
	''' <param name="sReportsConnType">Db Type to use for ConnString.</param>
	''' <param name="sAppConnString">Connection to use to the App DB (for execution)./</param>
	''' <param name="sAppConnType">Db Type for App DB Connection.</param>
	''' <param name="bAllowReportsChanges"></param>
	''' <param name="bUpdateDefaultReportFile">Also update the reports to reference the Default Report SQL filename. (vs. the XPRDB, O/W Accurace is not guaranteed.</param>
	''' <param name="sSQLDefaultReportsFile"></param>
	''' <param name="sSQLDefaultReportsFilesFilename"></param>
	Public Function InitializeXPressReports(sReportsConnString As String, sReportsConnType As String, sAppConnString As String, sAppConnType As String,
											bAllowReportsChanges As Boolean, bUpdateDefaultReportFile As Boolean, sSQLDefaultReportsFile As String, sSQLDefaultReportsFilesFilename As String, sCurrentCultureInfo As String, ByRef sErr As String) As Boolean Implements IXPressReports.InitializeXPressReports
		' A client forwards the whole call. Initialization then happens in the service process,
		' not on this machine.
		If bClient Then
			Return XPressReportsProxy().InitializeXPressReports(sReportsConnString, sReportsConnType, sAppConnString, sAppConnType, bAllowReportsChanges, bUpdateDefaultReportFile, sSQLDefaultReportsFile, sSQLDefaultReportsFilesFilename, sCurrentCultureInfo, sErr)
		Else
			' Empty arguments fall back to the saved My.Settings values, so a caller may pass ""
			' for any connection it does not want to change.
			If String.IsNullOrEmpty(sReportsConnString) Then sReportsConnString = My.Settings.ConnectionString
			If String.IsNullOrEmpty(sReportsConnType) Then sReportsConnType = My.Settings.ConnectionType
			If String.IsNullOrEmpty(sAppConnString) Then sAppConnString = My.Settings.AppDBConnectionString
			If String.IsNullOrEmpty(sAppConnType) Then sAppConnType = My.Settings.AppDBConnectionType

			LogXPressReportsEvent("Initializing XPressReports" + vbCrLf + "Reports ConnString:" + sReportsConnString + vbCrLf + "AppConnString:" + sAppConnString)

			' Stored before the early return, so the culture is updated even on calls made after
			' initialization.
			My.Settings.SelectedAppCulture = sCurrentCultureInfo

			Dim bSuccess As Boolean = False
			' After one successful run, later calls return True without applying their connection
			' strings or default-report paths.
			If g_bXPressReportsInitialized Then
				Return True
			Else

				g_bUpdateDefaultReportFile = bUpdateDefaultReportFile
				If Not String.IsNullOrEmpty(sSQLDefaultReportsFilesFilename) Then
					g_sSQLDefaultReportsFilesFilename = sSQLDefaultReportsFilesFilename
				End If
				If Not String.IsNullOrEmpty(sSQLDefaultReportsFile) Then
					g_sSQLDefaultReportsFile = sSQLDefaultReportsFile
				End If

				' Runs in order: the reports database (SetConnString also saves it to
				' My.Settings), then the app database, then the settings object, the scheduler and
				' the default reports. Each step runs only if the previous one succeeded, and the
				' first failure leaves its message in sErr.
				bSuccess = CreateReportsDatabase(sErr, False, sReportsConnString, sReportsConnType)
				If (bSuccess = True) Then
					bSuccess = CreateDBAppConnection(sErr, sAppConnString, sAppConnType)

					If (bSuccess) Then
						If g_Settings Is Nothing Then
							g_Settings = New cXPRSettings(g_DbReportConn)
						End If
						If (bClient = False) Then
							If g_ScheduledReportProcessor Is Nothing Then
								' Built once per instance and kept for the service's lifetime. The
								' schedule-changing members ask it to rebuild its timers.
								g_ScheduledReportProcessor = New cScheduledReportProcessor(m_Logger, Me, True)
							End If
							'Add Default Reports if they don't exist
							bSuccess = g_DbReportConn.CreateAndUpdateOrRemoveDefaultReports(sSQLDefaultReportsFile, sSQLDefaultReportsFilesFilename, sErr)
						End If
						' Set only on full success, so a failed initialization can be retried by
						' calling again.
						g_bXPressReportsInitialized = bSuccess
					End If
				End If
				If (bSuccess = True) Then
					LogXPressReportsEvent("Init XPressReports Success ")
				Else
					LogXPressReportsEvent("Init XPressReports Errors: " + sErr, True)
				End If
				Return bSuccess
			End If
		End If
	End Function

	''' <summary>
	''' A client closes its proxy. A service instance disposes the scheduler so scheduled runs stop.
	''' g_bXPressReportsInitialized is not reset, so a later InitializeXPressReports returns early
	''' and does not build a new scheduler.
	''' </summary>
	Public Sub ShutdownXPressReports() Implements IXPressReports.ShutdownXPressReports
		LogXPressReportsEvent("ShutdownXPressReports")
		If bClient Then
			CloseProxyClient()
		Else
			If g_ScheduledReportProcessor IsNot Nothing Then
				g_ScheduledReportProcessor.Dispose()
				g_ScheduledReportProcessor = Nothing
			End If
		End If
	End Sub

	''' <summary>
	''' Replaces the app-database wrapper outright, then tests it. The instance keeps the new
	''' wrapper even when the test fails.
	''' </summary>
	Private Function CreateDBAppConnection(ByRef sErr As String, sConnString As String, sType As String) As Boolean
		g_DbAppConn = New Ralvaria.Utilities.cDb(sConnString, sType)
		Return g_DbAppConn.TestConnection(sErr)
	End Function

	''' <summary>
	''' Points the reports wrapper at the given connection, tests it and creates missing tables.
	''' With bStandalone False, a failed connection is written to Log.txt under the app data path
	''' and returned as an error. With True, it tries CreateDbIfNecessary first.
	''' </summary>
	Private Function CreateReportsDatabase(ByRef sErr As String, bStandalone As Boolean, Optional sConnString As String = Nothing, Optional sConnType As String = Nothing) As Boolean
		SetConnString(sConnString, sConnType)
		Dim bSuccess As Boolean = TestConnection(sErr)
		If Not bSuccess Then
			If bStandalone Then
				bSuccess = CreateDbIfNecessary()
				If Not bSuccess Then
					SaveTextToFile(vbCrLf & "Failed to create database", GetAndCreateAppDataPath(True) & "\Log.txt", "", True)
					sErr = "Failed to create report database: " & sErr
					Return False
				End If
			Else
				SaveTextToFile(vbCrLf & "Database Connection Failed:" & vbCrLf & sErr, GetAndCreateAppDataPath(True) & "\Log.txt", "", True)
				sErr = "Failed to create report tables: " & sErr
				Return False
			End If
		End If
		' Table creation runs on every successful connection. It is what builds or updates the
		' report tables in an existing database.
		If Not g_DbReportConn.CreateDatabaseTables(sErr) Then
			SaveTextToFile(vbCrLf & "Failed to create database tables:" & vbCrLf & sErr, GetAndCreateAppDataPath(True) & "\Log.txt", "", True)
			sErr = "Failed to create report tables: " & sErr
			Return False
		End If
		Return bSuccess
	End Function

	''' <summary>
	''' Standalone setup: it waits until the app data folder is writable, then creates or reuses
	''' reports.db3 there and runs the table statements.
	''' </summary>
	Private Function CreateDbIfNecessary() As Boolean
		Dim bSuccess As Boolean = False
		Dim sAppDataPath As String = GetAndCreateAppDataPath(True)
		Dim bCanWrite As Boolean = False
		Dim sErr As String, sDbFile As String
		Dim sTestErr As String = ""
		TestConnection(sTestErr)
		' Repeats the write, read and delete probe until it succeeds. Each failure shows a
		' blocking message box, so the call does not return while the folder stays unwritable.
		Do
			Try
				' Path pieces are joined with no separator, so the app data path is expected to
				' end in one. At 14:05:09 the probe file is delete-140509.txt.
				Dim sTestFile As String = sAppDataPath & "delete-" & Format(Now, "HHmmss") & ".txt"
				Dim sw As New IO.StreamWriter(sTestFile, False)
				sw.WriteLine("It is okay to delete this file.")
				sw.Close()
				Dim sr As New IO.StreamReader(sTestFile)
				sr.ReadToEnd()
				sr.Close()
				IO.File.Delete(sTestFile)
				bCanWrite = True
			Catch ex As Exception
				MsgBox("Cannot work in the directory: " & vbCrLf & sAppDataPath.Substring(sAppDataPath.LastIndexOf("\") - 1))
			End Try
		Loop Until bCanWrite
		sErr = ""
		sDbFile = GetAndCreateAppDataPath(True) & "reports.db3"
		If IO.File.Exists(sDbFile) Then
			bSuccess = TestConnection(sErr)
			If Not bSuccess Then
				Return False
			End If
			bSuccess = RunCreationStatements(ConnectionString())
			If Not bSuccess Then
				MsgBox(sErr)
			End If
		Else
			' Creating an empty file gives the database a file to open. RunCreationStatements then
			' creates the tables in it.
			Dim swNewDb As New IO.StreamWriter(sDbFile)
			swNewDb.Close()
			bSuccess = RunCreationStatements(ConnectionString())
		End If
		Try
			bSuccess = True
		Catch ex As Exception
			bSuccess = False
		End Try
		Return bSuccess
	End Function

	''' <summary>
	''' Rebuilds the shared create-statement table from AddXPressReportsCreateTableStatements and
	''' hands it to the reports wrapper. Clearing it first drops any entries other code may have
	''' added.
	''' </summary>
	Private Function RunCreationStatements(sConn As String) As Boolean
		Dim sErr As String = ""
		Dim bSuccess As Boolean = False
		modDatabaseReports.g_htXPressReportsCreateStatements.Clear()
		AddXPressReportsCreateTableStatements(modDatabaseReports.g_htXPressReportsCreateStatements, modDatabaseReports.g_htXPressReportsTableVersions)
		If modDatabaseReports.g_htXPressReportsCreateStatements.Count > 0 Then
			bSuccess = g_DbReportConn.AddReportTablesToDatabase(modDatabaseReports.g_htXPressReportsCreateStatements, sErr)
		End If
		Return bSuccess
	End Function

	''' <summary>
	''' The service runs the stored schedule now, using a new processor built for this call rather
	''' than the long-lived g_ScheduledReportProcessor.
	''' </summary>
	Public Function RunScheduledReportNow(iScheduledReportID As Integer, ByRef sErr As String) As Boolean Implements IXPressReports.RunScheduledReportNow
		LogXPressReportsEvent("RunScheduledReportNow: " & iScheduledReportID)
		Dim bSuccess As Boolean = False
		If bClient Then
			bSuccess = XPressReportsProxy().RunScheduledReportNow(iScheduledReportID, sErr)
		Else
			Dim srp As New cScheduledReportProcessor(m_Logger, Me, False)
			bSuccess = srp.RunScheduledReport(iScheduledReportID, sErr)
		End If
		Return bSuccess
	End Function

	''' <summary>
	''' Runs a schedule passed in by the caller, which need not be saved. The shared
	''' RunScheduledReportByRep gets this instance so it can call back into GenerateReport and
	''' SendEmailReport.
	''' </summary>
	Public Function RunReportNow(sr As ScheduledReport, ByRef sErr As String) As Boolean Implements IXPressReports.RunReportNow
		LogXPressReportsEvent("RunReportNow")
		Dim bSuccess As Boolean = False
		If bClient Then
			bSuccess = XPressReportsProxy().RunReportNow(sr, sErr)
		Else
			bSuccess = cScheduledReportProcessor.RunScheduledReportByRep(sr, Me, sErr)
		End If
		Return bSuccess
	End Function

	''' <summary>
	''' The service mails through the SMTP settings held in g_Settings. With bSynchronous True the
	''' result is the real send outcome, with the mailer's error text in sErr. Otherwise True only
	''' means the send was started. Any exception becomes a message in sErr that includes the
	''' subject and body.
	''' </summary>
	Public Function SendEmailReport(sEmailAddresses As String, sSubject As String, sBody As String, sAttachmentFilename As String, bSynchronous As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.SendEmailReport
		Dim bSuccess As Boolean = False
		If bClient Then
			bSuccess = XPressReportsProxy().SendEmailReport(sEmailAddresses, sSubject, sBody, sAttachmentFilename, bSynchronous, sErr)
		Else
			' An empty address list fails at once, before the settings load or the SMTP server
			' build.
			If sEmailAddresses = "" Then
				sErr = "Email Address List Blank"
				LogXPressReportsEvent("SendEmailReport: " & sErr)
				Return False
			End If
			LogXPressReportsEvent("SendEmailReport Start: " & sSubject)
			Try
				If g_Settings Is Nothing Then
					g_Settings = New cXPRSettings(g_DbReportConn)
				End If
				Dim smtpServer As MailBee.SmtpMail.SmtpServer = Nothing
				SmtpDefaultInfo.SmtpBuildDefaultServer(smtpServer, g_Settings.SmtpServer, g_Settings.SmtpPort, g_Settings.SmtpAccountName, g_Settings.SmtpPassword, g_Settings.SmtpAuthenticationMethod, g_Settings.SmtpAuthenticationOption, g_Settings.SmtpSslStartupMode, g_Settings.SmtpSecurityProtocol, "", 10000)
				Dim sendMail As New cSendMailThreaded(smtpServer, g_Settings.SmtpFrom, sEmailAddresses, sSubject, sBody, -1, Nothing, False, sAttachmentFilename)
				sendMail.SendMail(bSynchronous)
				If bSynchronous Then
					bSuccess = sendMail.Succeeded
					If Not bSuccess Then
						sErr = sendMail.ErrorString
					End If
				Else
					bSuccess = True
				End If
			Catch ex As Exception
				sErr = "Failed To Send Email. " & vbCrLf & "Message: " & sSubject & ": " & sBody & vbCrLf & "Error: " & ex.Message
			End Try
			If bSuccess Then
				LogXPressReportsEvent("SendEmailReport Success: " & sSubject)
			Else
				LogXPressReportsEvent("SendEmailReport Failure: " & sSubject)
			End If
		End If
		Return bSuccess
	End Function

	''' <summary>
	''' The service copies each value into g_Settings and saves them all with SaveAllSettings. If
	''' g_Settings has not been created yet (before initialization or any email send) the call
	''' changes nothing and reports no error.
	''' </summary>
	Public Sub UpdateEmailSettings(sSmtpServer As String, sSmtpAccountName As String, sSmtpPassword As String, sSmtpPort As String, sSmtpFrom As String, sSMTPAdminEmailAddress As String, iSmtpAuthenticationMethod As Integer, iSmtpAuthenticationOption As Integer, iSMTPSslStartupMode As Integer, iSMTPSecurityProtocol As Integer) Implements IXPressReports.UpdateEmailSettings
		If bClient Then
			XPressReportsProxy().UpdateEmailSettings(sSmtpServer, sSmtpAccountName, sSmtpPassword, sSmtpPort, sSmtpFrom, sSMTPAdminEmailAddress, iSmtpAuthenticationMethod, iSmtpAuthenticationOption, iSMTPSslStartupMode, iSMTPSecurityProtocol)
		Else
			LogXPressReportsEvent("Update Email Settings")
			If g_Settings IsNot Nothing Then
				Try
					' Raised before the property writes. On failure it is lowered again and the
					' exception is rethrown as a FaultException, so a remote caller receives the
					' message.
					g_Settings.WaitToUpdateDB = True
					g_Settings.SmtpServer = sSmtpServer
					g_Settings.SmtpAccountName = sSmtpAccountName
					g_Settings.SmtpPassword = sSmtpPassword
					' An empty port becomes "0", so the stored port is 0 rather than the -1
					' NullToInteger would give.
					If sSmtpPort = "" Then
						sSmtpPort = "0"
					End If
					g_Settings.SmtpPort = NullToInteger(sSmtpPort, -1)
					g_Settings.SmtpFrom = sSmtpFrom
					g_Settings.SmtpAdminEmailAddress = sSMTPAdminEmailAddress
					g_Settings.SmtpAuthenticationMethod = NullToInteger(iSmtpAuthenticationMethod, -1)
					g_Settings.SmtpAuthenticationOption = NullToInteger(iSmtpAuthenticationOption, -1)
					g_Settings.SmtpSslStartupMode = NullToInteger(iSMTPSslStartupMode, -1)
					g_Settings.SmtpSecurityProtocol = NullToInteger(iSMTPSecurityProtocol, -1)
					g_Settings.SaveAllSettings()
				Catch ex As Exception
					g_Settings.WaitToUpdateDB = False
					Throw New FaultException(ex.Message)
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Reportman progress event. Output goes to the console only when the process runs
	''' interactively, and docancel is left unchanged, so a run is never cancelled here.
	''' </summary>
	Private Sub ReportProgressHandler(Report As Reportman.Reporting.BaseReport, ByRef docancel As Boolean)
		If Environment.UserInteractive Then
			Console.WriteLine("Report PageNum: " & Report.PageNum & " Report RecordCount: " & Report.RecordCount & " Report MultiPage: " & Report.MultiPage)
		End If
	End Sub

	''' <summary>
	''' Metafile work-progress event, printed under the same interactive-only rule.
	''' </summary>
	Private Sub WorkProgressHandler(records As Integer, pagecount As Integer, ByRef docancel As Boolean)
		If Environment.UserInteractive Then
			Console.WriteLine("Work Progress Records: " & records & " Report RecordCount: " & pagecount)
		End If
	End Sub

	''' <summary>
	''' Runs a loaded Reportman template against the app database and delivers it in eOutputFormat:
	''' direct print, PDF or spreadsheet file, or one page drawn into bmpPreview. It sets provider,
	''' isolation and timeouts, puts each query through ProcessFilters into the matching data set,
	''' maps named parameters, then prints the metafile. Errors land in sErr, with bmpPreview set to
	''' Nothing, and are not thrown. The finally block closes readers and disconnects every database
	''' entry.
	''' </summary>
	Private Sub CreateReport(rptRep As Reportman.Reporting.Report,
		 sDataSetName As String, ByVal eOutputFormat As modXPressReportsEnums.REPORT_OUTPUT_FORMAT,
		 ByRef sOutputFile As String, ByVal ReportName As String, sReportQueries As List(Of String),
		 aoParamNames() As Object, aoParamValues() As Object, sConnectionName As String,
		 sConnectionString As String,
		 bShowPrintDialog As Boolean, ByRef sErr As String, ByVal bShowError As Boolean,
		 ByRef bmpPreview As Bitmap,
		 ByVal iPage As Integer, printSettings As System.Drawing.Printing.PrinterSettings,
		 rv As XPRReportValues,
		 iLimitPreviewPageOne As Integer, iCommandTimeout As Integer)

		Dim iParam As Integer = 0
		Dim iIndex As Integer
		Dim sParamName As String = ""
		Dim sParamValue As String = ""
		Dim htParams As New Hashtable
		Try
			' Synchronous execution so that the report has fully run before the code below reads
			' MetaFile.Pages.
			rptRep.AsyncExecution = False
			AddHandler rptRep.MetaFile.OnWorkProgress, AddressOf WorkProgressHandler
			AddHandler rptRep.OnProgress, AddressOf ReportProgressHandler
			rptRep.DatabaseInfo(0).ProviderFactory = g_DbAppConn.ConnectionType
			Dim bUseMultipleResultSets As Boolean = False
			' Turns on multiple active result sets only for SQL Server, and only when both the
			' query list and the template have more than one data set, so several readers can be
			' open on one connection.
			If g_DbAppConn.ConnectionType = "System.Data.SqlClient" And sReportQueries.Count > 1 And rptRep.DataInfo.Count > 1 Then
				bUseMultipleResultSets = True
			End If
			If bUseMultipleResultSets Then
				If Not sConnectionString.EndsWith(";") Then
					sConnectionString &= ";"
				End If
				' A connection string "Server=s;Database=d" becomes
				' "Server=s;Database=d;MultipleActiveResultSets=true;pooling=false;".
				sConnectionString &= "MultipleActiveResultSets=true;pooling=false;"
			End If
			' A timeout of 0 or less keeps each data set's own command timeout. Other providers
			' are never given one.
			If iCommandTimeout > 0 AndAlso g_DbAppConn.ConnectionType = "System.Data.SqlClient" Then
				For Each di As Reportman.Reporting.DataInfo In rptRep.DataInfo
					di.CommandTimeout = iCommandTimeout
				Next
			End If
			If g_DbAppConn.ConnectionType = "System.Data.SqlClient" Then
				' SQL Server reads run with ReadUncommitted. SQLite gets Serializable only on a
				' 32-bit operating system, and any other case keeps the template's setting.
				rptRep.DatabaseInfo(0).TransIsolation = IsolationLevel.ReadUncommitted
			ElseIf g_DbAppConn.ConnectionType = "System.Data.SQLite" AndAlso Not Environment.Is64BitOperatingSystem Then
				rptRep.DatabaseInfo(0).TransIsolation = IsolationLevel.Serializable
			End If
			rptRep.DatabaseInfo(0).ConnectionString = sConnectionString
			' Query i goes to data set i. Extra queries beyond the template's data sets are
			' ignored, and a blank query leaves that data set's SQL as stored in the template.
			For iQuery As Integer = 0 To sReportQueries.Count - 1
				If iQuery > rptRep.DataInfo.Count - 1 Then
					Exit For
				End If
				Dim sQuery As String = sReportQueries(iQuery)
				If Not String.IsNullOrWhiteSpace(sQuery) Then
					If g_DbAppConn.ConnectionType = "System.Data.SqlClient" Then
						sQuery = ReplaceSQLServerSpecificConstructs(sQuery, Nothing)
					End If
					' The returned flag is not checked here. A filter failure shows up only
					' through the text it leaves in sErr, which GenerateReport then treats as
					' failure.
					ProcessFilters(sQuery, rv, sErr)
					rptRep.DataInfo(iQuery).SQL = sQuery
				End If
			Next
			' Maps each parameter alias to its position so the named values below can be set in
			' one lookup each.
			For iIndex = 0 To rptRep.Params.Count - 1
				htParams.Add(rptRep.Params(iIndex).Alias.ToString, iIndex)
			Next
			' Names with no matching alias are skipped. A pair that throws, such as a missing or
			' Nothing value, is swallowed so the remaining pairs still apply.
			If aoParamNames IsNot Nothing Then
				For iParam = 0 To aoParamNames.Length - 1
					Try
						sParamName = aoParamNames(iParam).ToString
						sParamValue = aoParamValues(iParam).ToString
						If htParams.ContainsKey(sParamName) Then
							iIndex = CInt(htParams(sParamName))
							rptRep.Params(iIndex).Value = sParamValue
						End If
					Catch ex As Exception
					End Try
				Next
			End If
			Select Case eOutputFormat
				Case modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_REPORTMAN_PREVIEW
					Throw New NotImplementedException("Had to remove this feature for now. Won't work over the network")
				Case modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_PRINTER_DIRECT
					Dim prPrint As New PrintOutPrint
					prPrint.Print(rptRep.MetaFile)
					' An empty metafile is reported through sErr, which GenerateReport turns into
					' a failed result.
					If rptRep.MetaFile.Pages.Count = 0 Then
						sErr = "No Data Available for Print"
					End If
				Case modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_HTML
					MsgBox("HTML is not supported")
				Case modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_PDF
					Dim prPdf As New PrintOutPDF With {.FileName = sOutputFile}
					prPdf.Print(rptRep.MetaFile)
					If rptRep.MetaFile.Pages.Count = 0 Then
						sErr = "No Data Available for Print"
					End If
				Case modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_IMAGE
					' Row limiting applies only when a limit is set and the first page (index 0)
					' is requested. Later pages run the full queries.
					If iLimitPreviewPageOne > 0 AndAlso iPage = 0 Then
						For iData As Integer = 0 To rptRep.DataInfo.Count - 1
							Dim sLimitSQL As String = rptRep.DataInfo(iData).SQL
							If Not String.IsNullOrWhiteSpace(sLimitSQL) Then
								If g_DbAppConn.ConnectionType = "System.Data.SQLite" Then
									' For SQLite, "SELECT a FROM t;" with a limit of 50 becomes
									' "SELECT * FROM (SELECT a FROM t) LIMIT 50". Semicolons are
									' stripped so the text can sit inside the subquery.
									sLimitSQL = "SELECT * FROM (" & sLimitSQL.Replace(";", "") & ") LIMIT " & iLimitPreviewPageOne
								ElseIf g_DbAppConn.ConnectionType = "System.Data.SqlClient" AndAlso Not sLimitSQL.Contains("TOP ") Then
									' For SQL Server, "select a from t" with a limit of 50 becomes
									' "SELECT TOP 50  a from t", injected after the first SELECT.
									' The case-sensitive "TOP " check skips queries that already
									' carry an upper-case TOP.
									Dim iSelectEnd As Integer = sLimitSQL.ToUpper.IndexOf("SELECT") + "SELECT".Length
									sLimitSQL = "SELECT TOP " & iLimitPreviewPageOne & " " & sLimitSQL.Substring(iSelectEnd)
								End If
								rptRep.DataInfo(iData).SQL = sLimitSQL
							End If
						Next
					End If
					Dim prNet As New PrintOutNet
					' Creating and disposing a Graphics inside the Try throws here, before
					' printing, when bmpPreview is Nothing or has an indexed pixel format.
					System.Drawing.Graphics.FromImage(bmpPreview).Dispose()
					prNet.Output = bmpPreview
					prNet.Print(rptRep.MetaFile)
					Try
						If rptRep.MetaFile.Pages.Count > 0 Then
							' iPage is zero-based. An out-of-range index is caught below and
							' reported one-based, so iPage 3 gives "No Page 4".
							Dim mpPage As MetaPage = rptRep.MetaFile.Pages(iPage)
							prNet.DrawPage(rptRep.MetaFile, mpPage)
						Else
							sErr = "No Data Available for Preview"
							bmpPreview = Nothing
						End If
					Catch ex As Exception
						bmpPreview = Nothing
						sErr = "No Page " & (iPage + 1) & " available" & vbCrLf & "for this report " & ex.Message
					End Try
				Case modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_CSV
					' "out" becomes "out.csv", while "out.CSV" is kept as it is. Because the name
					' can change, GenerateReport gets it back ByRef and reads the file under the
					' new name.
					If modByteFunctions.Right(sOutputFile, 4).ToLower <> ".csv" Then
						sOutputFile = sOutputFile & ".csv"
					End If
					rptRep.AsyncExecution = False
					Dim prCsv As New PrintOutExcel With {.OneSheet = True, .FileName = sOutputFile, .ExcelFormat = ExcelFileFormat.xlCSV}
					prCsv.Print(rptRep.MetaFile)
				Case modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_XLS
					' The same rule for spreadsheets: any name not ending in ".xlsx" in any letter
					' case gets ".xlsx" appended.
					If modByteFunctions.Right(sOutputFile, 5).ToLower <> ".xlsx" Then
						sOutputFile = sOutputFile & ".xlsx"
					End If
					rptRep.AsyncExecution = False
					Dim prExcel As New PrintOutExcel With {.FileName = sOutputFile, .OneSheet = True, .ExcelFormat = ExcelFileFormat.xlOpenXMLWorkbook}
					prExcel.Print(rptRep.MetaFile)
				Case Else
					MsgBox("Unknown Format for Report Generation.")
			End Select
		Catch ex As System.Data.SqlClient.SqlException
			sErr = ""
			' Each server error adds one line with its message and line number, so a batch with
			' two errors yields two lines.
			For Each sqlErr As System.Data.SqlClient.SqlError In ex.Errors
				sErr = sErr & sqlErr.Message & " Line:" & sqlErr.LineNumber & vbCrLf
			Next
			bmpPreview = Nothing
			If bShowError Then
				MsgBox("Unable to create report: " & sErr, MsgBoxStyle.Exclamation, "Error")
			End If
		Catch ex As Exception
			sErr = ex.Message
			bmpPreview = Nothing
			If bShowError Then
				MsgBox("Unable to create report: " & sErr, MsgBoxStyle.Exclamation, "Error")
			End If
		Finally
			' Runs after success and failure alike, so no reader or connection opened by the
			' engine stays open.
			If rptRep.DatabaseInfo IsNot Nothing AndAlso rptRep.DatabaseInfo.Count > 0 Then
				For iDb As Integer = 0 To rptRep.DatabaseInfo.Count - 1
					Try
						If rptRep.DataInfo(iDb).DataReader IsNot Nothing Then
							rptRep.DataInfo(iDb).DataReader.Close()
						End If
					Catch ex As Exception
					End Try
					Try
						rptRep.DatabaseInfo(iDb).DisConnect()
					Catch ex As Exception
					End Try
				Next
			End If
			If rptRep IsNot Nothing Then
				rptRep = Nothing
			End If
		End Try
	End Sub

	''' <summary>
	''' The setter keeps the reports wrapper's copy in step with this field.
	''' BuildDefaultSQLExportFile reads the field, and the wrapper reads its own copy.
	''' </summary>
	Public Property IXPressReports_g_bAllowDefaultReportChanges As Boolean Implements IXPressReports.g_bAllowDefaultReportChanges
		Get
			Return g_bAllowDefaultReportChanges
		End Get
		Set(value As Boolean)
			g_bAllowDefaultReportChanges = value
			If g_DbReportConn IsNot Nothing Then g_DbReportConn.g_bAllowDefaultReportChanges = value
		End Set
	End Property

	''' <summary>
	''' Private, so it is reached only through the interface. Each set writes a caller-name entry to
	''' the log.
	''' </summary>
	Private Property IXPressReports_g_AllowReportsChanges() As Boolean Implements IXPressReports.g_AllowReportsChanges
		Get
			Return g_AllowReportsChanges
		End Get
		Set(ByVal value As Boolean)
			g_AllowReportsChanges = value
			LogXPressReportsEvent()
		End Set
	End Property

	''' <summary>
	''' Grows an array by one and stores the value in the new last slot. Nothing becomes a
	''' one-element array, and a length of 2 becomes 3 with the value at index 2. GenerateReport
	''' uses it to build the parallel parameter name and value arrays in step.
	''' </summary>
	Public Shared Sub AddOneElementToArray(ByRef aoObject() As Object, ByVal oValue As Object)
		Try
			If aoObject Is Nothing Then
				ReDim aoObject(0)
			Else
				ReDim Preserve aoObject(aoObject.Length)
			End If
			aoObject(aoObject.Length - 1) = oValue
		Catch ex As Exception
		End Try
	End Sub


	''' <summary>
	''' Loads the template from the stream into a new Reportman report and passes everything to
	''' CreateReport. A template that fails to load reports its message through sErr in the same way
	''' as a run failure.
	''' </summary>
	Private Sub CreateReportFromStream(strReport As IO.Stream,
		 sDataSetName As String, ByVal eOutputFormat As modXPressReportsEnums.REPORT_OUTPUT_FORMAT,
		 ByRef sOutputFile As String, ByVal ReportName As String, sReportQueries As List(Of String),
		 aoParamNames() As Object, aoParamValues() As Object, sConnectionName As String,
		 sConnectionString As String,
		 bShowPrintDialog As Boolean, ByRef sErr As String, ByVal bShowError As Boolean,
		 ByRef bmpPreview As Bitmap,
		 ByVal iPage As Integer, printSettings As System.Drawing.Printing.PrinterSettings,
		 rv As XPRReportValues,
			   iLimitPreviewOnPageOne As Integer, iCommandTimeout As Integer)

		Dim rptRep As New Reportman.Reporting.Report


		Try

			rptRep.LoadFromStream(strReport)
			CreateReport(rptRep, sDataSetName, eOutputFormat, sOutputFile, ReportName,
	sReportQueries, aoParamNames, aoParamValues, sConnectionName,
		 sConnectionString, bShowPrintDialog, sErr, bShowError, bmpPreview, iPage, printSettings, rv, iLimitPreviewOnPageOne, iCommandTimeout)
		Catch ex As Exception
			sErr = ex.Message
			If bShowError Then
				MsgBox("Unable to create report: " & sErr, MsgBoxStyle.Exclamation, "Error")
			End If
		End Try
	End Sub

	''' <summary>
	''' Turns printer settings into XML text so they can cross the service boundary as a String. It
	''' returns Nothing if serialization throws.
	''' </summary>
	Public Shared Function SerializePrintSettings(ByVal ps As System.Drawing.Printing.PrinterSettings) As String
		Try
			Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(System.Drawing.Printing.PrinterSettings))
			Dim SB As New System.Text.StringBuilder()
			Using SW As System.IO.StringWriter = New System.IO.StringWriter(SB)
				serializer.Serialize(SW, ps)
			End Using
			Return SB.ToString
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Inverse of SerializePrintSettings. It returns Nothing for empty or unreadable text, which
	''' makes GenerateReport keep the requested generation mode.
	''' </summary>
	Public Shared Function DeSerializePrintSettings(ByVal psSerialized As String) As System.Drawing.Printing.PrinterSettings
		Dim ps As System.Drawing.Printing.PrinterSettings = Nothing
		Try
			If Not String.IsNullOrEmpty(psSerialized) Then
				Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(System.Drawing.Printing.PrinterSettings))
				Using sr As New System.IO.StringReader(psSerialized)
					ps = serializer.Deserialize(sr)
				End Using
			End If
		Catch ex As Exception
		End Try
		Return ps
	End Function


	''' <summary>
	''' Generates the data Report using the specified sql and either returns the file in baFileDataOut
	''' or prints to the specified printer.
	''' </summary>
	''' <param name="rep">Report object to run.</param>
	''' <param name="genMode">Save(to file), Save and Open, OR Print - Open and Preview Not Allowed<br />
	''' NOTE: IF PrinterSetting is not NULL, then printing is performed no matter what genmode is passed in.</param>
	''' <param name="baFileDataOut">Returned PDF or other for display.<br />
	''' If PrinterSetting is Not NULL, then NOTHING IS placed here, but instead, the printing occurs on the reportserver.</param>
	''' <param name="serializedPrintSettings">If non-null, then printing happens on the ReportServer in the application state on the server.<br />
	''' NOTE: A serializedatable class PrinterSettings MUST be passed back in if it is desired to print from the Client.</param>
	''' <returns></returns>
	Public Function GenerateReport(rep As ReportInformation, rv As XPRReportValues, genMode As modXPressReportsEnums.GenerationModes, ByRef baFileDataOut() As Byte, serializedPrintSettings As String, bGenerateEmptyReport As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.GenerateReport
		' A client forwards the call, so the report runs on the service and, in print mode, prints
		' on the service machine.
		If bClient Then
			Return XPressReportsProxy().GenerateReport(rep, rv, genMode, baFileDataOut, serializedPrintSettings, bGenerateEmptyReport, sErr)
		End If

		LogXPressReportsEvent("GenerateReport: " & rep?.name)

		Dim PrinterSetting As System.Drawing.Printing.PrinterSettings = Nothing
		' Settings that deserialize force Print mode whatever genMode was passed. Unreadable
		' settings leave genMode unchanged.
		If Not String.IsNullOrEmpty(serializedPrintSettings) Then
			PrinterSetting = DeSerializePrintSettings(serializedPrintSettings)
			If PrinterSetting IsNot Nothing Then
				genMode = modXPressReportsEnums.GenerationModes.Print
			End If
		End If

		sErr = ""
		Dim eOutputType As modXPressReportsEnums.REPORT_OUTPUT_FORMAT = modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_REPORTMAN_PREVIEW
		Dim sSQL As String = ""
		Dim sTitle As String = ""
		' Input checks in order: a missing report, then empty SQL. Either ends the call with an
		' error before any database work.
		If rep Is Nothing Then
			sErr = "No Report Available"
			Return False
		End If

		sSQL = rep.sql_query
		If String.IsNullOrWhiteSpace(sSQL) Then
			sErr = "SQL is empty!"
			Return False
		End If

		Dim bFileDataEmpty As Boolean = False
		Dim sFileData As String = rep.file_data
		If String.IsNullOrEmpty(sFileData) Then
			bFileDataEmpty = True
		End If

		Dim baParamData() As Byte = Nothing
		' A Reportman template is stored as text and becomes ASCII bytes with a CRLF appended. Any
		' character outside ASCII turns into "?".
		If Not bFileDataEmpty And rep.report_engine_type = modXPressReportsEnums.ReportEngine.ReportManager Then
			baParamData = System.Text.Encoding.ASCII.GetBytes(sFileData & vbCrLf)
			If baParamData Is Nothing OrElse baParamData.Count = 0 Then
				sErr = "Report File Data is Empty. Please check the report file attached to this report."
				Return False
			End If
		End If

		sTitle = rep.title
		Dim ReportName As String = rep.name
		Dim bSuccess As Boolean = True

		'Replace the SQL parameters with the real value or default value
		If rep.report_engine_type <> modXPressReportsEnums.ReportEngine.ReportManager Then
			bSuccess = ProcessFilters(sSQL, rv, sErr)
		End If
		Dim dt As DataTable = Nothing


		' Grid reports load their data before any file is written. A failed query and an empty
		' result both give "No Data Available", and the empty case is allowed only when
		' bGenerateEmptyReport is True. The query's own error text is not passed on.
		If rep.report_engine_type = modXPressReportsEnums.ReportEngine.GridView Then
			If rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.CSV Or
				rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.EXCEL Or
				rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.PDF Then
				Dim sQueryErr As String = ""
				dt = g_DbAppConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sQueryErr)
				If dt Is Nothing Then
					sErr = "No Data Available"
					Return False
				ElseIf Not bGenerateEmptyReport AndAlso dt.Rows.Count < 1 Then
					sErr = "No Data Available"
					Return False
				End If
			End If
		End If

		' GetTempFileName creates a zero-length file. Grid output is written into it, while the
		' Reportman engine may append an extension and write beside it.
		Dim sTempOutput As String = IO.Path.GetTempFileName
		Dim sTempCreated As String = sTempOutput
		If rep.report_engine_type = modXPressReportsEnums.ReportEngine.GridView Then
			If rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.CSV Then
				Dim sb As New StringBuilder
				'build csv file headers
				For Each dc As DataColumn In dt.Columns
					sb.Append(String.Concat(dc.ToString(), ","))
				Next
				sb.Replace(",", vbNewLine, sb.Length - 1, 1)
				'add each row
				For Each dr As DataRow In dt.Rows
					For Each field As Object In dr.ItemArray
						' Values are not quoted. Commas are removed and CR/LF become spaces, so
						' "1,5" is written as "15" and a two-line note as one line. DBNull becomes
						' an empty field.
						sb.Append(String.Concat(field.ToString().Replace(",", "").Replace(vbCr, " ").Replace(vbLf, " "), ","))
					Next
					sb.Replace(",", vbNewLine, sb.Length - 1, 1)
				Next
				'Write file
				Try
					' Filled here and replaced below by the bytes read back from the temporary
					' file.
					baFileDataOut = StringToByteArray(sb.ToString())
					My.Computer.FileSystem.WriteAllText(sTempOutput, sb.ToString(), False)
				Catch ex As Exception
					sErr = "Write Error " + ex.Message
					bSuccess = False
				End Try
			ElseIf rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.EXCEL Then
				' The report title doubles as the worksheet name.
				bSuccess = WriteDataTableToExcelUsingEPPlus(dt, sTempOutput, sTitle)
			ElseIf rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.PDF Then

				Dim dgv As New Ralvaria.Controls.Printing.DataGridViewPrint.PrintableDataGridView
				dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
				dgv.BindingContext = New BindingContext()
				dgv.DataSource = dt
				Dim pdoc As New System.Drawing.Printing.PrintDocument
				' Lays the table out as a printable grid with the report's level, centring and
				' fit-to-sheet options and the title as page header.
				PrintingDataGridViewProvider.Create(pdoc, dgv,
					  rep.print_levels_by_levels, rep.center_in_grid, rep.fit_columns_to_sheet, 200, 200, Nothing,
					  New HeaderPrintBlock(rep.title, ""), New FooterPrintBlock("", Nothing))
				If genMode = modXPressReportsEnums.GenerationModes.Save Or genMode = modXPressReportsEnums.GenerationModes.SaveAndOpen Then
					' Saved: the default printer writes the pages to the output file.
					pdoc.PrinterSettings.PrintToFile = True
					pdoc.PrinterSettings.PrintFileName = sTempOutput
				Else
					' Print mode uses the deserialized printer settings from the caller.
					pdoc.PrinterSettings = PrinterSetting
				End If
				pdoc.Print()
			End If
		ElseIf rep.report_engine_type = modXPressReportsEnums.ReportEngine.ReportManager Then
			' Parameters for the Reportman run are collected as parallel arrays: a hidden-labels
			' switch for CSV and spreadsheet output, and the title when one is set.
			Dim lstSQL As List(Of String) = rep.GetQueries
			Dim aoParamNames() As Object = Nothing
			Dim aoParamValues() As Object = Nothing
			If rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.CSV Or rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.EXCEL Then
				AddOneElementToArray(aoParamNames, "PHIDELABELSFORCSVANDXLS")
				AddOneElementToArray(aoParamValues, "TRUE")
			End If
			If Not String.IsNullOrEmpty(rep.title) Then
				AddOneElementToArray(aoParamNames, "PARAMTITLE")
				AddOneElementToArray(aoParamValues, rep.title)
			End If

			Dim ConnectionName As String = "MSCONNECTION"
			If genMode = modXPressReportsEnums.GenerationModes.Print Then
				eOutputType = modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_PRINTER_DIRECT
			Else
				' -1 marks "no format chosen yet". Each branch below then picks the format that
				' matches report_file_type unless Print mode already set direct printing.
				eOutputType = -1
			End If

			Dim bmpPreview As Bitmap = Nothing
			If rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.PDF Then
				'PDF - Can handle Portrait and Landsape natively. - except for Multiple Width Reports, but we will not worry about that here.
				If eOutputType < 0 Then eOutputType = modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_PDF
				Using sms As New IO.MemoryStream(baParamData)
					CreateReportFromStream(sms, "", eOutputType, sTempOutput, "", lstSQL, aoParamNames, aoParamValues, ConnectionName, g_DbAppConn.ConnectionString, False, sErr, False, bmpPreview, 0, PrinterSetting, rv, rep.limit_preview_page_one, rep.command_timeout)
				End Using
			ElseIf rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.CSV Then
				If eOutputType < 0 Then eOutputType = modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_CSV
				Using sms As New IO.MemoryStream(baParamData)
					CreateReportFromStream(sms, "", eOutputType, sTempOutput, "", lstSQL, aoParamNames, aoParamValues, ConnectionName, g_DbAppConn.ConnectionString, False, sErr, False, bmpPreview, 0, PrinterSetting, rv, rep.limit_preview_page_one, rep.command_timeout)
				End Using
			ElseIf rep.report_file_type = modXPressReportsEnums.OUTPUTMODES.EXCEL Then
				If eOutputType < 0 Then eOutputType = modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_XLS
				Using sms As New IO.MemoryStream(baParamData)
					CreateReportFromStream(sms, "", eOutputType, sTempOutput, "", lstSQL, aoParamNames, aoParamValues, ConnectionName, g_DbAppConn.ConnectionString, False, sErr, False, bmpPreview, 0, PrinterSetting, rv, rep.limit_preview_page_one, rep.command_timeout)
				End Using
			End If
			' For Reportman reports success means no error text was produced, since CreateReport
			' signals failure only through sErr.
			bSuccess = String.IsNullOrEmpty(sErr)
		End If
		' When the engine wrote under the original temporary name, the bytes are read back and
		' that file is removed.
		If IO.File.Exists(sTempOutput) Then
			baFileDataOut = IO.File.ReadAllBytes(sTempOutput)
			If baFileDataOut Is Nothing Then
				bSuccess = False
			End If
			IO.File.Delete(sTempOutput)
		End If
		IO.File.Delete(sTempCreated) ' left behind when the engine writes to the output name with an extension added

		Return bSuccess
	End Function

	''' <summary>
	''' Turns a report's SQL into runnable text in place. The sort clause is appended first, then
	''' each filter's placeholder is replaced from its lookup query or its direct value, stopping at
	''' the first failure. Last come the date and time tokens. The result after the filters is that
	''' of the final replacement made.
	''' </summary>
	Public Function ProcessFilters(ByRef sSQL As String, rd As XPRReportValues, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.ProcessFilters
		If bClient Then
			Return XPressReportsProxy().ProcessFilters(sSQL, rd, sErr)
		Else
			Dim bSuccess As Boolean = True

			Dim bStartDate As Boolean = rd.is_start_date
			Dim bEndDate As Boolean = rd.is_end_date
			Dim bStartTime As Boolean = rd.is_start_time
			Dim bEndTime As Boolean = rd.is_end_time

			Dim sOrder As String = rd.sorting_value
			If Not String.IsNullOrEmpty(sOrder) Then
				' Appended before the substitutions, so placeholders inside the sort text are
				' replaced too.
				sSQL = sSQL + " " + sOrder
			End If

			Dim sFilterReplaceName, sQuery, sIdName, sValueName As String
			For Each cFilterVal As XPRReportFilterValue In rd.lstFilterDatas
				sFilterReplaceName = cFilterVal.replace_name
				sQuery = cFilterVal.query
				sIdName = cFilterVal.id_name
				sValueName = cFilterVal.value_name
				If cFilterVal.uses_query Then
					bSuccess = g_DbReportConn.ReplaceFilterParamsWithDataFromQuery(sSQL, sFilterReplaceName, sQuery, sIdName, sValueName, sErr, cFilterVal.sValue)
				Else 'Replace with direct value
					bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, sFilterReplaceName, cFilterVal.sValue, sErr)
				End If
				If (bSuccess = False) Then
					Return False
				End If
			Next


			If bStartDate Then
				Dim dtStartDate As Date = rd.start_date
				' Alias tokens are first rewritten to the canonical token, then the canonical
				' token gets the value. Replacing "@StartDate" first would leave ":PStartDate" in
				' the SQL. Dates are written as yyyy-MM-dd.
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, ":PSearchDate", ("@StartDate"), "")
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, ":PStartDate", ("@StartDate"), "")
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, "@StartDate", Format(dtStartDate, "yyyy-MM-dd"), "")
			End If

			If bEndDate Then
				Dim dtEndDate As Date = rd.end_date
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, ":PEndDate", ("@EndDate"), "")
				' The end-date aliases include ":EndDate" without the P, which the start-date
				' block has no counterpart for.
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, ":EndDate", ("@EndDate"), "")
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, "@EndDate", Format(dtEndDate, "yyyy-MM-dd"), "")
			End If


			If bStartTime Then
				' ":PDayStart" is renamed to ":PStartTime" first, so it receives minutes since
				' midnight below.
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, ":PDayStart", ":PStartTime", "")
				' The F specifiers drop trailing zero fractions, so 07:30 with no fraction becomes
				' "07:30:00".
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, "@StartTime", Format(rd.start_time, "HH:mm:ss.FFFFFFF"), "")
				' Minutes since midnight: 07:30 gives 30 + 7 × 60 = 450.
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, ":PStartTime", CStr(rd.start_time.Minute + (rd.start_time.Hour * 60)), "")
			End If


			If bEndTime Then
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, ":PDayEnd", ":PEndTime", "")
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, "@EndTime", Format(rd.end_time, "HH:mm:ss.FFFFFFF"), "")
				' Same conversion for the end time: 17:45 gives 45 + 17 × 60 = 1065.
				bSuccess = cDbReports.ReplaceFilterWithDirectValue(sSQL, ":PEndTime", CStr(rd.end_time.Minute + (rd.end_time.Hour * 60)), "")
			End If

			Return bSuccess
		End If
	End Function

	''' <summary>
	''' Runs a Report And returns the generated reportman report as an image.
	''' Reports Returned as an image from ReportMan.
	''' </summary>
	''' <param name="sReportQueries">The string that has all the SQL to run in the report.</param>
	''' <param name="sReportData">File data to store. Needed because this holds the embedded parameters.</param>
	''' <param name="sErr">Return Errors Here.</param>
	''' <param name="iWidth">Width Of the Returned Image. You should request enough pixels on the server to handle this request.</param>
	''' <param name="iHeight">Height Of the Returned Page/Image. You should request enough pixels on the server to handle this request.</param>
	''' <param name="iPage">Which page To Return.</param>
	''' <param name="aoParamNames">If the sql has select x as [PARAM_NAME] type parameters, then pass in the alias, in order, in aoParamNames.</param>
	''' <param name="aoParamValues">And corresponding values, in order, here.</param>
	''' <param name="iLimitOnPreview">Limit preview to this many records.</param>
	''' <returns>Returns a bitmap of the image requested, nothing if a single page is requested and greater than the total number of pages, NULL if an error occurs.</returns>
	Public Function PreviewReportMan(sReportQueries As List(Of String), sReportData As String, ByRef sErr As String, iWidth As Integer, iHeight As Integer, iPage As Integer, aoParamNames() As Object, aoParamValues() As Object, rv As XPRReportValues, iLimitOnPreview As Integer, iCommandTimeout As Integer) As Byte() Implements IXPressReports.PreviewReportMan
		' On a client, unlike most members, a transport exception is caught and returned as sErr
		' with a Nothing result.
		If bClient Then
			Dim baReports As Byte() = Nothing
			Try
				baReports = XPressReportsProxy().PreviewReportMan(sReportQueries, sReportData, sErr, iWidth, iHeight, iPage, aoParamNames, aoParamValues, rv, iLimitOnPreview, iCommandTimeout)
			Catch ex As Exception
				sErr = ex.Message
			End Try

			Return baReports
		Else
			LogXPressReportsEvent("PreviewReportMan ")
			Dim ConnectionName As String = "XPressReports"
			Dim bmpPreview As Bitmap = Nothing
			' The page is drawn into a bitmap of the requested size. A zero or negative width or
			' height makes this constructor throw before any report work.
			bmpPreview = New Bitmap(iWidth, iHeight, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
			Dim baParamData() As Byte = System.Text.Encoding.ASCII.GetBytes(sReportData & vbCrLf)
			If baParamData Is Nothing OrElse baParamData.Count = 0 Then
				sErr = "No Report File Available"
				Return Nothing
			End If
			Using sms As New IO.MemoryStream(baParamData)
				' The output file name is ignored on the image path. iPage selects the page, and a
				' non-zero iLimitOnPreview trims rows only for page 0.
				CreateReportFromStream(sms, "", modXPressReportsEnums.REPORT_OUTPUT_FORMAT.FORMAT_IMAGE, "No filename required", "", sReportQueries, aoParamNames, aoParamValues, ConnectionName, g_DbAppConn.ConnectionString, False, sErr, False, bmpPreview, iPage, Nothing, rv, iLimitOnPreview, iCommandTimeout)
			End Using

			Dim baImage() As Byte = Nothing
			' CreateReport sets bmpPreview to Nothing on any error or missing page, so those cases
			' return Nothing and the reason is in sErr.
			If bmpPreview IsNot Nothing Then
				Using ms As New IO.MemoryStream
					bmpPreview.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
					baImage = ms.ToArray
				End Using
				bmpPreview.Dispose()
			End If
			Return baImage
		End If
	End Function


	''' <summary>
	''' Writes the table to a one-sheet workbook: headers in row 1 and data from row 2. Byte-array
	''' cells are drawn as pictures instead of values. Columns that hold images are widened to their
	''' widest image, and each row is made as tall as its tallest image. DBNull cells stay empty.
	''' </summary>
	Private Function WriteDataTableToExcelUsingEPPlus(dt As DataTable, sFileName As String, Optional sTitle As String = "sheet1") As Boolean
		Dim bSuccess As Boolean = True
		Dim fileInfo As System.IO.FileInfo = New System.IO.FileInfo(sFileName)
		Dim sHeaderRow As String
		Using pck As OfficeOpenXml.ExcelPackage = New OfficeOpenXml.ExcelPackage(fileInfo)
			Dim oWS As ExcelWorksheet = pck.Workbook.Worksheets.Add(sTitle)
			For c As Integer = 0 To dt.Columns.Count - 1
				sHeaderRow = NullToString(dt.Columns(c).ToString(), "")
				oWS.Cells(1, c + 1).Value = sHeaderRow
			Next
			'Write data columns
			Dim sCellAddress As String = ""
			Dim bHasImageData As Boolean = False
			For Each dc As DataColumn In dt.Columns
				If dc.DataType.ToString = "System.Byte[]" Then
					bHasImageData = True
				End If
			Next
			' One entry per column, added while reading row 0. Image columns hold a pixel width
			' and other columns hold -1, which keeps the default width.
			Dim lColumnWidths As New List(Of Integer)
			If bHasImageData Then
				For r As Integer = 0 To dt.Rows.Count - 1
					For c As Integer = 0 To dt.Columns.Count - 1
						If TypeOf dt.Rows(r)(c) Is Byte() Then
							Dim img As System.Drawing.Image = ByteArray2Image(dt.Rows(r)(c))
							If r = 0 Then
								lColumnWidths.Add(img.Width)
							Else
								If img.Width > lColumnWidths.Item(c) Then
									lColumnWidths.Item(c) = img.Width
								End If
							End If
						Else
							If r = 0 Then
								lColumnWidths.Add(-1)
							End If
						End If
					Next
				Next
				'Set column widths
				For c As Integer = 0 To lColumnWidths.Count - 1
					Dim iPixels As Integer = lColumnWidths.Item(c)
					If iPixels > -1 Then
						Dim nColWidth As Double = ExcelHelper.Pixel2ColumnWidth(oWS, iPixels)
						oWS.Column(c + 1).Width = nColWidth
					End If
				Next
			End If
			'fill everything
			For r As Integer = 0 To dt.Rows.Count - 1
				Dim nRowHeight As Integer = -1
				For c As Integer = 0 To dt.Columns.Count - 1
					' Zero-based column 0 and row 0 give "A2", because row 1 holds the headers.
					sCellAddress = num2col(c + 1)
					sCellAddress = sCellAddress & (r + 2).ToString
					If Not IsDBNull(dt.Rows(r)(c)) Then
						If TypeOf (dt.Rows(r)(c)) Is Byte() Then
							Dim img As System.Drawing.Image
							img = Ralvaria.Forms.modImageProcessing.ByteArray2Image(dt.Rows(r)(c))
							If nRowHeight < img.Height Then
								nRowHeight = img.Height
								oWS.Row(r + 2).Height = ExcelHelper.Pixel2RowHeight(nRowHeight)
							End If
							Dim excelImage As OfficeOpenXml.Drawing.ExcelPicture = oWS.Drawings.AddPicture("pic" & r.ToString & "_" & c.ToString, img)
							excelImage.EditAs = OfficeOpenXml.Drawing.eEditAs.TwoCell
							' Anchors are zero-based, so column c and row r + 1 place the picture
							' over the same cell as the address above. The one-pixel offsets keep
							' it off the grid lines.
							excelImage.From.Column = c
							excelImage.From.Row = r + 1
							excelImage.From.ColumnOff = ExcelHelper.Pixel2MTU(1)
							excelImage.From.RowOff = ExcelHelper.Pixel2MTU(1)
							excelImage.SetSize(img.Width, img.Height)
						Else
							oWS.Cells(sCellAddress).Value = dt.Rows(r)(c)
						End If
					End If
				Next
			Next
			pck.Save()
		End Using
		Return bSuccess
	End Function

	''' <summary>
	''' The service saves the new app connection to My.Settings and repoints the current wrapper, so
	''' the change takes effect now and survives a restart.
	''' </summary>
	Public Sub SetConnStringForAppDB(sConn As String, sConnType As String) Implements IXPressReports.SetConnStringForAppDB
		If bClient Then
			XPressReportsProxy().SetConnStringForAppDB(sConn, sConnType)
		Else
			My.Settings.AppDBConnectionString = sConn
			My.Settings.AppDBConnectionType = sConnType
			My.Settings.Save()
			g_DbAppConn.SetConnString(sConn, sConnType)
		End If
	End Sub

	Public Function ReturnConnectionStringFromAppDB() As String Implements IXPressReports.ReturnConnectionStringFromAppDB
		If bClient Then
			Return XPressReportsProxy().ReturnConnectionStringFromAppDB()
		Else
			Return g_DbAppConn.ConnectionString
		End If
	End Function

	Public Function TestConnectionFromAppDB(Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.TestConnectionFromAppDB
		If bClient Then
			Return XPressReportsProxy().TestConnectionFromAppDB(sErr)
		Else
			Return g_DbAppConn.TestConnection(sErr)
		End If
	End Function

	Public Function GetDataTableBySQLFromAppDB(sSQL As String, ByRef sErr As String) As DataTable Implements IXPressReports.GetDataTableBySQLFromAppDB
		If bClient Then
			Return XPressReportsProxy().GetDataTableBySQLFromAppDB(sSQL, sErr)
		Else
			LogXPressReportsEvent("GetDataTableBySQLFromAppDB ")
			Return g_DbAppConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
		End If
	End Function

	''' <summary>
	''' Lists a table's column names with a provider-specific query in which {0} is the table name
	''' with single quotes doubled. SQLite and SQL Server rows carry a "name" column. MySQL is
	''' filtered to the database named in the connection string. OleDb reads one row and takes its
	''' column names. Other providers get an explanatory sErr.
	''' </summary>
	Public Function GetFieldsForTableFromAppDB(sTable As String, ByRef sErr As String) As List(Of String) Implements IXPressReports.GetFieldsForTableFromAppDB
		If bClient Then
			Return XPressReportsProxy().GetFieldsForTableFromAppDB(sTable, sErr)
		Else
			LogXPressReportsEvent("GetFieldsForTableFromAppDB(" & sTable & ")")
			Dim sSQL As String = ""
			Dim lstFields As List(Of String)
			Dim dt As DataTable
			Select Case g_DbAppConn.ConnectionType
				Case "System.Data.SQLite"
					sSQL = "PRAGMA table_info('{0}')"
				Case "System.Data.SqlClient"
					sSQL = " SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('{0}') "
				Case "MySql.Data.MySqlClient"
					' Finds the database name case-insensitively but cuts it from the original
					' string. "Server=h;Database=Shop;Uid=u" yields "Shop", and with no ";" after
					' it the rest of the string is used.
					Dim iStart As Integer = g_DbAppConn.ConnectionString.ToUpper.IndexOf("DATABASE=") + "DATABASE=".Length
					Dim iLength As Integer = g_DbAppConn.ConnectionString.Substring(iStart).ToUpper.IndexOf(";")
					If iLength < 0 Then iLength = g_DbAppConn.ConnectionString.Substring(iStart).Length
					Dim sDatabase As String = g_DbAppConn.ConnectionString.Substring(iStart, iLength)
					sSQL = "SELECT COLUMN_NAME AS name FROM INFORMATION_SCHEMA.COLUMNS where TABLE_SCHEMA = '" & sDatabase & "' AND TABLE_NAME = '{0}' order by ordinal_position"
				Case "System.Data.OleDb"
					sSQL = "SELECT TOP 1 * FROM {0}"
				Case Else
					sErr = "Viewing Schema for " & vbCrLf & g_DbAppConn.ConnectionType & vbCrLf & " is not supported."
			End Select
			lstFields = New List(Of String)
			dt = g_DbAppConn.GetDataTableBySQL(String.Format(sSQL, If(sTable, "").Replace("'", "''")), Nothing, Nothing, sErr)
			If dt IsNot Nothing AndAlso g_DbAppConn.ConnectionType = "System.Data.OleDb" Then
				' The OleDb query returns a row of the table itself: its columns are the fields.
				For Each dc As DataColumn In dt.Columns
					lstFields.Add(dc.ColumnName)
				Next
			ElseIf dt IsNot Nothing Then
				For Each dr As DataRow In dt.Rows
					lstFields.Add(CStr(dr("name")))
				Next
			End If
			Return lstFields
		End If
	End Function

	''' <summary>
	''' Lists user tables in the app database with the provider's catalog query, which must return a
	''' "name" column. It is Overridable so a derived class can supply its own.
	''' </summary>
	Public Overridable Function GetTablesFromAppDB(ByRef sErr As String) As List(Of String) Implements IXPressReports.GetTablesFromAppDB
		If bClient Then
			Return XPressReportsProxy().GetTablesFromAppDB(sErr)
		Else
			LogXPressReportsEvent("GetTablesFromAppDB ")
			Dim sSQL As String = ""
			Dim lstTables As List(Of String)
			Dim dt As DataTable
			Select Case g_DbAppConn.ConnectionType
				Case "System.Data.SQLite"
					sSQL = "SELECT name FROM sqlite_master WHERE type='table'"
				Case "System.Data.SqlClient"
					sSQL = "SELECT name FROM sys.tables"
				Case "MySql.Data.MySqlClient"
					Dim iStart As Integer = g_DbAppConn.ConnectionString.ToUpper.IndexOf("DATABASE=") + "DATABASE=".Length
					Dim iLength As Integer = g_DbAppConn.ConnectionString.Substring(iStart).ToUpper.IndexOf(";")
					If iLength < 0 Then iLength = g_DbAppConn.ConnectionString.Substring(iStart).Length
					Dim sDatabase As String = g_DbAppConn.ConnectionString.Substring(iStart, iLength)
					sSQL = "SELECT TABLE_NAME AS name FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = '" & sDatabase & "'"
				Case "System.Data.OleDb"
					' For OleDb, reads MSysObjects and keeps rows with Type 1 and Flags 0.
					sSQL = "SELECT name FROM MSysObjects WHERE Type=1 AND Flags=0"
				Case Else
					sErr = "Viewing Schema for " & vbCrLf & g_DbAppConn.ConnectionType & vbCrLf & " is not supported."
			End Select
			lstTables = New List(Of String)
			dt = g_DbAppConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
			If dt IsNot Nothing Then
				For Each dr As DataRow In dt.Rows
					lstTables.Add(CStr(dr("name")))
				Next
			End If
			Return lstTables
		End If
	End Function

	''' <summary>
	''' Converts a one-based column number to a spreadsheet column name: 1 gives "A", 27 gives "AA"
	''' and 28 gives "AB" (27 \ 26 = 1 → "A", 27 mod 26 = 1 → "B"). Only one or two letters are
	''' produced, so 702 ("ZZ") is the highest and anything outside 1 to 702 gives "-".
	''' </summary>
	Private Function num2col(num As Integer) As String
		num = num - 1
		If num < 0 Or num >= 702 Then
			Return "-"
		ElseIf num < 26 Then
			Return CStr(Chr(num + 65))
		Else
			Return CStr(Chr(num \ 26 + 64)) & CStr(Chr(num Mod 26 + 65))
		End If
	End Function

	Public Function BuildDefaultReportFormat(sName As String) As String Implements IXPressReports.BuildDefaultReportFormat
		' Builds a String.Format pattern of a timestamp and the name. "Monthly Sales " gives
		' "{0:yyyy-MM-dd-hh-mm-ss}-Monthly_Sales": trailing spaces are trimmed and inner spaces
		' become underscores. hh is the 12-hour clock.
		Return "{0:yyyy-MM-dd-hh-mm-ss}-" & sName.TrimEnd(" "c).Replace(" ", "_")
	End Function

	Public Function BuildDefaultReportName(sName As String) As String Implements IXPressReports.BuildDefaultReportName
		' Applies that pattern to the current time, so the name changes every second.
		Return String.Format(BuildDefaultReportFormat(sName), Now)
	End Function

	''' <summary>
	''' The write members below follow one pattern: the service changes the reports database, and on
	''' success regenerates the default-reports SQL export when g_bUpdateDefaultReportFile is set. A
	''' failed export turns the result False even though the database change stands.
	''' </summary>
	Public Function AddSection(sSectionName As String, iSortOrder As Integer, ByRef iSectionID As Integer, ByRef sErr As String) As Boolean Implements IXPressReports.AddSection
		If bClient Then
			Return XPressReportsProxy().AddSection(sSectionName, iSortOrder, iSectionID, sErr)
		Else
			LogXPressReportsEvent("AddSection")
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.AddSection(sSectionName, iSortOrder, iSectionID, sErr)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(sErr)
			End If
			Return bSuccess
		End If
	End Function

	Public Function CreateFilter(fil As XPRFilter, ByRef sErr As String, Optional ByRef iLastInsertedId As Integer = -1) As Boolean Implements IXPressReports.CreateFilter
		If bClient Then
			Return XPressReportsProxy().CreateFilter(fil, sErr, iLastInsertedId)
		Else
			LogXPressReportsEvent("CreateFilter")
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.CreateFilter(fil, sErr, iLastInsertedId)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(sErr)
			End If
			Return bSuccess
		End If
	End Function

	''' <summary>
	''' A new schedule triggers SetupReportsTimer so the running scheduler picks it up without a
	''' restart. Schedule changes do not regenerate the default-reports export.
	''' </summary>
	Public Function CreateScheduledReport(sr As ScheduledReport, ByRef sErr As String, ByRef iReportID As Integer) As Boolean Implements IXPressReports.CreateScheduledReport
		If bClient Then
			Return XPressReportsProxy().CreateScheduledReport(sr, sErr, iReportID)
		Else
			LogXPressReportsEvent("CreateScheduledReport")
			Dim bSuccess As Boolean = g_DbReportConn.CreateScheduledReport(sr, sErr, iReportID)
			If bSuccess AndAlso g_ScheduledReportProcessor IsNot Nothing Then
				g_ScheduledReportProcessor.SetupReportsTimer(m_Logger)
			End If
			Return bSuccess
		End If
	End Function

	Public Function DeleteFile(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteFile
		If bClient Then
			Return XPressReportsProxy().DeleteFile(iID, sErr)
		Else
			LogXPressReportsEvent("DeleteFile")
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.DeleteFile(iID, sErr)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(sErr)
			End If
			Return bSuccess
		End If
	End Function

	Public Function DeleteFilter(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteFilter
		If bClient Then
			Return XPressReportsProxy().DeleteFilter(iID, sErr)
		Else
			LogXPressReportsEvent("DeleteFile")
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.DeleteFilter(iID, sErr)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(sErr)
			End If
			Return bSuccess
		End If
	End Function

	''' <summary>
	''' Removes a report through the reports wrapper and then refreshes the default-reports export
	''' when that option is on.
	''' </summary>
	Public Function DeleteReport(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteReport
		If bClient Then
			Return XPressReportsProxy().DeleteReport(iID, sErr)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.DeleteReport(iID, sErr)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(sErr)
			End If
			Return bSuccess
		End If
	End Function

	''' <summary>
	''' Deleting a schedule rebuilds the scheduler's timers so the removed entry stops firing.
	''' </summary>
	Public Function DeleteScheduledReport(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteScheduledReport
		If bClient Then
			Return XPressReportsProxy().DeleteScheduledReport(iID, sErr)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = g_DbReportConn.DeleteScheduledReport(iID, sErr)
			If bSuccess AndAlso g_ScheduledReportProcessor IsNot Nothing Then
				g_ScheduledReportProcessor.SetupReportsTimer(m_Logger)
			End If
			Return bSuccess
		End If
	End Function

	Public Function DeleteSection(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DeleteSection
		If bClient Then
			Return XPressReportsProxy().DeleteSection(iID, sErr)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.DeleteSection(iID, sErr)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(sErr)
			End If
			Return bSuccess
		End If
	End Function

	Public Function GetAllFilterInfo(ByRef sErr As String) As List(Of XPRFilter) Implements IXPressReports.GetAllFilterInfo
		If bClient Then
			Return XPressReportsProxy().GetAllFilterInfo(sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetAllFilterInfo(sErr)
		End If
	End Function

	Public Function GetFileList(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetFileList
		If bClient Then
			Return XPressReportsProxy().GetFileList(sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetFileList(sErr)
		End If
	End Function

	Public Function GetFiltersList(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetFiltersList
		If bClient Then
			Return XPressReportsProxy().GetFiltersList(sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetFiltersList(sErr)
		End If
	End Function

	Public Function GetListOfFiles(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetListOfFiles
		If bClient Then
			Return XPressReportsProxy().GetListOfFiles(sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetListOfFiles(sErr)
		End If
	End Function

	Public Function GetListOfFilters(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetListOfFilters
		If bClient Then
			Return XPressReportsProxy().GetListOfFilters(sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetListOfFilters(sErr)
		End If
	End Function

	Public Function GetListOfFiltersFromIDs(liwiReports As List(Of Integer), Optional sErr As String = "") As List(Of XPRFilter) Implements IXPressReports.GetListOfFiltersFromIDs
		If bClient Then
			Return XPressReportsProxy().GetListOfFiltersFromIDs(liwiReports, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetListOfFiltersFromIDs(liwiReports, sErr)
		End If
	End Function

	Public Function GetVisibleSections(bVisible As Boolean, ByRef sErr As String) As List(Of XPRReportSection) Implements IXPressReports.GetVisibleSections
		If bClient Then
			Return XPressReportsProxy().GetVisibleSections(bVisible, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetVisibleSections(bVisible, sErr)
		End If
	End Function

	Public Function GetListOfSections(ByRef sErr As String) As List(Of ItemWithID) Implements IXPressReports.GetListOfSections
		If bClient Then
			Return XPressReportsProxy().GetListOfSections(sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetListOfSections(sErr)
		End If
	End Function

	Public Function GetReportsList(ByRef sErr As String) As List(Of ItemWithID) Implements IXPressReports.GetReportsList
		If bClient Then
			Return XPressReportsProxy().GetReportsList(sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetReportsList(sErr)
		End If
	End Function

	Public Function GetVisibleReports(bIncludeFileData As Boolean, sReportIDs As String, ByRef sErr As String) As List(Of ReportInformation) Implements IXPressReports.GetVisibleReports
		If bClient Then
			Return XPressReportsProxy().GetVisibleReports(bIncludeFileData, sReportIDs, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetVisibleReports(bIncludeFileData, sReportIDs, sErr)
		End If
	End Function

	Public Function GetReportType(iId As Integer, Optional ByRef sErr As String = "") As modXPressReportsEnums.ReportEngine Implements IXPressReports.GetReportType
		If bClient Then
			Return XPressReportsProxy().GetReportType(iId, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetReportType(iId, sErr)
		End If
	End Function

	Public Function GetScheduledReportsList(Optional sErr As String = "") As List(Of ItemWithID) Implements IXPressReports.GetScheduledReportsList
		If bClient Then
			Return XPressReportsProxy().GetScheduledReportsList(sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetScheduledReportsList(sErr)
		End If
	End Function

	Public Function LoadFile(iID As Integer, Optional ByRef sErr As String = "") As Hashtable Implements IXPressReports.LoadFile
		If bClient Then
			Return XPressReportsProxy().LoadFile(iID, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.LoadFile(iID, sErr)
		End If
	End Function

	Public Function LoadFilter(iID As Integer, Optional ByRef sErr As String = "") As XPRFilter Implements IXPressReports.LoadFilter
		If bClient Then
			Return XPressReportsProxy().LoadFilter(iID, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.LoadFilter(iID, sErr)
		End If
	End Function

	''' <summary>
	''' Logs after loading so the entry can include the requested id.
	''' </summary>
	Public Function LoadReport(iID As Integer, Optional ByRef sErr As String = "") As ReportInformation Implements IXPressReports.LoadReport
		If bClient Then
			Return XPressReportsProxy().LoadReport(iID, sErr)
		Else
			Dim rep As ReportInformation = g_DbReportConn.LoadReport(iID, sErr)
			LogXPressReportsEvent("LoadReport: " & iID)
			Return rep
		End If
	End Function

	Public Function LoadReportByName(sName As String, Optional ByRef sErr As String = "") As ReportInformation Implements IXPressReports.LoadReportByName
		If bClient Then
			Return XPressReportsProxy().LoadReportByName(sName, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.LoadReportByName(sName, sErr)
		End If
	End Function

	Public Function LoadScheduledReport(iID As Integer, Optional ByRef sErr As String = "") As ScheduledReport Implements IXPressReports.LoadScheduledReport
		If bClient Then
			Return XPressReportsProxy().LoadScheduledReport(iID, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.LoadScheduledReport(iID, sErr)
		End If
	End Function

	Public Function LoadSection(iID As Integer, Optional ByRef sErr As String = "") As XPRReportSection Implements IXPressReports.LoadSection
		If bClient Then
			Return XPressReportsProxy().LoadSection(iID, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.LoadSection(iID, sErr)
		End If
	End Function

	Public Function RemoveSection(iSectionId As String, Optional ByRef serr As String = "") As Boolean Implements IXPressReports.RemoveSection
		If bClient Then
			Return XPressReportsProxy().RemoveSection(iSectionId, serr)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.RemoveSection(iSectionId, serr)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(serr)
			End If
			Return bSuccess
		End If
	End Function

	Public Function SaveNewOrClonedFile(lsFields As List(Of String), loData As List(Of Object), ByRef sErr As String, Optional ByRef iLastInsertedId As Integer = -1) As Boolean Implements IXPressReports.SaveNewOrClonedFile
		If bClient Then
			Return XPressReportsProxy().SaveNewOrClonedFile(lsFields, loData, sErr, iLastInsertedId)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.SaveNewOrClonedFile(lsFields, loData, sErr, iLastInsertedId)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(sErr)
			End If
			Return bSuccess
		End If
	End Function

	''' <summary>
	''' The wrapper's result is converted with CBool, so its return value must convert to Boolean.
	''' Both outcomes are logged, and failures include sErr.
	''' </summary>
	Public Function SaveNewOrClonedReport(lsFields As List(Of String), loData As List(Of Object), ByRef sErr As String, ByRef iLastInsertedId As Integer, liwiFilters As List(Of Ralvaria.Forms.ItemWithID)) As Object Implements IXPressReports.SaveNewOrClonedReport
		If bClient Then
			Return XPressReportsProxy().SaveNewOrClonedReport(lsFields, loData, sErr, iLastInsertedId, liwiFilters)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = False
			bSuccess = CBool(g_DbReportConn.SaveNewOrClonedReport(lsFields, loData, sErr, iLastInsertedId, liwiFilters))
			If bSuccess Then
				If g_bUpdateDefaultReportFile Then
					bSuccess = BuildDefaultSQLExportFile(sErr)
				End If
				LogXPressReportsEvent("Save or Clone Success")
			Else
				LogXPressReportsEvent("Save or Clone Failure" & vbCrLf & sErr, True)
			End If
			Return bSuccess
		End If
	End Function

	Public Function SaveReportToSection(iReportID As Integer, iSectionId As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.SaveReportToSection
		If bClient Then
			Return XPressReportsProxy().SaveReportToSection(iReportID, iSectionId, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.SaveReportToSection(iReportID, iSectionId, sErr)
		End If
	End Function

	Public Function SQLExport(liReports As List(Of Integer), bIncludeFilters As Boolean, sFilePath As String, sReportFilesSQLFilePath As String, ByRef sErr As String) As String Implements IXPressReports.SQLExport
		If bClient Then
			Return XPressReportsProxy().SQLExport(liReports, bIncludeFilters, sFilePath, sReportFilesSQLFilePath, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.SQLExport(liReports, bIncludeFilters, sFilePath, sReportFilesSQLFilePath, sErr)
		End If
	End Function

	''' <summary>
	''' Exports every report, with its filters, to the configured default-reports SQL files. It runs
	''' only on the service and only when both the update and the allow-changes flags are set;
	''' otherwise it returns True without writing. Failure is recognised by the text "Error Creating
	''' SQL File:" in sErr and is also written to the database log.
	''' </summary>
	Private Function BuildDefaultSQLExportFile(ByRef sErr As String) As Boolean
		If bClient Then
			Throw New Exception("SHould NOT Be calling this from the client code")
		End If
		If g_bUpdateDefaultReportFile And g_bAllowDefaultReportChanges Then
			SQLExport(Nothing, True, g_sSQLDefaultReportsFile, g_sSQLDefaultReportsFilesFilename, sErr)
			If sErr.Contains("Error Creating SQL File:") Then
				DatabaseLogger.AddToDatabaseLog(sErr, LOG_TYPE.ERROR_LOG, LOG_SOURCE.XPRESS_REPORTS)
				Return False
			End If
		End If
		Return True
	End Function

	Public Function UpdateAllSectionOrders(tvw As TreeNodeCollection, ByRef sErr As String) As Boolean Implements IXPressReports.UpdateAllSectionOrders
		If bClient Then
			Return XPressReportsProxy().UpdateAllSectionOrders(tvw, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.UpdateAllSectionOrders(tvw, sErr)
		End If
	End Function

	Public Function UpdateFilter(fil As XPRFilter, sErr As String) As Boolean Implements IXPressReports.UpdateFilter
		If bClient Then
			Return XPressReportsProxy().UpdateFilter(fil, sErr)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.UpdateFilter(fil, sErr)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(sErr)
			End If
			Return bSuccess
		End If
	End Function

	Public Function UpdateIndicies(htOrder As Hashtable, iReportId As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.UpdateIndicies
		If bClient Then
			Return XPressReportsProxy().UpdateIndicies(htOrder, iReportId, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.UpdateIndicies(htOrder, iReportId, sErr)
		End If
	End Function

	Public Function UpdateReport(lsFields As List(Of String), loData As List(Of Object), iRowId As Integer, ByRef sErr As String, lwiFilters As List(Of ItemWithID)) As Boolean Implements IXPressReports.UpdateReport
		If bClient Then
			Return XPressReportsProxy().UpdateReport(lsFields, loData, iRowId, sErr, lwiFilters)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.UpdateReport(lsFields, loData, iRowId, sErr, lwiFilters)
			If bSuccess Then
				If g_bUpdateDefaultReportFile Then
					bSuccess = BuildDefaultSQLExportFile(sErr)
				End If
				' After a successful update, the report is reloaded from the database and pushed
				' to every subscribed client. This happens even when the export above failed.
				ReportChangedCallbackToClients(New ReportInformation(iRowId, g_DbReportConn, True, Nothing))
			End If
			Return bSuccess
		End If
	End Function

	''' <summary>
	''' Calls ReportChanged on each registered callback, one after another, so a slow client delays
	''' the rest. A client whose call throws is removed, which the concurrent dictionary allows
	''' during enumeration.
	''' </summary>
	Private Sub ReportChangedCallbackToClients(rep As ReportInformation)
		For Each kvp As KeyValuePair(Of String, KeyValuePair(Of String, IXPressReportsCallbacks)) In connectedClients
			Try
				kvp.Value.Value.ReportChanged(rep)
			Catch ex As Exception
				' A client that has gone is dropped. (Under Mono each call brings its own callback object, so
				' UnsubscribeClient and the Closed/Faulted handlers never find the one SubscribeClient stored.)
				CloseThisChannelCallbacks(kvp.Value.Value)
			End Try
		Next
	End Sub

	''' <summary>
	''' Rebuilds the scheduler's timers after a schedule changes, so new intervals apply
	''' immediately.
	''' </summary>
	Public Function UpdateScheduledReport(sr As ScheduledReport, ByRef sErr As String) As Boolean Implements IXPressReports.UpdateScheduledReport
		If bClient Then
			Return XPressReportsProxy().UpdateScheduledReport(sr, sErr)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = g_DbReportConn.UpdateScheduledReport(sr, sErr)
			If bSuccess AndAlso g_ScheduledReportProcessor IsNot Nothing Then
				g_ScheduledReportProcessor.SetupReportsTimer(m_Logger)
			End If
			Return bSuccess
		End If
	End Function

	''' <summary>
	''' Records the outcome of a schedule run, success or failure with its message, in the
	''' schedule's last-run fields.
	''' </summary>
	Public Function UpdateScheduledReportErrorTimes(iScheduledReportID As Integer, bSuccess As Boolean, sErrorMsg As String) As Boolean Implements IXPressReports.UpdateScheduledReportErrorTimes
		If bClient Then
			Return XPressReportsProxy().UpdateScheduledReportErrorTimes(iScheduledReportID, bSuccess, sErrorMsg)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.UpdateScheduledReportErrorTimes(iScheduledReportID, bSuccess, sErrorMsg)
		End If
	End Function

	Public Function UpdateSection(sSectionName As String, iSectionId As Integer, iSortOrder As Integer, ByRef sErr As String) As Boolean Implements IXPressReports.UpdateSection
		If bClient Then
			Return XPressReportsProxy().UpdateSection(sSectionName, iSectionId, iSortOrder, sErr)
		Else
			LogXPressReportsEvent()
			Dim bSuccess As Boolean = False
			bSuccess = g_DbReportConn.UpdateSection(sSectionName, iSectionId, iSortOrder, sErr)
			If bSuccess AndAlso g_bUpdateDefaultReportFile Then
				bSuccess = BuildDefaultSQLExportFile(sErr)
			End If
			Return bSuccess
		End If
	End Function

	Public Function VerifyReportmanFileDataExists(iId As Integer, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.VerifyReportmanFileDataExists
		If bClient Then
			Return XPressReportsProxy().VerifyReportmanFileDataExists(iId, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.VerifyReportmanFileDataExists(iId, sErr)
		End If
	End Function

	''' <summary>
	''' The service saves the reports connection to My.Settings and repoints the reports wrapper.
	''' CreateReportsDatabase calls this, so initialization also persists the connection.
	''' </summary>
	Public Sub SetConnString(sConnString As String, sConnType As String) Implements IXPressReports.SetConnString
		If bClient Then
			XPressReportsProxy().SetConnString(sConnString, sConnType)
		Else
			My.Settings.ConnectionString = sConnString
			My.Settings.ConnectionType = sConnType
			My.Settings.Save()
			g_DbReportConn.SetConnString(sConnString, sConnType)
		End If
	End Sub

	Public Sub AddNewDBParameter(ByRef cmd As Common.DbCommand, sFieldName As String, oData As Object) Implements IXPressReports.AddNewDBParameter
		If bClient Then
			XPressReportsProxy().AddNewDBParameter(cmd, sFieldName, oData)
		Else
			g_DbReportConn.AddNewDBParameter(cmd, sFieldName, oData)
		End If
	End Sub

	Public Sub CloseCmdAndConn(ByRef cmd As Common.DbCommand, ByRef conn As Common.DbConnection) Implements IXPressReports.CloseCmdAndConn
		If bClient Then
			XPressReportsProxy().CloseCmdAndConn(cmd, conn)
		Else
			g_DbReportConn.CloseCmdAndConn(cmd, conn)
		End If
	End Sub

	''' <summary>
	''' Fills any combo-like object through late binding; it must offer BeginUpdate, Items,
	''' SelectedIndex and EndUpdate. The query runs through the proxy on a client and on the reports
	''' database otherwise, while the filling happens locally. A failed query leaves the existing
	''' items untouched. Each row becomes a ListItemWithID, an ItemWithID or the raw value,
	''' depending on the two flags.
	''' </summary>
	Public Sub FillComboBoxFromDB(ByRef cbo As Object, sSQL As String, Optional sItemToSelect As String = "", Optional bForceSelection As Boolean = False, Optional iItemIDToSelect As Integer = -1, Optional bHasIdField As Boolean = True, Optional sFieldToSelect As String = "name", Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional bHasListIdField As Boolean = False) Implements IXPressReports.FillComboBoxFromDB
		Dim dt As DataTable = Nothing
		Dim sErr As String = ""
		Try
			If bClient Then
				dt = XPressReportsProxy().GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
			Else
				dt = g_DbReportConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
			End If
		Catch ex As Exception
			sErr = ex.Message
			dt = Nothing
		End Try
		If dt IsNot Nothing Then
			cbo.BeginUpdate()
			cbo.Items.Clear()
			If dt IsNot Nothing Then
				For Each dr As DataRow In dt.Rows
					Try
						' Rows with a null or missing field are skipped quietly, so a bad column
						' name yields an empty list instead of an error.
						If Not IsDBNull(dr(sFieldToSelect)) Then
							If bHasListIdField Then
								cbo.Items.Add(New ListItemWithID(CStr(dr(sFieldToSelect)), CStr(dr("id"))))
							ElseIf bHasIdField Then
								cbo.Items.Add(New ItemWithID(CStr(dr(sFieldToSelect)), CStr(dr("id"))))
							Else
								cbo.Items.Add(dr(sFieldToSelect))
							End If
						End If
					Catch ex As Exception
					End Try
				Next
			End If
			' Selects the first item whose text matches sItemToSelect or, for ItemWithID entries,
			' whose ID matches. When nothing matches, the loop leaves iIndex at Items.Count and
			' nothing is selected. bForceSelection selects the first item only when neither a name
			' nor an ID was requested.
			If sItemToSelect <> "" Or Not iItemIDToSelect = -1 Then
				Dim iIndex As Integer = -1
				For iIndex = 0 To cbo.items.count - 1
					If cbo.items(iIndex).ToString = sItemToSelect Then
						Exit For
					End If
					If bHasIdField Then
						If TypeOf cbo.Items(iIndex) Is ItemWithID Then
							If CType(cbo.Items(iIndex), ItemWithID).ID = iItemIDToSelect Then
								Exit For
							End If
						End If
					End If
				Next
				If Not iIndex = -1 And iIndex < cbo.Items.Count Then
					cbo.SelectedIndex = iIndex
				End If
			ElseIf bForceSelection And cbo.Items.Count > 0 Then
				cbo.SelectedIndex = 0
			End If
			cbo.EndUpdate()
		End If
	End Sub

	Public Function CreateOrLookupTableRercordFromIDAndName(sIDValue As String, sNameValue As String, sTablename As String, sfieldname As String, bPartialNameSearch As Boolean, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer Implements IXPressReports.CreateOrLookupTableRercordFromIDAndName
		If bClient Then
			Return XPressReportsProxy().CreateOrLookupTableRercordFromIDAndName(sIDValue, sNameValue, sTablename, sfieldname, bPartialNameSearch, conn, trans, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.CreateOrLookupTableRercordFromIDAndName(sIDValue, sNameValue, sTablename, sfieldname, bPartialNameSearch, conn, trans, sErr)
		End If
	End Function

	Public Function DBTypeName(sDbType As String) As String Implements IXPressReports.DBTypeName
		If bClient Then
			Return XPressReportsProxy().DBTypeName(sDbType)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.DBTypeName(sDbType)
		End If
	End Function

	Public Function DoRecordsExist(sSQL As String, Optional oParamaters As List(Of Common.DbParameter) = Nothing, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.DoRecordsExist
		If bClient Then
			Return XPressReportsProxy().DoRecordsExist(sSQL, oParamaters, conn, trans, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.DoRecordsExist(sSQL, oParamaters, conn, trans, sErr)
		End If
	End Function

	Public Function ExecuteNonQuery(ByRef sSQL As String, Optional ByRef sErr As String = "", Optional connection As Common.DbConnection = Nothing, Optional transaction As Common.DbTransaction = Nothing) As Integer Implements IXPressReports.ExecuteNonQuery
		If bClient Then
			Return XPressReportsProxy().ExecuteNonQuery(sSQL, sErr, connection, transaction)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.ExecuteNonQuery(sSQL, sErr, connection, transaction)
		End If
	End Function

	Public Function ExecuteNonQuery(ByRef sSQL As String, lstParams As List(Of Common.DbParameter), Optional ByRef sErr As String = "", Optional connection As Common.DbConnection = Nothing, Optional transaction As Common.DbTransaction = Nothing) As Integer Implements IXPressReports.ExecuteNonQuery
		If bClient Then
			Return XPressReportsProxy().ExecuteNonQuery(sSQL, lstParams, sErr, connection, transaction)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.ExecuteNonQuery(sSQL, lstParams, sErr, connection, transaction)
		End If
	End Function

	Public Function ExecuteStoredProcedure(ByRef sProcedureName As String, ByRef lstParams As List(Of Common.DbParameter), Optional ByRef sErr As String = "", Optional connection As Common.DbConnection = Nothing, Optional transaction As Common.DbTransaction = Nothing) As Integer Implements IXPressReports.ExecuteStoredProcedure
		If bClient Then
			Return XPressReportsProxy().ExecuteStoredProcedure(sProcedureName, lstParams, sErr, connection, transaction)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.ExecuteStoredProcedure(sProcedureName, lstParams, sErr, connection, transaction)
		End If
	End Function

	''' <summary>
	''' On a client the rows come from the remote GetDataTableBySQL. A missing table gives Nothing.
	''' </summary>
	Public Function GetDataRowsBySQL(sSQL As String, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataRowCollection Implements IXPressReports.GetDataRowsBySQL
		If bClient Then
			Dim dt As DataTable = XPressReportsProxy().GetDataTableBySQL(sSQL, conn, trans, sErr)
			If dt IsNot Nothing Then
				Return dt.Rows
			Else
				Return Nothing
			End If
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
		End If
	End Function

	Public Function GetDataTableBySQL(sSQL As String, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable Implements IXPressReports.GetDataTableBySQL
		If bClient Then
			Return XPressReportsProxy().GetDataTableBySQL(sSQL, conn, trans, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetDataTableBySQL(sSQL, conn, trans, sErr)
		End If
	End Function

	Public Function GetDataTableBySQL(sSQL As String, lstParams As List(Of Common.DbParameter), Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable Implements IXPressReports.GetDataTableBySQL
		If bClient Then
			Return XPressReportsProxy().GetDataTableBySQL(sSQL, lstParams, conn, trans, sErr)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetDataTableBySQL(sSQL, lstParams, conn, trans, sErr)
		End If
	End Function

	''' <summary>
	''' Formats locally in both roles, with no service call.
	''' </summary>
	Public Function GetExceptionText(e As Exception, Optional iDepth As Integer = 5) As String Implements IXPressReports.GetExceptionText
		Return modGeneral.GetExceptionText(e, iDepth)
	End Function

	Public Function GetSQLForFullName() As String Implements IXPressReports.GetSQLForFullName
		If bClient Then
			Return XPressReportsProxy().GetSQLForFullName()
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.GetSQLForFullName()
		End If
	End Function

	Public Function InsertRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As Common.DbConnection = Nothing, Optional ByRef trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iLastInsertedID As Integer = -1) As Boolean Implements IXPressReports.InsertRecord
		If bClient Then
			Return XPressReportsProxy().InsertRecord(lsFields, loData, sTable, iRowsAffected, conn, trans, sErr, bCloseConn, iLastInsertedID)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.InsertRecord(lsFields, loData, sTable, iRowsAffected, conn, trans, sErr, bCloseConn, iLastInsertedID)
		End If
	End Function

	Public Function SQL_LAST_INSERTED_IDENTITY() As String Implements IXPressReports.SQL_LAST_INSERTED_IDENTITY
		If bClient Then
			Return XPressReportsProxy().SQL_LAST_INSERTED_IDENTITY()
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.SQL_LAST_INSERTED_IDENTITY()
		End If
	End Function

	''' <summary>
	''' A client turns any transport exception into False, leaving sErr unchanged.
	''' </summary>
	Public Function TestConnection(Optional ByRef sErr As String = "") As Boolean Implements IXPressReports.TestConnection
		If bClient Then
			Try
				Return XPressReportsProxy().TestConnection(sErr)
			Catch ex As Exception
				Return False
			End Try
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.TestConnection(sErr)
		End If
	End Function

	Public Function UpdateRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, sConnString As String, Optional ByRef sWhere As String = "", Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True) As Integer Implements IXPressReports.UpdateRecord
		If bClient Then
			Return XPressReportsProxy().UpdateRecord(lsFields, loData, sTable, sConnString, sWhere, iRowsAffected, conn, trans, sErr, bCloseConn)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.UpdateRecord(lsFields, loData, sTable, sConnString, sWhere, iRowsAffected, conn, trans, sErr, bCloseConn)
		End If
	End Function

	Public Function ReplaceFilterParamsWithDataFromQuery(ByRef sFullString As String, sPlaceholder As String, sQuery As String, sIdName As String, sValueName As String, sErr As String, sValues As String) As Boolean Implements IXPressReports.ReplaceFilterParamsWithDataFromQuery
		If bClient Then
			Return XPressReportsProxy().ReplaceFilterParamsWithDataFromQuery(sFullString, sPlaceholder, sQuery, sIdName, sValueName, sErr, sValues)
		Else
			LogXPressReportsEvent()
			Return g_DbReportConn.ReplaceFilterParamsWithDataFromQuery(sFullString, sPlaceholder, sQuery, sIdName, sValueName, sErr, sValues)
		End If
	End Function

	''' <summary>
	''' Saves the image to a temporary file whose extension matches its raw format, such as ".png"
	''' for PNG data. For a format not listed, ".tmp" is removed and the name has no extension. Any
	''' failure returns "".
	''' </summary>
	Public Shared Function SaveImageToTempFile(iPicture As System.Drawing.Image) As String

		Dim sImageSavePath As String = ""
		Dim sExt As String = ""

		Try
			If iPicture.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Jpeg) Then
				sExt = ".jpg"
			ElseIf iPicture.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Icon) Then
				sExt = ".ico"
			ElseIf iPicture.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Gif) Then
				sExt = ".gif"
			ElseIf iPicture.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Png) Then
				sExt = ".png"
			ElseIf iPicture.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Bmp) Then
				sExt = ".bmp"
			ElseIf iPicture.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Emf) Then
				sExt = ".emf"
			ElseIf iPicture.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Exif) Then
				sExt = ".exif"
			ElseIf iPicture.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Tiff) Then
				sExt = ".tiff"
			ElseIf iPicture.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Wmf) Then
				sExt = ".wmf"
			End If

			sImageSavePath = IO.Path.GetTempFileName
			sImageSavePath = sImageSavePath.Replace(".tmp", sExt)
			iPicture.Save(sImageSavePath)

		Catch ex As Exception
			sImageSavePath = ""
		End Try
		Return sImageSavePath
	End Function

	''' <summary>
	''' The service simply answers True. A client makes a round trip, which is how TimerhandlerAPI
	''' keeps the session active.
	''' </summary>
	Public Function Connect() As Boolean Implements IXPressReports.Connect
		If bClient Then
			Return XPressReportsProxy().Connect()
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' The service wraps the request in an async result, queues GenerateReportAsync on the thread
	''' pool and returns at once. EndGenerateReportAsync waits for that worker.
	''' </summary>
	Public Function BeginGenerateReportAsync(rep As ReportDataContract, callback As AsyncCallback, state As Object) As IAsyncResult Implements IXPressReports.BeginGenerateReportAsync
		If bClient Then
			Return XPressReportsProxy().BeginGenerateReportAsync(rep, callback, state)
		End If

		Dim asyncres As ReportGeneratedAsyncResult = Nothing
		Try
			asyncres = New ReportGeneratedAsyncResult(callback, rep, state)
			System.Threading.ThreadPool.QueueUserWorkItem(AddressOf GenerateReportAsync, asyncres)
		Catch ex As Exception
			Throw New FaultException(ex.Message)
		End Try
		Return asyncres
	End Function

	''' <summary>
	''' Blocks until the worker signals, rethrows any exception it stored as a FaultException
	''' carrying only the message, and disposes the async result before returning the filled
	''' contract.
	''' </summary>
	Public Function EndGenerateReportAsync(ar As IAsyncResult) As ReportDataContract Implements IXPressReports.EndGenerateReportAsync
		If bClient Then
			Return XPressReportsProxy().EndGenerateReportAsync(ar)
		End If

		Dim oReport As ReportDataContract = Nothing
		Try
			If Not ar Is Nothing Then
				Using asyncres As ReportGeneratedAsyncResult = CType(ar, ReportGeneratedAsyncResult)
					asyncres.AsyncWaitHandle.WaitOne()
					If Not asyncres.Exception Is Nothing Then
						Throw asyncres.Exception
					End If
					oReport = asyncres.ReportContract
				End Using
			Else
				Throw New ArgumentNullException("IAsyncResult parameter is null in call to EndGenerateReportAsync.")
			End If
		Catch ex As Exception
			Throw New FaultException(ex.Message)
		End Try
		Return oReport
	End Function

	''' <summary>
	''' Runs on a pool thread. It never prints (no printer settings) and never produces empty
	''' reports. Complete runs in Finally so the End call's wait returns even when generation
	''' throws.
	''' </summary>
	Private Sub GenerateReportAsync(state As Object)
		Dim asyncres As ReportGeneratedAsyncResult = Nothing
		Try
			asyncres = CType(state, ReportGeneratedAsyncResult)
			Dim repContract As ReportDataContract = asyncres.ReportContract
			Dim sErr As String = ""
			repContract.Success = Me.GenerateReport(repContract.Report, repContract.XPRReportValues, repContract.GenerationMode, repContract.ReportData, Nothing, False, sErr)
			If repContract.Success = False Then
				repContract.ErrorInfo = sErr
			End If
		Catch ex As Exception
			asyncres.Exception = ex
		Finally
			asyncres.Complete()
		End Try
	End Sub

	''' <summary>
	''' Same asynchronous pattern for page previews, with GenerateReportPreviewAsync as the worker.
	''' </summary>
	Public Function BeginPreviewReportManAsync(ReportInfo As ReportPreviewDataContract, callback As AsyncCallback, state As Object) As IAsyncResult Implements IXPressReports.BeginPreviewReportManAsync
		If bClient Then
			Return XPressReportsProxy().BeginPreviewReportManAsync(ReportInfo, callback, state)
		End If
		Dim asyncres As ReportPreviewGeneratedAsyncResult = Nothing
		Try
			asyncres = New ReportPreviewGeneratedAsyncResult(callback, ReportInfo, state)
			System.Threading.ThreadPool.QueueUserWorkItem(AddressOf GenerateReportPreviewAsync, asyncres)
		Catch ex As Exception
			Throw New FaultException(ex.Message)
		End Try
		Return asyncres

	End Function

	Public Function EndPreviewReportManAsync(ar As IAsyncResult) As ReportPreviewDataContract Implements IXPressReports.EndPreviewReportManAsync
		If bClient Then
			Return XPressReportsProxy().EndPreviewReportManAsync(ar)
		End If
		Dim oReport As ReportPreviewDataContract = Nothing
		Try
			If Not ar Is Nothing Then
				Using asyncres As ReportPreviewGeneratedAsyncResult = CType(ar, ReportPreviewGeneratedAsyncResult)
					asyncres.AsyncWait.WaitOne()
					If Not asyncres.Exception Is Nothing Then
						Throw asyncres.Exception
					End If
					oReport = asyncres.ReportPreviewContract
				End Using
			Else
				Throw New ArgumentNullException("IAsyncResult parameter is null in call to EndGenerateReportAsync.")
			End If
		Catch ex As Exception
			Throw New FaultException(ex.Message)
		End Try
		Return oReport
	End Function


	''' <summary>
	''' Same asynchronous pattern for app-database queries, with GetDataTableBySQLFromAppDBAsync as
	''' the worker.
	''' </summary>
	Public Function BeginGetDataTableBySQLFromAppDBAsync(ReportInfo As GetDataTableBySQLFromAppDBDataContract, callback As AsyncCallback, state As Object) As IAsyncResult Implements IXPressReports.BeginGetDataTableBySQLFromAppDBAsync
		If bClient Then
			Return XPressReportsProxy().BeginGetDataTableBySQLFromAppDBAsync(ReportInfo, callback, state)
		End If

		Dim asyncres As GetDataTableBySQLFromAppDBAsyncResult = Nothing
		Try
			asyncres = New GetDataTableBySQLFromAppDBAsyncResult(callback, ReportInfo, state)
			System.Threading.ThreadPool.QueueUserWorkItem(AddressOf GetDataTableBySQLFromAppDBAsync, asyncres)
		Catch ex As Exception
			Throw New FaultException(ex.Message)
		End Try
		Return asyncres
	End Function

	Public Function EndGetDataTableBySQLFromAppDBAsync(ar As IAsyncResult) As GetDataTableBySQLFromAppDBDataContract Implements IXPressReports.EndGetDataTableBySQLFromAppDBAsync
		If bClient Then
			Return XPressReportsProxy().EndGetDataTableBySQLFromAppDBAsync(ar)
		End If
		Dim oQueryContract As GetDataTableBySQLFromAppDBDataContract = Nothing
		Try
			If Not ar Is Nothing Then
				Using asr As GetDataTableBySQLFromAppDBAsyncResult = CType(ar, GetDataTableBySQLFromAppDBAsyncResult)
					asr.AsyncWait.WaitOne()
					If Not asr.Exception Is Nothing Then
						Throw asr.Exception
					End If
					oQueryContract = asr.GetDataTableBySQLFromAppDBDataContract
				End Using
			Else
				Throw New ArgumentNullException("IAsyncResult parameter is null in call to EndGetDataTableBySQLFromAppDB.")
			End If
		Catch ex As Exception
			Throw New FaultException(ex.Message)
		End Try
		Return oQueryContract
	End Function

	''' <summary>
	''' Only the client forwards this. The service returns Nothing and does nothing with the token.
	''' </summary>
	Public Function CancelGenerateReportAsync(ct As System.Threading.CancellationToken) As IAsyncResult Implements IXPressReports.CancelGenerateReportAsync
		If bClient Then
			Return XPressReportsProxy().CancelGenerateReportAsync(ct)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Worker for the query request. The contract's sErr is passed ByRef, so the error text is
	''' written back into the contract.
	''' </summary>
	Private Sub GetDataTableBySQLFromAppDBAsync(state As Object)
		Dim asr As GetDataTableBySQLFromAppDBAsyncResult = Nothing

		Try
			asr = CType(state, GetDataTableBySQLFromAppDBAsyncResult)
			Dim oQueryContract As GetDataTableBySQLFromAppDBDataContract = asr.GetDataTableBySQLFromAppDBDataContract
			oQueryContract.DTResult = GetDataTableBySQLFromAppDB(oQueryContract.sSQL, oQueryContract.sErr)
		Catch ex As Exception
			asr.Exception = ex
		Finally
			asr.Complete()
		End Try
	End Sub

	''' <summary>
	''' Worker for previews. ErrorInfo receives the error text through the ByRef parameter, and
	''' Success is True exactly when image bytes came back.
	''' </summary>
	Private Sub GenerateReportPreviewAsync(state As Object)
		Dim asr As ReportPreviewGeneratedAsyncResult = Nothing
		Try
			asr = CType(state, ReportPreviewGeneratedAsyncResult)
			Dim oReport As ReportPreviewDataContract = asr.ReportPreviewContract
			oReport.ReportImageData = PreviewReportMan(oReport.lstReportQueries, oReport.ReportmanReportData, oReport.ErrorInfo, oReport.Width, oReport.Height, oReport.Page, oReport.aoParamNames, oReport.aoParamValues, oReport.XPRReportValues, oReport.LimitOnPreviewPageOne, oReport.CommandTimeout)
			If oReport.ReportImageData Is Nothing Then
				oReport.Success = False
			Else
				oReport.Success = True
			End If
		Catch ex As Exception
			asr.Exception = ex
		Finally
			asr.Complete()
		End Try
	End Sub

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				CloseXPRTimer()
				CloseProxyClient()
			End If
		End If
		Me.disposedValue = True
	End Sub

	''' <summary>
	''' Closes only an Opened proxy and does not unsubscribe. A proxy in any other state stays
	''' assigned. CloseChannel is the fuller shutdown.
	''' </summary>
	Private Sub CloseProxyClient()
		If _XPRProxyClient IsNot Nothing AndAlso _XPRProxyClient.State = CommunicationState.Opened Then
			_XPRProxyClient.Close()
			_XPRProxyClient = Nothing
		End If
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' Called to confirm that the client has connected for client to server communication.
	''' </summary>
	Public Sub SubscribeClient() Implements IXPressReports.SubscribeClient
		' A local call on a client only restarts the keep-alive timer. The service branch
		' registers the caller.
		If (bClient) Then
			CreateXPRTimer()
		Else
			' Takes the callback channel of the current incoming call. This works only while a WCF
			' operation is in progress.
			Dim callback As IXPressReportsCallbacks = OperationContext.Current.GetCallbackChannel(Of IXPressReportsCallbacks)()
			Dim sClientAddress As String = ""
			Dim remoteEndpoint As System.ServiceModel.Channels.RemoteEndpointMessageProperty = OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name)
			' The address is stored with a leading space. If the endpoint property is missing,
			' "?." leaves just " ".
			sClientAddress = " " & remoteEndpoint?.Address
			Dim ConnInfo As New KeyValuePair(Of String, IXPressReportsCallbacks)(sClientAddress, callback)
			' Keyed by the callback's hash code. A second subscribe on the same channel finds the
			' key taken and is ignored.
			connectedClients.TryAdd(callback.GetHashCode, ConnInfo)
			Dim communicationObject As ICommunicationObject = CType(callback, ICommunicationObject)

			' Closing or faulting of the client's channel removes its entry, so callbacks are not
			' made to dead clients.
			AddHandler communicationObject.Closed, AddressOf ChannelClosed
			AddHandler communicationObject.Faulted, AddressOf ChannelFaulted

		End If
	End Sub

	''' <summary>
	''' Removes the entry under the callback's hash code. A callback that was never registered is a
	''' no-op.
	''' </summary>
	Public Sub CloseThisChannelCallbacks(sender As Object)
		Dim callback As IXPressReportsCallbacks = CType(sender, IXPressReportsCallbacks)
		Dim kvpRemoved As New KeyValuePair(Of String, IXPressReportsCallbacks)
		connectedClients.TryRemove(callback.GetHashCode, kvpRemoved)
	End Sub

	Public Sub ChannelFaulted(sender As Object, e As EventArgs)
		If Environment.UserInteractive = True Then Console.WriteLine(Now.ToLongTimeString + " ChannelFaulted")
		CloseThisChannelCallbacks(sender)
	End Sub

	Public Sub ChannelClosed(sender As Object, e As EventArgs)
		If Environment.UserInteractive = True Then Console.WriteLine(Now.ToLongTimeString + " ChannelClosed")
		CloseThisChannelCallbacks(sender)
	End Sub

	''' <summary>
	''' Called to UnSubscribe from the client and kill the callback.
	''' </summary>
	Public Sub UnsubscribeClient() Implements IXPressReports.UnsubscribeClient
		' A local call on a client only stops the keep-alive timer. On the service it drops the
		' calling channel's entry.
		If (bClient) Then
			CloseXPRTimer()
		Else
			If Environment.UserInteractive = True Then Console.WriteLine(Now.ToLongTimeString + " UnsubscribeClient")
			Dim callback As IXPressReportsCallbacks = OperationContext.Current.GetCallbackChannel(Of IXPressReportsCallbacks)()
			CloseThisChannelCallbacks(callback)
		End If
	End Sub

	''' <summary>
	''' Close a channel to the server
	''' </summary>
	Public Sub CloseChannel()

		'Remove callback connection
		If _XPRProxyClient IsNot Nothing Then
			' The timer is stopped first so no keep-alive ping runs on the channel while it
			' closes. Unsubscribe errors are ignored because the channel is going away anyway.
			If _XPRProxyClient.State = CommunicationState.Opened Then
				If Not (tmrServiceStatus Is Nothing) Then
					tmrServiceStatus.Dispose()
					tmrServiceStatus = Nothing
				End If
				Try
					_XPRProxyClient.UnsubscribeClient()
				Catch ex As Exception
				End Try

				Try
					' Mono's duplex client waits out the whole CloseTimeout in Close (its receive loop never signals
					' the end); there Abort, which still sends the end of the session.
					If Type.GetType("Mono.Runtime") IsNot Nothing Then _XPRProxyClient.Abort() Else _XPRProxyClient.Close()
				Catch ex As TimeoutException
					' Timeouts and communication errors end with Abort and are not rethrown. Any
					' other exception is rethrown after the abort.
					Console.WriteLine(ex.Message)
					_XPRProxyClient.Abort()

				Catch ex As ServiceModel.CommunicationException
					Console.WriteLine(ex.Message)
					_XPRProxyClient.Abort()

				Catch ex As Exception
					_XPRProxyClient.Abort()
					Throw ex
				End Try
			Else
				_XPRProxyClient.Abort()
			End If
			' Cleared in every case, so the next XPressReportsProxy call builds a new client.
			_XPRProxyClient = Nothing
		End If
	End Sub


	''' <summary>
	''' Disposes any existing timer first, so at most one runs. The first tick comes after 5000 ms
	''' and later ticks repeat every 5000 ms.
	''' </summary>
	Public Sub CreateXPRTimer()
		m_iConnectionInterval = 5000
		CloseXPRTimer()
		tmrServiceStatus = New System.Threading.Timer(AddressOf TimerhandlerAPI, Nothing, m_iConnectionInterval, m_iConnectionInterval)
	End Sub
	Public Sub CloseXPRTimer()
		If Not (tmrServiceStatus Is Nothing) Then
			' Change(-1, -1) stops further ticks before the timer is disposed.
			tmrServiceStatus.Change(-1, -1)
			tmrServiceStatus.Dispose()
			tmrServiceStatus = Nothing
		End If
	End Sub


	''' <summary>
	''' Timer callback on a pool thread. It pings the current proxy with Connect and swallows any
	''' failure, so a dead connection is found and rebuilt only by the next XPressReportsProxy call.
	''' It calls the proxy directly and never reopens it. The Static flag is per instance and skips
	''' a tick while the previous ping is still running.
	''' </summary>
	Protected Sub TimerhandlerAPI(ByVal obj As Object)
		'1 Cycle at once - no reentrant method calls.

		Static bReentrant As Boolean = False
		If bReentrant = False Then
			bReentrant = True
			'Report Connection Code 
			Try
				If (_XPRProxyClient Is Nothing = False) Then
					_XPRProxyClient.Connect()
				End If
			Catch ex As Exception
			End Try
			bReentrant = False
		End If
	End Sub

	''' <summary>
	''' For the IXPressReports Client COntext - 
	''' </summary>
	''' <returns>The Client that you can send things to!</returns>
	Public Function GetCallbackChannel() As IXPressReportsCallbacks Implements IXPressReports.GetCallbackChannel
		' Returns the callback object from the client constructor, or Nothing on a non-client
		' instance.
		Return m_callbackClient
	End Function


End Class
