Imports System.ServiceModel
Imports Ralvaria.Utilities.modGeneral
Imports XPressReports.modXPressReportsEnums
Imports Ralvaria.Utilities.modsysUtilities

''' <summary>
''' Defines the duplex WCF contract for a reports service, its client-side callback receiver, and
''' the types that carry async operations. The service contract exposes only members marked
''' OperationContract, and the callback interface exposes only its one-way subs. The three Begin/End
''' pairs each take a data contract object that holds both the inputs and the result fields. A
''' matching AsyncResult subclass holds that contract together with the caller's AsyncCallback and
''' state. Calling Complete on it sets its wait handle and then runs the callback, which lets a
''' waiting End call read the filled contract back.
''' </summary>
<ServiceContract([Namespace]:="XPR", CallbackContract:=GetType(IXPressReportsCallbacks))> Public Interface IXPressReports
    Inherits IcDbReports
    ''' <summary>
    ''' This member has no OperationContract attribute, so it is not part of the WCF contract. The
    ''' same holds for the two properties and GetProxy below, which are reachable only through a
    ''' local reference to the implementing object.
    ''' </summary>
    Function GetCallbackChannel() As IXPressReportsCallbacks
    Property g_bAllowDefaultReportChanges As Boolean
    Property g_AllowReportsChanges As Boolean

    ''' <summary>
    ''' These take no parameters because the contract is duplex. The service side can reach the
    ''' calling client through OperationContext's callback channel instead of an argument.
    ''' </summary>
    <OperationContract()> Sub SubscribeClient()
    <OperationContract()> Sub UnsubscribeClient()
    Function GetProxy() As IXPressReports

    <OperationContract()> Function Connect() As Boolean

    ' This extends the OperationContract to work asynchronously.
    <OperationContract(AsyncPattern:=True)> Function BeginGenerateReportAsync(ByVal ReportInfo As ReportDataContract, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
    ''' <summary>
    ''' With AsyncPattern:=True, WCF pairs this unattributed End method with
    ''' BeginGenerateReportAsync by name. It exposes a single operation named after the Begin method
    ''' without its "Begin" prefix. The End method's return type is that operation's reply.
    ''' </summary>
    Function EndGenerateReportAsync(ByVal result As IAsyncResult) As ReportDataContract
    <OperationContract()> Function CancelGenerateReportAsync(ct As Threading.CancellationToken) As IAsyncResult

    ''' <summary>
    ''' ByRef parameters such as baFileDataOut and sErr travel back in the reply message. The
    ''' Boolean signals success, and sErr carries the failure text to the caller.
    ''' </summary>
    <OperationContract()>
    Function GenerateReport(rep As ReportInformation, rv As XPRReportValues, genMode As GenerationModes, ByRef baFileDataOut() As Byte, serializedPrintSettings As String, bGenerateEmptyReport As Boolean, ByRef sErr As String) As Boolean


    ' This extends the OperationContract to work asynchronously.
    <OperationContract(AsyncPattern:=True)> Function BeginPreviewReportManAsync(ByVal ReportInfo As ReportPreviewDataContract, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
    ''' <summary>
    ''' Pairs with BeginPreviewReportManAsync. The ReportPreviewDataContract it returns carries the
    ''' rendered bytes in ReportImageData.
    ''' </summary>
    Function EndPreviewReportManAsync(ByVal result As IAsyncResult) As ReportPreviewDataContract

    ' This extends the OperationContract to work asynchronously.
    <OperationContract(AsyncPattern:=True)> Function BeginGetDataTableBySQLFromAppDBAsync(ByVal ReportInfo As GetDataTableBySQLFromAppDBDataContract, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
    ''' <summary>
    ''' Pairs with BeginGetDataTableBySQLFromAppDBAsync. The returned contract holds the table in
    ''' DTResult and any error in sErr.
    ''' </summary>
    Function EndGetDataTableBySQLFromAppDBAsync(ByVal result As IAsyncResult) As GetDataTableBySQLFromAppDBDataContract

    ''' <summary>
    ''' These parameters map one for one onto ReportPreviewDataContract's fields, so the synchronous
    ''' and async preview paths take the same inputs. The sErr parameter corresponds to ErrorInfo,
    ''' and the returned bytes to ReportImageData.
    ''' </summary>
    <OperationContract()> Function PreviewReportMan(sReportQueries As List(Of String), sReportData As String, ByRef sErr As String, iWidth As Integer, iHeight As Integer, iPage As Integer, aoParamNames() As Object, aoParamValues() As Object, rv As XPRReportValues, iLimitOnPreview As Integer, iCommandTimeout As Integer) As Byte()
    <OperationContract()> Function RunScheduledReportNow(iScheduledReportID As Integer, ByRef sErr As String) As Boolean
    <OperationContract()> Function RunReportNow(sr As ScheduledReport, ByRef sErr As String) As Boolean

    <OperationContract()> Sub SetConnStringForAppDB(sConn As String, sConnType As String)
    <OperationContract()> Sub ShutdownXPressReports()
    <OperationContract()> Sub UpdateEmailSettings(sSmtpServer As String, sSmtpAccountName As String, sSmtpPassword As String, sSmtpPort As String, sSmtpFrom As String, sSMTPAdminEmailAddress As String, iSmtpAuthenticationMethod As Integer, iSmtpAuthenticationOption As Integer, iSMTPSslStartupMode As Integer, iSMTPSecurityProtocol As Integer)

    <OperationContract()> Function BuildDefaultReportFormat(sName As String) As String
    <OperationContract()> Function BuildDefaultReportName(sName As String) As String
    <OperationContract()> Function GetDataTableBySQLFromAppDB(sSQL As String, ByRef sErr As String) As DataTable
    <OperationContract()> Function GetFieldsForTableFromAppDB(sTable As String, ByRef sErr As String) As List(Of String)
    <OperationContract()> Function GetTablesFromAppDB(ByRef sErr As String) As List(Of String)
    <OperationContract()> Function InitializeXPressReports(sReportsConnString As String, ByVal sReportsConnType As String, sAppConnString As String, ByVal sAppConnType As String, bAllowReportsChanges As Boolean, bUpdateDefaultReportFile As Boolean, ByVal sSQLDefaultReportsFile As String, ByVal sSQLDefaultReportsFilesFilename As String, ByVal sCurrentCultureInfo As String, ByRef sErr As String) As Boolean
    <OperationContract()> Function ProcessFilters(ByRef sSQL As String, rd As XPRReportValues, Optional ByRef sErr As String = "") As Boolean
    <OperationContract()> Function ReturnConnectionStringFromAppDB() As String
    <OperationContract()> Function SendEmailReport(sEmailAddresses As String, sSubject As String, sBody As String, sAttachmentFilename As String, bSynchronous As Boolean, ByRef sErr As String) As Boolean
    <OperationContract()> Function TestConnectionFromAppDB(Optional ByRef sErr As String = "") As Boolean
    <OperationContract()> Sub FillComboBoxFromDB(ByRef cbo As Object, ByVal sSQL As String, Optional sItemToSelect As String = "", Optional bForceSelection As Boolean = False, Optional iItemIDToSelect As Integer = -1, Optional bHasIdField As Boolean = True, Optional sFieldToSelect As String = "name", Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing, Optional bHasListIdField As Boolean = False)
End Interface

' For callbacks, just a reminder, when defining a method, use the Begin/End format for methods.  Begin is the 'start' of the call, and will
' have a parameter called Callback.  End will have the parameters used in the method definition.
' The Interface definition just needs to have the Begin/End methods, not the non-async versions.  Also, the OperationContracts going out on the
' interface are SubsTitled for methods that you call from XPressReports.  They return a value, and have no parameters.  For callbacks
' to the oclient, they will return void and may have parameters.
Public Interface IXPressReportsCallbacks
    ''' <summary>
    ''' Events on a WCF contract interface are not operations and never cross the wire. Only the
    ''' OperationContract subs below are callable from the service.
    ''' </summary>
    Event OnReportGenerated(ByVal rep As ReportInformation)
    Event OnReportChanged(ByVal rep As ReportInformation)
    Event OnXPRReportSectionChanged(ByVal rep As XPRReportSection)
    Event OnXPRFilterChanged(ByVal fil As XPRFilter)
    ''' <summary>
    ''' IsOneWay means the service does not wait for the client to process the call. For that
    ''' reason, one-way operations must be Subs with no ByRef parameters.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub XPRFilterChanged(ByVal fil As XPRFilter)
    <OperationContract(IsOneWay:=True)> Sub XPRReportSectionChanged(ByVal rep As XPRReportSection)
    <OperationContract(IsOneWay:=True)> Sub ReportChanged(ByVal rep As ReportInformation)
    <OperationContract(IsOneWay:=True)> Sub ReportGenerated(ByVal rep As ReportInformation)
End Interface

''' <summary>
''' This is the object that receives the service's callback calls on the client. Client code
''' subscribes to its events rather than to the channel.
''' </summary>
Public Class XPressReportsCallbackClient
    Implements IXPressReportsCallbacks

    Public Event OnReportGenerated(ByVal rep As ReportInformation) Implements IXPressReportsCallbacks.OnReportGenerated
    Public Event OnReportChanged(ByVal rep As ReportInformation) Implements IXPressReportsCallbacks.OnReportChanged
    Public Event OnXPRReportSectionChanged(ByVal rep As XPRReportSection) Implements IXPressReportsCallbacks.OnXPRReportSectionChanged
    Public Event OnXPRFilterChanged(ByVal fil As XPRFilter) Implements IXPressReportsCallbacks.OnXPRFilterChanged

    Public Sub XPRFilterChanged(fil As XPRFilter) Implements IXPressReportsCallbacks.XPRFilterChanged
    End Sub

    Public Sub XPRReportSectionChanged(rep As XPRReportSection) Implements IXPressReportsCallbacks.XPRReportSectionChanged
    End Sub

    ''' <summary>
    ''' Forwards the service's callback to OnReportChanged. Handlers therefore run synchronously on
    ''' whichever thread WCF used to deliver the callback, not necessarily a UI thread.
    ''' </summary>
    Public Sub ReportChanged(rep As ReportInformation) Implements IXPressReportsCallbacks.ReportChanged
        RaiseEvent OnReportChanged(rep)
    End Sub

    Public Sub ReportGenerated(rep As ReportInformation) Implements IXPressReportsCallbacks.ReportGenerated
    End Sub
End Class

''' <summary>
''' This IAsyncResult is backed by a ManualResetEvent, and Complete is the only member that signals
''' it. Waiters use AsyncWaitHandle, while pollers use IsCompleted.
''' </summary>
Public Class AsyncResult
    Implements IAsyncResult
    Implements IDisposable

    ' Private members
    Private m_manualResetEvent As Threading.ManualResetEvent
    Private m_state As Object
    Private m_callback As AsyncCallback
    Private _Exception As Exception

    Public Property Exception As Exception
        Get
            Return _Exception
        End Get
        Set(value As Exception)
            _Exception = value
        End Set
    End Property

    Public Sub New(cb As AsyncCallback, state As Object)
        m_callback = cb
        m_state = state 'the AsyncState
        ' The event starts unsignaled, so IsCompleted is False and any wait on AsyncWaitHandle
        ' blocks until Complete runs.
        m_manualResetEvent = New Threading.ManualResetEvent(False) 'creating this internally. is should get set

    End Sub
    ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
        Get
            ' WaitOne with a zero timeout polls without blocking. It must not be read after
            ' Dispose, which sets the event field to Nothing.
            Return m_manualResetEvent.WaitOne(0, False)
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle As Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
        Get
            Return AsyncWait
        End Get
    End Property

    ''' <summary>
    ''' This exposes the same ManualResetEvent as AsyncWaitHandle, but typed so that callers can use
    ''' ManualResetEvent members directly.
    ''' </summary>
    Public ReadOnly Property AsyncWait As Threading.ManualResetEvent
        Get
            Return m_manualResetEvent
        End Get
    End Property
    ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
        Get
            Return m_state
        End Get
    End Property
    ''' <summary>
    ''' This is always False, so consumers treat the operation as having finished on another thread
    ''' even if Complete ran before Begin returned.
    ''' </summary>
    ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The event is set before the callback runs. A callback that calls End, and thus waits on
    ''' AsyncWaitHandle, therefore does not block on itself. Calling Complete twice leaves the event
    ''' set and invokes the callback twice.
    ''' </summary>
    Public Sub Complete()
        m_manualResetEvent.Set()
        If m_callback IsNot Nothing Then
            m_callback(Me)
        End If
    End Sub
    ''' <summary>
    ''' After the first Dispose this flag is True, so a second call skips the handle cleanup and
    ''' does not touch the field already set to Nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' close wait handle (very important)
                m_manualResetEvent.Close()
                m_manualResetEvent.Dispose()
                ' clean up
                m_manualResetEvent = Nothing
                ' Clearing the state and callback drops this object's references to the caller's
                ' objects once it is disposed.
                m_state = Nothing
                m_callback = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' No finalizer is declared, so the wait handle is released only through an explicit Dispose.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

End Class

''' <summary>
''' This ties the GetDataTableBySQL contract to an AsyncResult. The same contract object that
''' carries sSQL in is filled with sErr and DTResult and read back by the End method.
''' </summary>
Public Class GetDataTableBySQLFromAppDBAsyncResult
    Inherits AsyncResult

    Public GetDataTableBySQLFromAppDBDataContract As GetDataTableBySQLFromAppDBDataContract

    Sub New(acb As AsyncCallback, rep As GetDataTableBySQLFromAppDBDataContract, state As Object)
        MyBase.New(acb, state)
        GetDataTableBySQLFromAppDBDataContract = rep
    End Sub
End Class

''' <summary>
''' Since Datatables cannot serialize with WCF (DOH!), we'll need to build our own class for sending the datatable back.
''' </summary>
<Runtime.Serialization.DataContract()>
Public Class GetDataTableBySQLFromAppDBDataContract
    ''' <summary>
    ''' Only sSQL is set by the constructor. The sErr and DTResult fields start as Nothing and exist
    ''' to hold the result.
    ''' </summary>
    <Runtime.Serialization.DataMember()> Public sSQL As String
    <Runtime.Serialization.DataMember()> Public sErr As String
    <Runtime.Serialization.DataMember()> Public DTResult As DataTable

    ''' <summary>
    ''' There is no parameterless constructor. DataContractSerializer does not need one because it
    ''' creates instances without calling any constructor.
    ''' </summary>
    Public Sub New(SQL As String)
        sSQL = SQL
    End Sub
End Class

''' <summary>
''' This is the payload of the GenerateReport Begin/End pair. Report, XPRReportValues and
''' GenerationMode mirror rep, rv and genMode. ReportData, Success and ErrorInfo mirror
''' baFileDataOut, the Boolean result and sErr.
''' </summary>
<Runtime.Serialization.DataContract()>
Public Class ReportDataContract
    <Runtime.Serialization.DataMember()> Public Success As Boolean
    <Runtime.Serialization.DataMember()> Public ErrorInfo As String
    <Runtime.Serialization.DataMember()> Public Report As ReportInformation
    <Runtime.Serialization.DataMember()> Public XPRReportValues As XPRReportValues
    <Runtime.Serialization.DataMember()> Public GenerationMode As GenerationModes
    <Runtime.Serialization.DataMember()> Public ReportData() As Byte

    ''' <summary>
    ''' The constructor sets nothing, so every field is assigned by the caller after construction.
    ''' </summary>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' Couples a ReportDataContract with the AsyncCallback and state of a BeginGenerateReportAsync
''' call.
''' </summary>
Public Class ReportGeneratedAsyncResult
    Inherits AsyncResult

    Public ReportContract As ReportDataContract

    Sub New(acb As AsyncCallback, rep As ReportDataContract, state As Object)
        ' The base constructor runs first, creating the unsignaled wait handle before the contract
        ' is attached.
        MyBase.New(acb, state)
        ReportContract = rep
    End Sub
End Class

''' <summary>
''' This is the payload of the preview Begin/End pair. It holds the report queries, the report data
''' text, the page size and page number, and the parallel name and value arrays, plus fields for the
''' result.
''' </summary>
<Runtime.Serialization.DataContract()>
Public Class ReportPreviewDataContract
    <Runtime.Serialization.DataMember()> Public Success As Boolean
    <Runtime.Serialization.DataMember()> Public ErrorInfo As String
    <Runtime.Serialization.DataMember()> Public lstReportQueries As List(Of String)
    <Runtime.Serialization.DataMember()> Public ReportmanReportData As String
    <Runtime.Serialization.DataMember()> Public Width As Integer
    <Runtime.Serialization.DataMember()> Public Height As Integer
    <Runtime.Serialization.DataMember()> Public Page As Integer
    ''' <summary>
    ''' The aoParamNames and aoParamValues arrays are parallel: the name at index i goes with the
    ''' value at the same index. Their elements are typed Object, so at serialization time each must
    ''' be a type the serializer knows.
    ''' </summary>
    <Runtime.Serialization.DataMember()> Public aoParamNames() As Object
    <Runtime.Serialization.DataMember()> Public aoParamValues() As Object
    <Runtime.Serialization.DataMember()> Public XPRReportValues As XPRReportValues
    <Runtime.Serialization.DataMember()> Public ReportImageData() As Byte
    <Runtime.Serialization.DataMember()> Public LimitOnPreviewPageOne As Integer
    <Runtime.Serialization.DataMember()> Public CommandTimeout As Integer

    ''' <summary>
    ''' Copies every input. Success, ErrorInfo and ReportImageData keep their defaults (False,
    ''' Nothing, Nothing) until the result is filled in.
    ''' </summary>
    Public Sub New(sQueries As List(Of String), sReportData As String, iWidth As Integer, iHeight As Integer, iPage As Integer, aoNames() As Object, aoValues() As Object, rv As XPRReportValues, iLimitOnP1Preview As Integer, iCommandTimeout As Integer)
        lstReportQueries = sQueries
        ReportmanReportData = sReportData
        XPRReportValues = rv
        Width = iWidth
        Height = iHeight
        Page = iPage
        aoParamNames = aoNames
        aoParamValues = aoValues
        LimitOnPreviewPageOne = iLimitOnP1Preview
        CommandTimeout = iCommandTimeout
    End Sub
End Class

''' <summary>
''' Couples a ReportPreviewDataContract with the AsyncCallback and state of a
''' BeginPreviewReportManAsync call.
''' </summary>
Public Class ReportPreviewGeneratedAsyncResult
    Inherits AsyncResult

    Public ReportPreviewContract As ReportPreviewDataContract

    Sub New(acb As AsyncCallback, rep As ReportPreviewDataContract, state As Object)
        MyBase.New(acb, state)
        ' Stores the caller's contract object itself rather than a copy, so result fields written
        ' through this result are visible to the holder of that contract.
        ReportPreviewContract = rep
    End Sub
End Class
