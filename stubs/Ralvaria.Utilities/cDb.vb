' Stand-in for the maker's Ralvaria.Utilities data library: cDb, a general database helper over
' ADO.NET. The provider comes from DbProviderFactories by the connection type, which is an
' invariant name ("System.Data.SQLite", "System.Data.SqlClient", "MySql.Data.MySqlClient").
' Calls given a connection (and transaction) use them and leave them open; otherwise cDb opens
' its own connection and closes it again. Failures set sErr: tables come back as Nothing and
' ExecuteNonQuery as -1.

Namespace Ralvaria.Utilities

    ''' <summary>An index to create: its name, the table and the column.</summary>
    Public Class DBIndexInfo
        Public Property Name As String
        Public Property Table As String
        Public Property Column As String

        Public Sub New(sName As String, sTable As String, sColumn As String)
            Name = sName
            Table = sTable
            Column = sColumn
        End Sub
    End Class

    Public Class cDb
        Implements IcDb

        Protected m_sConnString As String = ""
        Protected m_sConnType As String = ""
        Private m_Factory As DbProviderFactory = Nothing

        Public Sub New(sConnString As String, sConnType As String)
            SetConnString(sConnString, sConnType)
        End Sub

        Public Function ConnectionString() As String Implements IcDb.ConnectionString
            Return m_sConnString
        End Function

        Public Function ConnectionType() As String Implements IcDb.ConnectionType
            Return m_sConnType
        End Function

        Public Sub SetConnString(sConnString As String, sConnType As String) Implements IcDb.SetConnString
            m_sConnString = If(sConnString, "")
            m_sConnType = If(sConnType, "")
            m_Factory = Nothing
        End Sub

        '------------------------------------------------------------------------------
        ' Connections, commands, parameters
        '------------------------------------------------------------------------------
        Protected Function ProviderFactory() As DbProviderFactory
            If m_Factory Is Nothing Then m_Factory = DbProviderFactories.GetFactory(m_sConnType)
            Return m_Factory
        End Function

        ''' <summary>A new, closed connection to this object's database; Nothing on failure.</summary>
        Public Function CreateDbConnection(Optional ByRef sErr As String = "") As DbConnection
            Return CreateDbConnection(m_sConnString, m_sConnType, sErr)
        End Function

        ''' <summary>A new, closed connection for the given string and connection type; Nothing on failure.</summary>
        Public Function CreateDbConnection(sConnString As String, sConnType As String, Optional ByRef sErr As String = "") As DbConnection
            Try
                Dim factory As DbProviderFactory
                If sConnType = m_sConnType Then factory = ProviderFactory() Else factory = DbProviderFactories.GetFactory(sConnType)
                Dim conn As DbConnection = factory.CreateConnection()
                conn.ConnectionString = sConnString
                Return conn
            Catch ex As Exception
                sErr = ex.Message
                Return Nothing
            End Try
        End Function

        Public Function NewDbParameter(sName As String, eType As DbType, oValue As Object) As DbParameter
            Dim p As DbParameter = ProviderFactory().CreateParameter()
            p.ParameterName = sName
            p.DbType = eType
            p.Value = If(oValue, DBNull.Value)
            Return p
        End Function

        ''' <summary>A command on conn (in trans when given), its SQL adapted to the connection's dialect.</summary>
        Public Function NewDbCommand(sSQL As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As DbCommand
            Dim cmd As DbCommand = conn.CreateCommand()
            cmd.CommandText = ReplaceSQLServerSpecificConstructs(sSQL, DialectOf(conn))
            If trans IsNot Nothing Then cmd.Transaction = trans
            Return cmd
        End Function

        Public Function NewDbDataAdapter(sSQL As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As DbDataAdapter
            Dim da As DbDataAdapter = FactoryFor(conn).CreateDataAdapter()
            da.SelectCommand = NewDbCommand(sSQL, conn, trans)
            Return da
        End Function

        Public Sub AddNewDBParameter(ByRef cmd As DbCommand, sFieldName As String, oData As Object) Implements IcDb.AddNewDBParameter
            Dim p As DbParameter = cmd.CreateParameter()
            p.ParameterName = If(sFieldName.StartsWith("@"), sFieldName, "@" & sFieldName)
            p.Value = If(oData, DBNull.Value)
            cmd.Parameters.Add(p)
        End Sub

        Public Sub CloseCmdAndConn(ByRef cmd As DbCommand, ByRef conn As DbConnection) Implements IcDb.CloseCmdAndConn
            If cmd IsNot Nothing Then
                cmd.Dispose()
                cmd = Nothing
            End If
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Sub

        Public Function TestConnection(Optional ByRef sErr As String = "") As Boolean Implements IcDb.TestConnection
            If String.IsNullOrEmpty(m_sConnString) Then
                sErr = "No connection string set"
                Return False
            End If
            Try
                Using conn As DbConnection = CreateDbConnection(sErr)
                    If conn Is Nothing Then Return False
                    conn.Open()
                    conn.Close()
                End Using
                Return True
            Catch ex As Exception
                sErr = ex.Message
                Return False
            End Try
        End Function

        '------------------------------------------------------------------------------
        ' Queries
        '------------------------------------------------------------------------------
        Public Function GetDataTableBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable Implements IcDb.GetDataTableBySQL
            Return GetDataTableBySQL(sSQL, Nothing, conn, trans, sErr)
        End Function

        Public Function GetDataTableBySQL(sSQL As String, lstParams As List(Of DbParameter), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable Implements IcDb.GetDataTableBySQL
            Dim bOwnConn As Boolean = conn Is Nothing
            Try
                conn = OpenConnection(conn)
                Using da As DbDataAdapter = NewDbDataAdapter(sSQL, conn, trans)
                    AddParameters(da.SelectCommand, lstParams)
                    Dim dt As New DataTable("Table") ' a named table, as WCF needs to send it
                    da.Fill(dt)
                    da.SelectCommand.Dispose()
                    Return dt
                End Using
            Catch ex As Exception
                sErr = ex.Message
                Return Nothing
            Finally
                If bOwnConn Then CloseConnection(conn)
            End Try
        End Function

        Public Function GetDataRowsBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataRowCollection Implements IcDb.GetDataRowsBySQL
            Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, conn, trans, sErr)
            If dt Is Nothing Then Return Nothing
            Return dt.Rows
        End Function

        Public Function DoRecordsExist(sSQL As String, Optional oParamaters As List(Of DbParameter) = Nothing, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean Implements IcDb.DoRecordsExist
            Dim dt As DataTable = GetDataTableBySQL(sSQL, oParamaters, conn, trans, sErr)
            Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
        End Function

        Public Function ExecuteNonQuery(ByRef sSQL As String, Optional ByRef sErr As String = "", Optional connection As DbConnection = Nothing, Optional transaction As DbTransaction = Nothing) As Integer Implements IcDb.ExecuteNonQuery
            Return ExecuteNonQuery(sSQL, Nothing, sErr, connection, transaction)
        End Function

        ''' <summary>Rows affected (0 for statements that change none), or -1 on failure.</summary>
        Public Function ExecuteNonQuery(ByRef sSQL As String, lstParams As List(Of DbParameter), Optional ByRef sErr As String = "", Optional connection As DbConnection = Nothing, Optional transaction As DbTransaction = Nothing) As Integer Implements IcDb.ExecuteNonQuery
            Return RunNonQuery(sSQL, lstParams, CommandType.Text, sErr, connection, transaction)
        End Function

        Public Function ExecuteStoredProcedure(ByRef sProcedureName As String, ByRef lstParams As List(Of DbParameter), Optional ByRef sErr As String = "", Optional connection As DbConnection = Nothing, Optional transaction As DbTransaction = Nothing) As Integer Implements IcDb.ExecuteStoredProcedure
            Return RunNonQuery(sProcedureName, lstParams, CommandType.StoredProcedure, sErr, connection, transaction)
        End Function

        ''' <summary>The first column of the first row, Nothing when no row comes back or on failure.
        ''' sConnString "" means this object's own connection string.</summary>
        Public Function ExecuteScalarQuery(sSQL As String, sConnString As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Object
            Return ExecuteScalarQuery(sSQL, Nothing, sConnString, conn, trans, sErr)
        End Function

        Public Function ExecuteScalarQuery(sSQL As String, lstParams As List(Of DbParameter), sConnString As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Object
            Dim bOwnConn As Boolean = conn Is Nothing
            Try
                If bOwnConn AndAlso Not String.IsNullOrEmpty(sConnString) AndAlso sConnString <> m_sConnString Then
                    conn = CreateDbConnection(sConnString, m_sConnType, sErr)
                End If
                conn = OpenConnection(conn)
                Using cmd As DbCommand = NewDbCommand(sSQL, conn, trans)
                    AddParameters(cmd, lstParams)
                    Return cmd.ExecuteScalar()
                End Using
            Catch ex As Exception
                sErr = ex.Message
                Return Nothing
            Finally
                If bOwnConn Then CloseConnection(conn)
            End Try
        End Function

        '------------------------------------------------------------------------------
        ' Records
        '------------------------------------------------------------------------------
        ''' <summary>
        ''' Inserts one row (parameterised; Nothing becomes NULL) and gives the new row's id through
        ''' iLastInsertedID, read on the same connection. Without a connection cDb opens its own: it
        ''' closes it when bCloseConn, otherwise hands it back open through conn.
        ''' </summary>
        Public Function InsertRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iLastInsertedID As Integer = -1) As Boolean Implements IcDb.InsertRecord
            Dim bOwnConn As Boolean = conn Is Nothing
            Dim bRet As Boolean = False
            Try
                conn = OpenConnection(conn)
                Dim sDialect As String = DialectOf(conn)
                Dim lsNames As New List(Of String)
                Dim lsParams As New List(Of String)
                For i As Integer = 0 To lsFields.Count - 1
                    lsNames.Add(QuoteName(lsFields(i), sDialect))
                    lsParams.Add("@p" & i)
                Next
                Dim sSQL As String = "INSERT INTO " & sTable & " (" & String.Join(", ", lsNames) & ") VALUES (" & String.Join(", ", lsParams) & ")"
                Using cmd As DbCommand = NewDbCommand(sSQL, conn, trans)
                    AddValues(cmd, loData)
                    iRowsAffected = cmd.ExecuteNonQuery()
                End Using
                Using cmd As DbCommand = NewDbCommand(LastIdentitySQL(sDialect), conn, trans)
                    Dim oID As Object = cmd.ExecuteScalar()
                    If oID IsNot Nothing AndAlso Not IsDBNull(oID) Then iLastInsertedID = CInt(oID)
                End Using
                bRet = iRowsAffected > 0
            Catch ex As Exception
                sErr = ex.Message
                bRet = False
            Finally
                If bOwnConn AndAlso (bCloseConn OrElse Not bRet) Then
                    CloseConnection(conn)
                    conn = Nothing
                End If
            End Try
            Return bRet
        End Function

        ''' <summary>
        ''' Updates the rows sWhere selects (given with or without a leading space, "WHERE" included)
        ''' with the fields' values (parameterised; Nothing becomes NULL). Returns the rows affected,
        ''' -1 on failure. sConnString "" means this object's own; a given connection wins over it.
        ''' </summary>
        Public Function UpdateRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, sConnString As String, Optional ByRef sWhere As String = "", Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True) As Integer Implements IcDb.UpdateRecord
            Dim bOwnConn As Boolean = conn Is Nothing
            Dim iRet As Integer = -1
            Try
                If bOwnConn AndAlso Not String.IsNullOrEmpty(sConnString) AndAlso sConnString <> m_sConnString Then
                    conn = CreateDbConnection(sConnString, m_sConnType, sErr)
                End If
                conn = OpenConnection(conn)
                Dim sDialect As String = DialectOf(conn)
                Dim lsSets As New List(Of String)
                For i As Integer = 0 To lsFields.Count - 1
                    lsSets.Add(QuoteName(lsFields(i), sDialect) & " = @p" & i)
                Next
                Dim sSQL As String = "UPDATE " & sTable & " SET " & String.Join(", ", lsSets) & " " & If(sWhere, "").Trim()
                Using cmd As DbCommand = NewDbCommand(sSQL, conn, trans)
                    AddValues(cmd, loData)
                    iRet = Math.Max(0, cmd.ExecuteNonQuery())
                End Using
                iRowsAffected = iRet
            Catch ex As Exception
                sErr = ex.Message
                iRet = -1
            Finally
                If bOwnConn AndAlso (bCloseConn OrElse iRet < 0) Then
                    CloseConnection(conn)
                    conn = Nothing
                End If
            End Try
            Return iRet
        End Function

        ''' <summary>
        ''' The id of the row of sTablename whose id is sIDValue; failing that, of the row whose
        ''' sfieldname equals sNameValue (contains it, when bPartialNameSearch); failing that, of a
        ''' new row inserted with sfieldname = sNameValue. -1 when there is nothing to go on or on failure.
        ''' </summary>
        Public Function CreateOrLookupTableRercordFromIDAndName(sIDValue As String, sNameValue As String, sTablename As String, sfieldname As String, bPartialNameSearch As Boolean, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer Implements IcDb.CreateOrLookupTableRercordFromIDAndName
            Dim iID As Integer
            Dim oFound As Object
            If Integer.TryParse(If(sIDValue, "").Trim(), iID) AndAlso iID > 0 Then
                oFound = ExecuteScalarQuery("SELECT id FROM " & sTablename & " WHERE id = " & iID, "", conn, trans, sErr)
                If oFound IsNot Nothing AndAlso Not IsDBNull(oFound) Then Return CInt(oFound)
            End If
            If String.IsNullOrWhiteSpace(sNameValue) Then Return -1

            Dim sDialect As String = DialectOf(conn)
            Dim lstParams As New List(Of DbParameter)
            Dim sSQL As String = "SELECT id FROM " & sTablename & " WHERE " & QuoteName(sfieldname, sDialect)
            If bPartialNameSearch Then
                sSQL &= " LIKE @name"
                lstParams.Add(NewDbParameter("@name", DbType.String, "%" & sNameValue & "%"))
            Else
                sSQL &= " = @name"
                lstParams.Add(NewDbParameter("@name", DbType.String, sNameValue))
            End If
            oFound = ExecuteScalarQuery(sSQL, lstParams, "", conn, trans, sErr)
            If oFound IsNot Nothing AndAlso Not IsDBNull(oFound) Then Return CInt(oFound)

            Dim iNewID As Integer = -1
            Dim lsFields As New List(Of String) From {sfieldname}
            Dim loData As New List(Of Object) From {sNameValue}
            If InsertRecord(lsFields, loData, sTablename, , conn, trans, sErr, True, iNewID) Then Return iNewID
            Return -1
        End Function

        '------------------------------------------------------------------------------
        ' Tables and indexes
        '------------------------------------------------------------------------------
        ''' <summary>
        ''' Creates sTable from sCreateStatement (the column list in parentheses, as in the create
        ''' statements the callers keep) when it is missing. When it exists, adds the columns of the
        ''' statement that it lacks, which is what a newer table version brings.
        ''' </summary>
        Public Function CreateTableIfNecessary(sTable As String, sCreateStatement As String, iVersion As Integer, Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
            Dim bOwnConn As Boolean = conn Is Nothing
            Dim bRet As Boolean = True
            Try
                conn = OpenConnection(conn)
                Dim sDialect As String = DialectOf(conn)
                Dim lsColumns As List(Of String) = SplitColumnDefinitions(sCreateStatement)
                Dim sIgnore As String = ""
                Dim dtExisting As DataTable = GetDataTableBySQL("SELECT * FROM " & sTable & " WHERE 1 = 0", conn, trans, sIgnore)
                If dtExisting Is Nothing Then
                    Dim lsDefs As New List(Of String)
                    For Each sCol As String In lsColumns
                        lsDefs.Add(TranslateColumnDefinition(sCol, sDialect))
                    Next
                    bRet = ExecuteNonQuery("CREATE TABLE " & sTable & " (" & String.Join(", ", lsDefs) & ")", sErr, conn, trans) >= 0
                Else
                    For Each sCol As String In lsColumns
                        Dim sName As String = sCol.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)(0)
                        If dtExisting.Columns.Contains(sName) OrElse sCol.ToUpper().Contains("PRIMARY KEY") Then Continue For
                        Dim sAdd As String = If(IsSqlServer(sDialect), " ADD ", " ADD COLUMN ")
                        If ExecuteNonQuery("ALTER TABLE " & sTable & sAdd & TranslateColumnDefinition(sCol, sDialect), sErr, conn, trans) < 0 Then bRet = False
                    Next
                End If
            Catch ex As Exception
                sErr = ex.Message
                bRet = False
            Finally
                If bOwnConn Then CloseConnection(conn)
            End Try
            Return bRet
        End Function

        Public Function RunCreateIndex(index As DBIndexInfo, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean
            Dim sDialect As String = DialectOf(conn)
            Dim sCreate As String = "CREATE INDEX " & index.Name & " ON " & index.Table & " (" & index.Column & ")"
            If IsSqlServer(sDialect) Then
                Return ExecuteNonQuery("IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = '" & index.Name & "') " & sCreate, sErr, conn, trans) >= 0
            ElseIf IsMySql(sDialect) Then
                Dim oCount As Object = ExecuteScalarQuery("SELECT COUNT(*) FROM information_schema.statistics WHERE table_schema = DATABASE() AND table_name = '" &
                                                          index.Table & "' AND index_name = '" & index.Name & "'", "", conn, trans, sErr)
                If oCount Is Nothing Then Return False
                If CInt(oCount) > 0 Then Return True
                Return ExecuteNonQuery(sCreate, sErr, conn, trans) >= 0
            Else
                Return ExecuteNonQuery("CREATE INDEX IF NOT EXISTS " & index.Name & " ON " & index.Table & " (" & index.Column & ")", sErr, conn, trans) >= 0
            End If
        End Function

        '------------------------------------------------------------------------------
        ' SQL dialect answers, by connection type
        '------------------------------------------------------------------------------
        ''' <summary>The statement that reads the id of the last row inserted on the connection.</summary>
        Public Function SQL_LAST_INSERTED_IDENTITY() As String Implements IcDb.SQL_LAST_INSERTED_IDENTITY
            Return LastIdentitySQL(m_sConnType)
        End Function

        ''' <summary>The expression of a person's full name from first_name and last_name.</summary>
        Public Function GetSQLForFullName() As String Implements IcDb.GetSQLForFullName
            If IsSqlServer(m_sConnType) Then Return "(ISNULL(first_name, '') + ' ' + ISNULL(last_name, ''))"
            If IsMySql(m_sConnType) Then Return "CONCAT(IFNULL(first_name, ''), ' ', IFNULL(last_name, ''))"
            Return "(IFNULL(first_name, '') || ' ' || IFNULL(last_name, ''))"
        End Function

        ''' <summary>The column type of this database for a type as the create statements write it (SQLite style).</summary>
        Public Function DBTypeName(sDbType As String) As String Implements IcDb.DBTypeName
            Return TypeNameFor(sDbType, m_sConnType)
        End Function

        Public Function GetExceptionText(e As Exception, Optional iDepth As Integer = 5) As String Implements IcDb.GetExceptionText
            Return modGeneral.GetExceptionText(e, iDepth)
        End Function

        '------------------------------------------------------------------------------
        ' Helpers
        '------------------------------------------------------------------------------
        Private Function RunNonQuery(sSQL As String, lstParams As List(Of DbParameter), eType As CommandType, ByRef sErr As String, conn As DbConnection, trans As DbTransaction) As Integer
            Dim bOwnConn As Boolean = conn Is Nothing
            Try
                conn = OpenConnection(conn)
                Using cmd As DbCommand = NewDbCommand(sSQL, conn, trans)
                    cmd.CommandType = eType
                    AddParameters(cmd, lstParams)
                    Dim iRows As Integer = Math.Max(0, cmd.ExecuteNonQuery())
                    If lstParams IsNot Nothing Then
                        For i As Integer = 0 To lstParams.Count - 1
                            If lstParams(i).Direction <> ParameterDirection.Input Then lstParams(i).Value = cmd.Parameters(i).Value
                        Next
                    End If
                    Return iRows
                End Using
            Catch ex As Exception
                sErr = ex.Message
                Return -1
            Finally
                If bOwnConn Then CloseConnection(conn)
            End Try
        End Function

        ''' <summary>The given connection, opened if closed, or a new open one of this object.</summary>
        Private Function OpenConnection(conn As DbConnection) As DbConnection
            If conn Is Nothing Then
                Dim sErr As String = ""
                conn = CreateDbConnection(sErr)
                If conn Is Nothing Then Throw New InvalidOperationException(sErr)
            End If
            If conn.State = ConnectionState.Closed Then conn.Open()
            Return conn
        End Function

        Private Shared Sub CloseConnection(conn As DbConnection)
            If conn Is Nothing Then Return
            If conn.State <> ConnectionState.Closed Then conn.Close()
            conn.Dispose()
        End Sub

        ''' <summary>Copies the parameters onto the command as its own provider's parameters.</summary>
        Private Shared Sub AddParameters(cmd As DbCommand, lstParams As List(Of DbParameter))
            If lstParams Is Nothing Then Return
            For Each pSrc As DbParameter In lstParams
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = pSrc.ParameterName
                p.DbType = pSrc.DbType
                p.Direction = pSrc.Direction
                p.Size = pSrc.Size
                p.Value = If(pSrc.Value, DBNull.Value)
                cmd.Parameters.Add(p)
            Next
        End Sub

        ''' <summary>Adds @p0, @p1... with the values in order.</summary>
        Private Shared Sub AddValues(cmd As DbCommand, loData As List(Of Object))
            For i As Integer = 0 To loData.Count - 1
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = "@p" & i
                p.Value = If(loData(i), DBNull.Value)
                cmd.Parameters.Add(p)
            Next
        End Sub

        Private Function FactoryFor(conn As DbConnection) As DbProviderFactory
            Dim factory As DbProviderFactory = Nothing
            Try
                factory = DbProviderFactories.GetFactory(conn)
            Catch ex As Exception
                factory = Nothing
            End Try
            If factory Is Nothing Then
                Dim sDialect As String = DialectOf(conn)
                If sDialect = m_sConnType Then factory = ProviderFactory() Else factory = DbProviderFactories.GetFactory(sDialect)
            End If
            Return factory
        End Function

        ''' <summary>The connection type (invariant name) that the connection's class belongs to.</summary>
        Protected Function DialectOf(conn As DbConnection) As String
            If conn Is Nothing Then Return m_sConnType
            Dim sType As String = conn.GetType().FullName.ToLower()
            If sType.Contains("sqlite") Then Return "System.Data.SQLite"
            If sType.Contains("mysql") Then Return "MySql.Data.MySqlClient"
            If sType = "system.data.sqlclient.sqlconnection" Then Return "System.Data.SqlClient"
            Return m_sConnType
        End Function

        Private Shared Function IsSqlServer(sConnType As String) As Boolean
            Return If(sConnType, "").ToLower().Contains("sqlclient")
        End Function

        Private Shared Function IsMySql(sConnType As String) As Boolean
            Return If(sConnType, "").ToLower().Contains("mysql")
        End Function

        Private Shared Function LastIdentitySQL(sConnType As String) As String
            If IsSqlServer(sConnType) Then Return "SELECT @@IDENTITY"
            If IsMySql(sConnType) Then Return "SELECT LAST_INSERT_ID()"
            Return "SELECT last_insert_rowid()"
        End Function

        Private Shared Function QuoteName(sName As String, sConnType As String) As String
            If IsSqlServer(sConnType) Then Return "[" & sName & "]"
            If IsMySql(sConnType) Then Return "`" & sName & "`"
            Return """" & sName & """"
        End Function

        Private Shared Function TypeNameFor(sDbType As String, sConnType As String) As String
            Dim sType As String = If(sDbType, "").Trim().ToUpper()
            Dim sSize As String = ""
            If sType.Contains("(") Then
                sSize = sType.Substring(sType.IndexOf("("))
                sType = sType.Substring(0, sType.IndexOf("(")).Trim()
            End If
            If IsSqlServer(sConnType) Then
                Select Case sType
                    Case "INTEGER" : Return "INT"
                    Case "BOOLEAN" : Return "BIT"
                    Case "TICKS", "DATETIME" : Return "DATETIME2"
                    Case "TEXT" : Return "NVARCHAR(MAX)"
                    Case "VARCHAR" : Return "NVARCHAR" & sSize
                    Case "REAL", "DOUBLE" : Return "FLOAT"
                    Case "BLOB" : Return "VARBINARY(MAX)"
                End Select
            ElseIf IsMySql(sConnType) Then
                Select Case sType
                    Case "BOOLEAN" : Return "TINYINT(1)"
                    Case "TICKS", "DATETIME" : Return "DATETIME(6)"
                    Case "TEXT" : Return "LONGTEXT"
                    Case "REAL" : Return "DOUBLE"
                    Case "BLOB" : Return "LONGBLOB"
                End Select
            End If
            Return sDbType.Trim()
        End Function

        ''' <summary>One column definition ("name TYPE rest") in this dialect's words.</summary>
        Private Shared Function TranslateColumnDefinition(sDefinition As String, sConnType As String) As String
            Dim sDef As String = sDefinition.Trim()
            If Not IsSqlServer(sConnType) AndAlso Not IsMySql(sConnType) Then Return sDef
            Dim m As Match = Regex.Match(sDef, "^(\S+)\s+([A-Za-z]+(\s*\([^)]*\))?)(.*)$")
            If Not m.Success Then Return sDef
            Dim sRest As String = m.Groups(4).Value
            If Regex.IsMatch(sRest, "PRIMARY\s+KEY", RegexOptions.IgnoreCase) Then
                If IsSqlServer(sConnType) Then Return m.Groups(1).Value & " INT IDENTITY(1,1) PRIMARY KEY"
                Return m.Groups(1).Value & " INTEGER PRIMARY KEY AUTO_INCREMENT"
            End If
            Return m.Groups(1).Value & " " & TypeNameFor(m.Groups(2).Value, sConnType) & sRest
        End Function

        ''' <summary>The column definitions of "(a INTEGER, b VARCHAR(255) ...)", split at the top-level commas.</summary>
        Private Shared Function SplitColumnDefinitions(sCreateStatement As String) As List(Of String)
            Dim s As String = sCreateStatement.Trim()
            If s.StartsWith("(") AndAlso s.EndsWith(")") Then s = s.Substring(1, s.Length - 2)
            Dim ls As New List(Of String)
            Dim iDepth As Integer = 0
            Dim sb As New StringBuilder
            For Each c As Char In s
                If c = "("c Then iDepth += 1
                If c = ")"c Then iDepth -= 1
                If c = ","c AndAlso iDepth = 0 Then
                    If sb.ToString().Trim() <> "" Then ls.Add(sb.ToString().Trim())
                    sb.Clear()
                Else
                    sb.Append(c)
                End If
            Next
            If sb.ToString().Trim() <> "" Then ls.Add(sb.ToString().Trim())
            Return ls
        End Function

    End Class

    Public Module modDbUtilities

        ''' <summary>
        ''' Rewrites the constructs one database has and another lacks into those of sConnType
        ''' (SQL Server when Nothing): NOW()/GETDATE() and ISNULL(a,b)/IFNULL(a,b). SQLite's current
        ''' time is UTC text in the form the provider stores dates in (yyyy-MM-dd HH:mm:ss.fff), as
        ''' UtcNowForDBInsert values are. Text inside quotes is left alone.
        ''' </summary>
        Public Function ReplaceSQLServerSpecificConstructs(sSQL As String, sConnType As String) As String
            If String.IsNullOrEmpty(sSQL) Then Return sSQL
            Dim sType As String = If(sConnType, "System.Data.SqlClient").ToLower()
            Dim sNow As String, sIfNull As String
            If sType.Contains("sqlite") Then
                sNow = "strftime('%Y-%m-%d %H:%M:%f', 'now')"
                sIfNull = "IFNULL("
            ElseIf sType.Contains("mysql") Then
                sNow = "NOW()"
                sIfNull = "IFNULL("
            ElseIf sType.Contains("sqlclient") Then
                sNow = "GETDATE()"
                sIfNull = "ISNULL("
            Else
                Return sSQL
            End If
            ' Quoted parts ('...' and "...") stay as they are; the rest is rewritten.
            Dim parts() As String = Regex.Split(sSQL, "('(?:[^']|'')*'|""(?:[^""]|"""")*"")")
            Dim sb As New StringBuilder
            For Each sPart As String In parts
                If sPart.StartsWith("'") OrElse sPart.StartsWith("""") Then
                    sb.Append(sPart)
                Else
                    sPart = Regex.Replace(sPart, "\b(NOW|GETDATE)\s*\(\s*\)", sNow.Replace("$", "$$"), RegexOptions.IgnoreCase)
                    sPart = Regex.Replace(sPart, "\b(ISNULL|IFNULL)\s*\(", sIfNull, RegexOptions.IgnoreCase)
                    sb.Append(sPart)
                End If
            Next
            Return sb.ToString()
        End Function

    End Module

End Namespace
