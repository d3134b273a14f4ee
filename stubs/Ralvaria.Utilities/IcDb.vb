' Stand-in for the maker's Ralvaria.Utilities data library: IcDb, the WCF contract of the general
' database helper cDb. IcDbReports inherits it; under Mono a service contract may only inherit
' another service contract, so every member is an operation (overloads get their own Name).
' Only the members that XPressReports and its proxy implement are declared.
Namespace Ralvaria.Utilities

    <ServiceContract()>
    Public Interface IcDb
        <OperationContract()> Function ConnectionString() As String
        <OperationContract()> Function ConnectionType() As String
        <OperationContract()> Sub SetConnString(sConnString As String, sConnType As String)
        <OperationContract()> Sub AddNewDBParameter(ByRef cmd As DbCommand, sFieldName As String, oData As Object)
        <OperationContract()> Sub CloseCmdAndConn(ByRef cmd As DbCommand, ByRef conn As DbConnection)
        <OperationContract()> Function CreateOrLookupTableRercordFromIDAndName(sIDValue As String, sNameValue As String, sTablename As String, sfieldname As String, bPartialNameSearch As Boolean, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer
        <OperationContract()> Function DBTypeName(sDbType As String) As String
        <OperationContract()> Function DoRecordsExist(sSQL As String, Optional oParamaters As List(Of DbParameter) = Nothing, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean
        <OperationContract(Name:="ExecuteNonQuery")> Function ExecuteNonQuery(ByRef sSQL As String, Optional ByRef sErr As String = "", Optional connection As DbConnection = Nothing, Optional transaction As DbTransaction = Nothing) As Integer
        <OperationContract(Name:="ExecuteNonQueryWithParams")> Function ExecuteNonQuery(ByRef sSQL As String, lstParams As List(Of DbParameter), Optional ByRef sErr As String = "", Optional connection As DbConnection = Nothing, Optional transaction As DbTransaction = Nothing) As Integer
        <OperationContract()> Function ExecuteStoredProcedure(ByRef sProcedureName As String, ByRef lstParams As List(Of DbParameter), Optional ByRef sErr As String = "", Optional connection As DbConnection = Nothing, Optional transaction As DbTransaction = Nothing) As Integer
        <OperationContract()> Function GetDataRowsBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataRowCollection
        <OperationContract(Name:="GetDataTableBySQL")> Function GetDataTableBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable
        <OperationContract(Name:="GetDataTableBySQLWithParams")> Function GetDataTableBySQL(sSQL As String, lstParams As List(Of DbParameter), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable
        <OperationContract()> Function GetExceptionText(e As Exception, Optional iDepth As Integer = 5) As String
        <OperationContract()> Function GetSQLForFullName() As String
        <OperationContract()> Function InsertRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iLastInsertedID As Integer = -1) As Boolean
        <OperationContract()> Function SQL_LAST_INSERTED_IDENTITY() As String
        <OperationContract()> Function TestConnection(Optional ByRef sErr As String = "") As Boolean
        <OperationContract()> Function UpdateRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, sConnString As String, Optional ByRef sWhere As String = "", Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True) As Integer
    End Interface

End Namespace
