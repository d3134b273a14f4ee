' Declares the WCF service contract through which clients list, load, create, update and delete
' reports, report files, filters, sections and scheduled reports, and export report definitions as
' SQL. Every member carries OperationContract, so each one is exposed as a service operation. Most
' operations follow one pattern: a Boolean or object result, plus an sErr string that, where it is
' declared ByRef, lets the implementation pass error text back to the caller. Create calls hand
' the new row's id back through a ByRef parameter, and GetReportType answers with the ReportEngine
' values defined in modXPressReportsEnums.
Imports System.ServiceModel

''' <summary>
''' Because this contract inherits IcDb, a client of it also sees the operations that base contract
''' declares.
''' </summary>
<ServiceContract()> Public Interface IcDbReports
    Inherits Ralvaria.Utilities.IcDb

    '-------------------------------------------------------------------------------
    '************************************************************************
    'Reports
    '************************************************************************
    <OperationContract()> Function GetReportsList(ByRef sErr As String) As List(Of Ralvaria.Forms.ItemWithID)
    <OperationContract()> Function DeleteFile(ByVal iID As Integer, Optional ByRef sErr As String = "") As Boolean
    <OperationContract()> Function DeleteFilter(ByVal iID As Integer, Optional ByRef sErr As String = "") As Boolean
    <OperationContract()> Function DeleteReport(ByVal iID As Integer, Optional ByRef sErr As String = "") As Boolean
    <OperationContract()> Function GetAllFilterInfo(ByRef sErr As String) As List(Of XPRFilter)
    <OperationContract()> Function VerifyReportmanFileDataExists(ByVal iId As Integer, Optional ByRef sErr As String = "") As Boolean
    <OperationContract()> Function LoadReportByName(ByVal sName As String, Optional ByRef sErr As String = "") As ReportInformation
    <OperationContract()> Function LoadReport(ByVal iID As Integer, Optional ByRef sErr As String = "") As ReportInformation
    <OperationContract()> Function LoadFile(ByVal iID As Integer, Optional ByRef sErr As String = "") As Hashtable
    <OperationContract()> Function LoadFilter(ByVal iID As Integer, Optional ByRef sErr As String = "") As XPRFilter
    ''' <summary>
    ''' iLastInsertedId is ByRef with a default of -1, so a caller can pass a variable to receive
    ''' the inserted row's id or leave the argument out entirely.
    ''' </summary>
    <OperationContract()> Function CreateFilter(ByVal fil As XPRFilter, ByRef sErr As String, Optional ByRef iLastInsertedId As Integer = -1) As Boolean
    ''' <summary>
    ''' Parameters with no ByVal or ByRef keyword are ByVal in VB, so here the caller learns only
    ''' success or failure from the Boolean result.
    ''' </summary>
    <OperationContract()> Function UpdateFilter(fil As XPRFilter, sErr As String) As Boolean
    <OperationContract()> Function GetListOfFiles(Optional sErr As String = "") As List(Of Ralvaria.Forms.ItemWithID)
    <OperationContract()> Function GetFileList(Optional sErr As String = "") As List(Of Ralvaria.Forms.ItemWithID)
    <OperationContract()> Function GetListOfFilters(Optional sErr As String = "") As List(Of Ralvaria.Forms.ItemWithID)
    ''' <summary>
    ''' Takes plain integer ids and returns full XPRFilter objects rather than id and name pairs.
    ''' </summary>
    <OperationContract()> Function GetListOfFiltersFromIDs(ByVal liwiReports As List(Of Integer), Optional sErr As String = "") As List(Of XPRFilter)
    <OperationContract()> Function GetFiltersList(Optional sErr As String = "") As List(Of Ralvaria.Forms.ItemWithID)

    ''' <summary>
    ''' The new section's id comes back through the ByRef iSectionID.
    ''' </summary>
    <OperationContract()> Function AddSection(ByVal sSectionName As String, iSortOrder As Integer, ByRef iSectionID As Integer, ByRef sErr As String) As Boolean
    <OperationContract()> Function UpdateSection(ByVal sSectionName As String, iSectionId As Integer, iSortOrder As Integer, ByRef sErr As String) As Boolean
    <OperationContract()> Function GetListOfSections(ByRef sErr As String) As List(Of Ralvaria.Forms.ItemWithID)
    <OperationContract()> Function DeleteSection(iID As Integer, Optional ByRef sErr As String = "") As Boolean
    <OperationContract()> Function LoadSection(iID As Integer, Optional ByRef sErr As String = "") As XPRReportSection
    <OperationContract()> Function GetVisibleSections(ByVal bVisible As Boolean, ByRef sErr As String) As List(Of XPRReportSection)
    <OperationContract()> Function GetVisibleReports(ByVal bIncludeFileData As Boolean, ByVal sReportIDs As String, ByRef sErr As String) As List(Of ReportInformation)
    ''' <summary>
    ''' Unlike DeleteSection, this takes the section id as a String.
    ''' </summary>
    <OperationContract()> Function RemoveSection(iSectionId As String, Optional ByRef serr As String = "") As Boolean
    <OperationContract()> Function UpdateAllSectionOrders(tvw As TreeNodeCollection, ByRef sErr As String) As Boolean
    ''' <summary>
    ''' Field names and their values arrive as two separate lists, and filters to attach arrive as
    ''' ItemWithID entries. iLastInsertedId has no default here, so every caller must supply a
    ''' variable. The result is typed Object rather than Boolean.
    ''' </summary>
    <OperationContract()> Function SaveNewOrClonedReport(ByVal lsFields As List(Of String), ByVal loData As List(Of Object), ByRef sErr As String, ByRef iLastInsertedId As Integer, ByVal liwiFilters As List(Of Ralvaria.Forms.ItemWithID)) As Object
    ''' <summary>
    ''' Same field and value lists as SaveNewOrClonedReport, but applied to the existing row iRowId.
    ''' </summary>
    <OperationContract()> Function UpdateReport(ByVal lsFields As List(Of String), ByVal loData As List(Of Object), ByVal iRowId As Integer, ByRef sErr As String, ByVal lwiFilters As List(Of Ralvaria.Forms.ItemWithID)) As Boolean
    <OperationContract()> Function SaveReportToSection(ByVal iReportID As Integer, ByVal iSectionId As Integer, Optional ByRef sErr As String = "") As Boolean
    <OperationContract()> Function SaveNewOrClonedFile(ByVal lsFields As List(Of String), ByVal loData As List(Of Object), ByRef sErr As String, Optional ByRef iLastInsertedId As Integer = -1) As Boolean
    <OperationContract()> Function GetScheduledReportsList(Optional sErr As String = "") As List(Of Ralvaria.Forms.ItemWithID)
    <OperationContract()> Function LoadScheduledReport(ByVal iID As Integer, Optional ByRef sErr As String = "") As ScheduledReport
    ''' <summary>
    ''' The created record's id comes back through the ByRef iReportID.
    ''' </summary>
    <OperationContract()> Function CreateScheduledReport(ByVal sr As ScheduledReport, ByRef sErr As String, ByRef iReportID As Integer) As Boolean
    <OperationContract()> Function DeleteScheduledReport(ByVal iID As Integer, Optional ByRef sErr As String = "") As Boolean
    ''' <summary>
    ''' The ordering arrives as an untyped Hashtable, so its key and value types are set by the
    ''' caller and the implementation, not enforced by the contract.
    ''' </summary>
    <OperationContract()> Function UpdateIndicies(htOrder As Hashtable, iReportId As Integer, Optional ByRef sErr As String = "") As Boolean
    <OperationContract()> Function UpdateScheduledReport(ByVal sr As ScheduledReport, ByRef sErr As String) As Boolean
    ''' <summary>
    ''' Has no sErr. The outcome is passed in through bSuccess and sErrorMsg instead of being
    ''' reported back.
    ''' </summary>
    <OperationContract()> Function UpdateScheduledReportErrorTimes(ByVal iScheduledReportID As Integer, ByVal bSuccess As Boolean, ByVal sErrorMsg As String) As Boolean
    ''' <summary>
    ''' Can answer ReportEngine.Unknown (-1) when no engine applies.
    ''' </summary>
    <OperationContract()> Function GetReportType(ByVal iId As Integer, Optional ByRef sErr As String = "") As modXPressReportsEnums.ReportEngine
    <OperationContract()> Function SQLExport(ByVal liReports As List(Of Integer), ByVal bIncludeFilters As Boolean, ByVal sSQLFilePath As String, ByVal sReportFilesSQLFilePath As String, ByRef sErr As String) As String
    ''' <summary>
    ''' sFullString is ByRef, so the text with the placeholder replaced is returned through it. The
    ''' Boolean says whether the replacement succeeded.
    ''' </summary>
    <OperationContract()> Function ReplaceFilterParamsWithDataFromQuery(ByRef sFullString As String, ByVal sPlaceholder As String, ByVal sQuery As String, ByVal sIdName As String, ByVal sValueName As String, ByVal sErr As String, ByVal sValues As String) As Boolean
End Interface
