Imports System.Data.Common
Imports System.IO
Imports System.Windows.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Forms

Public Class cDbReports
    Inherits cDb
    Implements IcDbReports

    Private m_idbVersion As Integer = 0

    ''' <summary>
    ''' When True, CreateFilter, UpdateFilter, SaveReportFilters and UpdateAllSectionOrders also
    ''' write is_default and a version number, so the edited rows take part in the version
    ''' comparison that UpdateDefaultsReportTable performs; when False those two columns are left
    ''' out of the written fields.
    ''' </summary>
    Friend g_bAllowDefaultReportChanges As Boolean = False
    ''' <summary>
    ''' Hands the connection string and database type to cDb; the only extra state set here is the
    ''' default-changes flag, which no method of this class changes afterwards.
    ''' </summary>
    Sub New(sConn As String, sDatabaseType As String, bAllowDefaultReportChanges As Boolean)
        MyBase.New(sConn, sDatabaseType)
        g_bAllowDefaultReportChanges = bAllowDefaultReportChanges
    End Sub

    ''' <summary>
    ''' Holds the target number of the most recent CheckDBVersion call; because
    ''' MigrateDatabaseIfNeeded checks versions in ascending order, after a full run it holds the
    ''' last and highest target, 17.
    ''' </summary>
    Private iTempHighestVersion As Integer = 0
    ''' <summary>
    ''' Answers whether migration iVer still has to run: True only when the stored dbVersion is
    ''' positive and lower than iVer. Example: stored 4 and iVer 5 gives Not (4 &gt;= 5), which is
    ''' True; stored 5 gives False. A missing or zero version gives False for every step, which is
    ''' why MigrateDatabaseIfNeeded writes version 1 before the first check.
    ''' </summary>
    Private Function CheckDBVersion(iVer As Integer) As Boolean
        iTempHighestVersion = iVer
        ' The stored value comes back as an Object and is converted to Integer by implicit
        ' conversion, with 0 used when the setting is absent or NULL.
        Dim iVersion As Integer = GetXPRSetting("dbVersion", 0)
        If iVersion <= 0 Then Return False Else Return Not iVersion >= iVer
    End Function

    ''' <summary>
    ''' Writes the migration number into the dbVersion setting without a caller connection, so
    ''' SaveXPRSetting receives Nothing for both connection and transaction; the error text it
    ''' produces is dropped and only the success flag is returned.
    ''' </summary>
    Private Function SetDBVersion(iMigration As Integer) As Boolean
        Dim dbConn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Dim sErr As String = ""
        Return SaveXPRSetting("dbVersion", iMigration, sErr, dbConn, trans)
    End Function

    ''' <summary>
    ''' Upserts one named setting: it first updates the live row with that name and inserts a new
    ''' row only when the update reports zero or fewer affected rows. Example: the first save of
    ''' dbVersion updates nothing, so a row with created_at is inserted; later saves update that row
    ''' and return True. The caller's connection and transaction, when given, are used for both
    ''' statements, and the final argument passed to both helpers is whether no connection was
    ''' supplied.
    ''' </summary>
    Public Function SaveXPRSetting(sName As String, Value As Object, ByRef sErr As String, ByRef conn As DbConnection, ByRef trans As DbTransaction) As Boolean
        Dim lsFields As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        Dim bRet As Boolean = False

        lsFields.Add("name")
        loData.Add(sName)
        lsFields.Add("value")
        loData.Add(Value)

        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())
        ' Only updated_at is refreshed on the update path; created_at is appended to the field
        ' lists just before the insert, so an existing row keeps its original creation time.
        If UpdateRecord(lsFields, loData, "xpr_settings", m_sConnString, " WHERE name = '" & sName & "' AND deleted_at IS NULL", , conn, trans, sErr, conn Is Nothing) <= 0 Then
            lsFields.Add("created_at")
            loData.Add(UtcNowForDBInsert())
            bRet = InsertRecord(lsFields, loData, "xpr_settings", , conn, trans, sErr, conn Is Nothing)
        Else
            bRet = True
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Returns the value column of the first live row with this name, falling back to oDefault when
    ''' the query fails, finds no row, or the column is NULL, so callers never get DBNull back.
    ''' Migration code relies on the default 0 to detect a database whose version was never
    ''' recorded.
    ''' </summary>
    Public Function GetXPRSetting(sName As String, oDefault As Object) As Object
        Dim sSql As String = "SELECT value FROM xpr_settings WHERE name = '" & sName & "' AND deleted_at IS NULL"
        Dim dt As DataTable = GetDataTableBySQL(sSql, Nothing, Nothing, "")

        Dim result As Object = Nothing
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            result = dt.Rows(0)("value")
        End If
        If result Is Nothing OrElse result Is DBNull.Value Then
            result = oDefault
        End If
        Return result

    End Function

    ''' <summary>
    ''' Runs every statement currently held in the shared create-statement table inside one
    ''' transaction; the first statement reporting -1 rolls everything back, shows a message box and
    ''' returns False, so either all statements take effect or none do. An exception is logged with
    ''' whatever text the helpers left in sErr and also returns False.
    ''' </summary>
    Public Function AddReportTablesToDatabase(htCreation As Hashtable, Optional ByRef sErr As String = "") As Boolean
        Dim bRet As Boolean = False
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Try
            conn = CreateDbConnection()
            conn.Open()
            trans = conn.BeginTransaction()

            ' Hashtable keys come back in no defined order, so each statement here has to stand on
            ' its own and must not depend on another table having been created first.
            For Each sTable As String In g_htXPressReportsCreateStatements.Keys
                Dim sSQL As String = g_htXPressReportsCreateStatements(sTable)
                Dim iResult As Integer = ExecuteNonQuery(sSQL, sErr, conn, trans)
                If iResult = -1 Then
                    bRet = False
                    MsgBox("Failed to create database tables")
                    If trans IsNot Nothing Then
                        trans.Rollback()
                        trans.Dispose()
                    End If
                    If conn.State = ConnectionState.Open Then conn.Close()
                    conn.Dispose()
                    conn = Nothing
                    Return bRet
                End If
            Next

            ' The commit is reached only after every statement in the loop returned something
            ' other than -1.
            trans.Commit()
            trans.Dispose()
            conn.Dispose()
            bRet = True
        Catch ex As Exception
            bRet = False
            DatabaseLogger.AddToDatabaseLog("Error creating database tables: " & sErr, LOG_TYPE.DB_ERROR, LOG_SOURCE.DATABASE)
            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        Return bRet

    End Function

    ''' <summary>
    ''' Startup entry point that prepares the schema. It holds a lock on the shared create-statement
    ''' table for the whole run because it clears and refills that table, which other methods read.
    ''' The order matters: statements are rebuilt, xpr_settings is created, migrations run, and only
    ''' then is a transaction opened to create tables and indexes. Returns False only when an
    ''' exception occurs; helper failures that do not throw leave the result True.
    ''' </summary>
    Public Function CreateDatabaseTables(Optional ByRef sErr As String = "") As Boolean
        Dim bRet As Boolean = True

        SyncLock g_htXPressReportsCreateStatements
            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing
            Try
                ' Later code depends on this rebuild: CreateAndUpdateOrRemoveDefaultReports and
                ' RunMigration04 read these tables by key, so they need this method to have run
                ' first in the process.
                g_htXPressReportsCreateStatements.Clear()
                XPressReports.AddXPressReportsCreateTableStatements(g_htXPressReportsCreateStatements, g_htXPressReportsTableVersions)

                ' xpr_settings must exist before migrations, because every migration step reads or
                ' writes the dbVersion setting stored in it.
                CreateTableIfNecessary("xpr_settings", g_htXPressReportsCreateStatements("xpr_settings"), g_htXPressReportsTableVersions("xpr_settings"), sErr)

                ' Runs before the connection and transaction below exist; the migration helpers
                ' call the base class without a connection of their own, so their work is not part
                ' of that transaction.
                Dim bMigrateWithNewTables As Boolean = MigrateDatabaseIfNeeded()

                conn = CreateDbConnection()
                conn.Open()
                trans = conn.BeginTransaction()

                ' Tables are created only when MigrateDatabaseIfNeeded reported a change. Example:
                ' on a database with no recorded version, version 1 is written and counts as a
                ' change, so every table is passed to CreateTableIfNecessary; on a database
                ' already at 17 no step runs and this loop is skipped.
                If bMigrateWithNewTables Then
                    For Each sTable As String In g_htXPressReportsCreateStatements.Keys
                        CreateTableIfNecessary(sTable, g_htXPressReportsCreateStatements(sTable), g_htXPressReportsTableVersions(sTable), sErr, conn, trans)

                    Next
                End If

                ' The three name indexes are requested on every call, whether or not migrations
                ' ran, in the same transaction as any table creation.
                Dim lsIndexes() As DBIndexInfo = {
                    New DBIndexInfo("reports_name", "xpr_reports", "name"),
                    New DBIndexInfo("filters_name", "xpr_filters", "name"),
                    New DBIndexInfo("report_sections_name", "xpr_report_sections", "name")
                }
                For Each index As DBIndexInfo In lsIndexes
                    RunCreateIndex(index, conn, trans, sErr)
                Next

                If trans IsNot Nothing Then
                    trans.Commit()
                End If

                ' The Finally block checks the state before closing, so closing here does not lead
                ' to a second Close.
                conn.Close()
            Catch ex As Exception
                ' The exception is swallowed after rolling back; callers learn of it only through
                ' the False result, since sErr is not filled from the exception.
                If trans IsNot Nothing Then trans.Rollback()
                bRet = False
            Finally
                If trans IsNot Nothing Then
                    trans.Dispose()
                    trans = Nothing
                End If
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try
        End SyncLock
        Return bRet

    End Function

    ''' <summary>
    ''' Builds the column list used to read the same table from the in-memory defaults database and
    ''' from the local database. Because ids differ between the two, foreign keys are turned into
    ''' names through subselects, and rows are later matched by name, or by report and filter name
    ''' for link rows. With bIncludeAll the list ends with a star, so every column is read as well
    ''' and the key columns appear twice; the ignore list in UpdateDefaultsReportTable carries those
    ''' names with a trailing 1.
    ''' </summary>
    Private Function GetSelectsForDefaultMigration(sTable As String, bIncludeAll As Boolean) As String
        Dim sReturn As String

        ' The base list is kept as it is for xpr_filters and xpr_files, which are matched on their
        ' own name column.
        sReturn = "id, name, is_default, version "
        Dim sIncludeAll As String = ""
        If bIncludeAll Then sIncludeAll = ", * "

        Select Case sTable
            ' Reports also carry their section name and file name, so the target database can find
            ' its own ids for both; the raw id columns are read too, and the ignore list drops
            ' them.
            Case "xpr_reports"
                'Visible comes from the parent section
                sReturn &= ",visible,(select name from xpr_report_sections where xpr_report_sections.id = parent_section_id) as section_name "
                sReturn &= ",(select name from xpr_files where xpr_files.id = file_id) as file_name, file_id, parent_section_id "
            ' Link rows have no name column, so the base list is replaced rather than extended;
            ' the pair of filter name and report name is the match key.
            Case "xpr_reports_filters"
                sReturn = "id, is_default, version, (select name from xpr_filters where xpr_filters.id = filter_id) as filter_name "
                sReturn &= ",(select name from xpr_reports where xpr_reports.id = report_id) as report_name,filter_id, report_id "
            Case "xpr_filters"
                'No Changes
            Case "xpr_report_sections"
                ' Sections add visible, so a freshly inserted section copies the default
                ' visibility.
                sReturn = "id, name, is_default, version, visible "
            Case "xpr_files"
            Case Else
                'Pass
        End Select

        sReturn &= sIncludeAll

        Return sReturn
    End Function

    ''' <summary>
    ''' Reconciles one table of the local database with the defaults loaded in memory, in two
    ''' passes. The first pass writes each default row whose version is higher than that of the
    ''' matching local default row, inserting when there is no match. The second pass soft-deletes
    ''' local default rows that no longer appear in the defaults. Local rows with is_default equal
    ''' to 0 are never read, so user-made content is neither overwritten nor removed. Returns False
    ''' when either initial query fails or a write fails.
    ''' </summary>
    Private Function UpdateDefaultsReportTable(sTable As String, memConn As DbConnection, memConnTrans As DbTransaction, localConn As DbConnection, localConnTrans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        Dim dtDefaults As DataTable = GetDataTableBySQL("SELECT " & GetSelectsForDefaultMigration(sTable, True) & " FROM " & sTable, memConn, memConnTrans, sErr)
        If dtDefaults Is Nothing Then Return False
        ' An empty defaults table returns before the removal pass, so it leaves every local row in
        ' place instead of deleting all defaults.
        If dtDefaults.Rows.Count = 0 Then Return True
        'version, a unique identifier (name except reports), 

        Dim dtLocal As DataTable = GetDataTableBySQL("SELECT " & GetSelectsForDefaultMigration(sTable, False) & " FROM " & sTable &
            " WHERE deleted_at IS NULL and is_default <> 0", localConn, localConnTrans, sErr)
        ' The local read has no star, so dtLocal holds only the key, name and version columns
        ' needed for matching, limited to live rows flagged as default.
        If dtLocal Is Nothing Then Return False

        'First Update the values

        For Each drDefault As DataRow In dtDefaults.Rows
            ' A missing version becomes -1 and is skipped like any version of 0 or less; the
            ' message is left in sErr but the row does not make the method fail, and a later
            ' message overwrites it.
            Dim iDefaultVersion As Integer = NullToInteger(drDefault("version"), -1)
            If iDefaultVersion <= 0 Then
                sErr = "Default Row did not have a valid version in " & sTable & " id:" & NullToInteger(drDefault("id"), -1)
                Continue For
            End If

            ' -1 stands for no local match, which is below every accepted default version, so a
            ' missing row is always written. Example: default version 3 against local 2 updates
            ' the local row, while against local 3 or 5 it leaves it unchanged, so local content
            ' with an equal or higher version wins.
            Dim iLocalVersion As Integer = -1
            Dim drs As DataRow()
            ' Link rows are matched on both names, all other tables on name alone; when several
            ' local rows share the key, only the first found is compared and written.
            If sTable = "xpr_reports_filters" Then
                drs = dtLocal.Select("report_name='" & NullToString(drDefault("report_name"), "") & "' AND filter_name='" & NullToString(drDefault("filter_name"), "") & "'")
            Else
                drs = dtLocal.Select("name='" & NullToString(drDefault("name"), "") & "'")
            End If
            Dim iLocalID As Integer = -1
            If drs.Count > 0 Then
                iLocalVersion = NullToInteger(drs(0)("version"), -1)
                iLocalID = NullToInteger(drs(0)("id"), -1)
            End If

            'Now If the item exists, only update if the default version is higher
            If iLocalVersion < iDefaultVersion Then
                'Update the Row or Insert a New One
                ' Save If Needed
                Dim lsFields As List(Of String) = New List(Of String)
                Dim loData As List(Of Object) = New List(Of Object)
                ' The memory database's ids and raw foreign-id columns must not reach the local
                ' table; the foreign ids are recomputed below from names. The names ending in 1
                ' cover the second copy of the key columns added by the star in the select, so
                ' each column is written once, and limit_preview_page_one is never copied.
                Dim lsIgnoreFields() As String = {"id", "file_id", "parent_section_id", "report_id", "filter_id", "id1", "id1", "is_default1", "version1", "name1",
                                                  "parent_section_id1", "file_id1", "report_id1", "filter_id1", "visible1", "limit_preview_page_one"}
                For Each col As DataColumn In dtDefaults.Columns
                    Dim sField As String = col.ColumnName
                    Dim data As Object = DBNull.Value
                    Dim bIncludeColumn As Boolean = True
                    'Ensure the key fields;id, is_default, version, name;are not changed from the memory database
                    If lsIgnoreFields.Contains(sField) Then
                        bIncludeColumn = False
                    Else
                        Dim lsAdditionalParams As List(Of DbParameter) = New List(Of DbParameter)
                        data = drDefault(sField)

                        ' Each name column is renamed to its id column and its value replaced by
                        ' the id of the local row with that name, looked up inside the local
                        ' transaction. This only finds rows already written, which is why
                        ' CreateAndUpdateOrRemoveDefaultReports processes sections, files and
                        ' filters before reports, and reports before link rows.
                        If sField = "report_name" Then
                            sField = "report_id"
                            lsAdditionalParams.Add(NewDbParameter("name", DbType.String, data))
                            data = ExecuteScalarQuery("select id from xpr_reports where name=@name", lsAdditionalParams, "", localConn, localConnTrans, sErr)
                        ElseIf sField = "filter_name" Then
                            sField = "filter_id"
                            lsAdditionalParams.Add(NewDbParameter("name", DbType.String, data))
                            data = ExecuteScalarQuery("select id from xpr_filters where name=@name", lsAdditionalParams, "", localConn, localConnTrans, sErr)
                        ElseIf sField = "file_name" Then
                            sField = "file_id"
                            lsAdditionalParams.Add(NewDbParameter("name", DbType.String, data))
                            data = ExecuteScalarQuery("select id from xpr_files where name=@name", lsAdditionalParams, "", localConn, localConnTrans, sErr)
                        ElseIf sField = "section_name" Then
                            sField = "parent_section_id"
                            lsAdditionalParams.Add(NewDbParameter("name", DbType.String, data))
                            data = ExecuteScalarQuery("select id from xpr_report_sections where name=@name", lsAdditionalParams, "", localConn, localConnTrans, sErr)
                        End If
                    End If

                    If bIncludeColumn Then
                        ' On insert every kept column is written; on update visible is left out,
                        ' so a local choice to hide or show a default report or section survives a
                        ' newer default version.
                        If iLocalVersion = -1 Then
                            'INSERT ROW
                            lsFields.Add(sField)
                            loData.Add(data)
                        ElseIf sField <> "visible" Then
                            'Update
                            lsFields.Add(sField)
                            loData.Add(data)
                        End If
                    End If
                Next

                Dim iRowsAffected As Integer = 0
                Dim iLastInsertedID As Integer = -1
                ' Inserts when no local match existed; otherwise the matched local row is updated
                ' by its own id, so the local id and any rows pointing at it stay stable.
                If iLocalVersion = -1 Then
                    bRet = InsertRecord(lsFields, loData, sTable, iRowsAffected, localConn, localConnTrans, sErr, False, iLastInsertedID)
                ElseIf iLocalVersion < iDefaultVersion Then
                    Dim sWhere As String = " WHERE id=" & iLocalID
                    iRowsAffected = UpdateRecord(lsFields, loData, sTable, "", sWhere, iRowsAffected, localConn, localConnTrans, sErr, False)
                    ' Only a negative count is treated as failure; an update touching zero rows
                    ' still counts as success.
                    If iRowsAffected < 0 Then
                        bRet = False
                    End If
                End If

                ' The first failed write ends the first pass; because bRet is then False, the
                ' AndAlso in the removal pass skips every delete, so a failure also prevents
                ' removals.
                If Not bRet Then Exit For
            End If

        Next

        'next Remove if a local match is Removed
        For Each drLocalRow As DataRow In dtLocal.Rows
            ' Second pass: a local default row with no counterpart in the defaults, matched the
            ' same way as above, is treated as removed from the defaults.
            Dim bFound As Boolean = False
            Dim drs As DataRow()
            If sTable = "xpr_reports_filters" Then
                drs = dtDefaults.Select("report_name='" & NullToString(drLocalRow("report_name"), "") & "' AND filter_name='" & NullToString(drLocalRow("filter_name"), "") & "'")
            Else
                drs = dtDefaults.Select("name='" & NullToString(drLocalRow("name"), "") & "'")
            End If
            If Not drs Is Nothing AndAlso drs.Count > 0 Then bFound = True

            If Not bFound Then
                ' Soft delete by local id; a NULL id becomes -1 and matches no row.
                Dim sSQL As String = "UPDATE " & sTable & " SET deleted_at=NOW() WHERE id=" & NullToInteger(drLocalRow("id"), -1)
                ' A delete that changes no rows also makes the result False, and once the result
                ' is False no further delete statements run.
                bRet = bRet AndAlso ExecuteNonQuery(sSQL, sErr, localConn, localConnTrans) > 0
            End If
        Next

        Return bRet
    End Function

    ''' <summary>
    ''' This Function is responsible for migrating the default report database tables;
    ''' xpr_reports, xpr_filters, xpr_reports_filters, xpr_report_sections and xpr_files;
    ''' to contain the records specified in the 'sDefaultReportsFile' default reports file
    ''' 
    ''' This function also migrates the report files defined in 'sSQLDefaultReportsFilesFilename'
    ''' </summary>
    Public Function CreateAndUpdateOrRemoveDefaultReports(sDefaultReportsFile As String, sSQLDefaultReportsFilesFilename As String, ByRef sErr As String) As Boolean
        ' Preconditions: both paths empty means there is nothing to migrate and succeeds;
        ' otherwise both files must exist, and the create statements filled by
        ' CreateDatabaseTables must be present. All local changes share one transaction that is
        ' committed only when all five tables reconcile and rolled back otherwise, so a failure
        ' leaves the local tables as they were.
        Dim bRet As Boolean = True

        If String.IsNullOrEmpty(sDefaultReportsFile) AndAlso String.IsNullOrEmpty(sSQLDefaultReportsFilesFilename) Then
            sErr = ""
            Return True
        End If

        ' Example: an empty reports path with a files path fails here; a reports path with an
        ' empty files path passes this check but fails the File.Exists test below, since
        ' File.Exists returns False for an empty string.
        If String.IsNullOrEmpty(sDefaultReportsFile) Then
            sErr = "Default Reports file not specified"
            Return False
        End If


        If Not File.Exists(sDefaultReportsFile) Then
            sErr = "Default Reports file not found"
            Return False
        End If

        If Not File.Exists(sSQLDefaultReportsFilesFilename) Then
            sErr = "Reports Files for Setup not Found"
            Return False
        End If

        Dim memConn As DbConnection = Nothing
        Dim memConnTrans As DbTransaction = Nothing
        Dim localConn As DbConnection = Nothing
        Dim localConnTrans As DbTransaction = Nothing
        Try
            'Create and Load the Defaults Reports Database into Memory
            memConn = CreateDbConnection("Data Source=:memory:;", "System.Data.SQLite", sErr)
            memConn.Open()
            memConnTrans = memConn.BeginTransaction()
            localConn = CreateDbConnection(sErr)
            localConn.Open()
            localConnTrans = localConn.BeginTransaction()

            'Create the Tables
            ExecuteNonQuery("CREATE TABLE xpr_reports " & g_htXPressReportsCreateStatements("xpr_reports"), sErr, memConn, memConnTrans)
            ExecuteNonQuery("CREATE TABLE xpr_filters " & g_htXPressReportsCreateStatements("xpr_filters"), sErr, memConn, memConnTrans)
            ExecuteNonQuery("CREATE TABLE xpr_reports_filters " & g_htXPressReportsCreateStatements("xpr_reports_filters"), sErr, memConn, memConnTrans)
            ExecuteNonQuery("CREATE TABLE xpr_report_sections " & g_htXPressReportsCreateStatements("xpr_report_sections"), sErr, memConn, memConnTrans)
            ExecuteNonQuery("CREATE TABLE xpr_files " & g_htXPressReportsCreateStatements("xpr_files"), sErr, memConn, memConnTrans)

            ' memConnTrans is cleared after the commit, so the two scripts below run with a
            ' Nothing transaction on the memory connection.
            memConnTrans.Commit()
            memConnTrans.Dispose()
            memConnTrans = Nothing

            Dim sDefaultReportsContents As String = System.IO.File.ReadAllText(sDefaultReportsFile)
            ' A blank defaults file, or a blank files script below, returns True before anything
            ' is reconciled; the Finally block then disposes the still-open local transaction
            ' without committing it, so the local database is not changed.
            If String.IsNullOrWhiteSpace(sDefaultReportsContents) Then Return True

            Dim sSQLReportsFilesContents As String = System.IO.File.ReadAllText(sSQLDefaultReportsFilesFilename)
            If String.IsNullOrWhiteSpace(sSQLReportsFilesContents) Then Return True

            ' The files script runs before the reports script, since report rows in these scripts
            ' can look up file ids by name, as the scripts written by SQLExport do.
            Dim command As DbCommand = NewDbCommand(sSQLReportsFilesContents, memConn, memConnTrans)
            command.ExecuteNonQuery()

            command.CommandText = sDefaultReportsContents
            command.ExecuteNonQuery()

            'Call UpdateDefaultsReportTable for each table
            memConnTrans = memConn.BeginTransaction()
            ' The order is required: each table may reference rows of the tables before it by
            ' name, and UpdateDefaultsReportTable resolves those names to local ids written
            ' earlier in the same local transaction. Any False stops the chain.
            bRet = UpdateDefaultsReportTable("xpr_report_sections", memConn, memConnTrans, localConn, localConnTrans, sErr)
            If bRet Then bRet = UpdateDefaultsReportTable("xpr_files", memConn, memConnTrans, localConn, localConnTrans, sErr)
            If bRet Then bRet = UpdateDefaultsReportTable("xpr_filters", memConn, memConnTrans, localConn, localConnTrans, sErr)
            If bRet Then bRet = UpdateDefaultsReportTable("xpr_reports", memConn, memConnTrans, localConn, localConnTrans, sErr)
            If bRet Then bRet = UpdateDefaultsReportTable("xpr_reports_filters", memConn, memConnTrans, localConn, localConnTrans, sErr)
            If bRet Then
                If Not memConnTrans Is Nothing Then memConnTrans.Commit()
                If Not localConnTrans Is Nothing Then localConnTrans.Commit()
            Else
                If Not memConnTrans Is Nothing Then memConnTrans.Rollback()
                If Not localConnTrans Is Nothing Then localConnTrans.Rollback()
            End If

        Catch ex As Exception
            ' Any exception, including a missing create statement or a failed script, ends up here
            ' with its message in sErr; the Finally block disposes the transactions only when bRet
            ' is True, while both connections are closed and disposed in every case.
            bRet = False
            sErr = ex.Message
        Finally
            If bRet Then
                If Not memConnTrans Is Nothing Then
                    memConnTrans.Dispose()
                    memConnTrans = Nothing
                End If
                If Not localConnTrans Is Nothing Then
                    localConnTrans.Dispose()
                    localConnTrans = Nothing
                End If
            End If
            If Not memConn Is Nothing Then
                If memConn.State = ConnectionState.Open Then
                    memConn.Close()

                End If
                memConn.Dispose()
            End If
            If Not localConn Is Nothing Then
                If localConn.State = ConnectionState.Open Then
                    localConn.Close()

                End If
                localConn.Dispose()
            End If
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' A migration step with no data change of its own: it only raises dbVersion so that
    ''' MigrateDatabaseIfNeeded reports True and CreateDatabaseTables runs CreateTableIfNecessary
    ''' with the current table versions. Example: stored 9 and iMigration 10 writes 10 and returns
    ''' True; stored 10 returns False and writes nothing.
    ''' </summary>
    Private Function SetMigrationForTablesChange(iMigration As Integer) As Boolean
        If iMigration <= GetXPRSetting("dbVersion", 0) Then Return False
        SetDBVersion(iMigration)
        Return True
    End Function

    ''' <summary>
    ''' Applies numbered steps in ascending order, each guarded by CheckDBVersion and each recording
    ''' its own number, so a run that stops part-way resumes at the next unapplied step. The result
    ''' is True when the initial version write or any step reported a change, and once True it stays
    ''' True. A new step is added by appending another guarded block with the next number.
    ''' </summary>
    Private Function MigrateDatabaseIfNeeded() As Boolean
        'We need to run any database migrations
        Dim bMigrationResult As Boolean = False
        Dim bNeedsDBMigration As Boolean = False
        CreateTableIfNecessary("xpr_settings", g_htXPressReportsCreateStatements("xpr_settings"), g_htXPressReportsTableVersions("xpr_settings"))

        'Get the current Migration level and apply any migrations
        If GetXPRSetting("dbVersion", 0) < 1 Then
            SetDBVersion(1)
            bNeedsDBMigration = True
        End If

        If CheckDBVersion(2) Then
            bMigrationResult = SetMigrationForTablesChange(2)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        ' Step 3 clears the report table and, on SQLite, removes leftover backup tables.
        If CheckDBVersion(3) Then
            bMigrationResult = RunMigration03()
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        ' Step 4 makes sure the five report tables exist and marks their existing rows as default
        ' content at version 1.
        If CheckDBVersion(4) Then
            bMigrationResult = RunMigration04()
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(5) Then
            bMigrationResult = SetMigrationForTablesChange(5)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        ' Step 6 makes every report section visible.
        If CheckDBVersion(6) Then
            bMigrationResult = RunMigration06()
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(7) Then
            bMigrationResult = SetMigrationForTablesChange(7)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(8) Then
            bMigrationResult = SetMigrationForTablesChange(8)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(9) Then
            bMigrationResult = SetMigrationForTablesChange(9)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(10) Then
            bMigrationResult = SetMigrationForTablesChange(10)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(11) Then
            bMigrationResult = SetMigrationForTablesChange(11)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(12) Then
            bMigrationResult = SetMigrationForTablesChange(12)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(13) Then
            bMigrationResult = SetMigrationForTablesChange(13)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(14) Then
            bMigrationResult = SetMigrationForTablesChange(14)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(15) Then
            bMigrationResult = SetMigrationForTablesChange(15)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(16) Then
            bMigrationResult = SetMigrationForTablesChange(16)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If CheckDBVersion(17) Then
            bMigrationResult = SetMigrationForTablesChange(17)
            If Not bNeedsDBMigration Then bNeedsDBMigration = bMigrationResult
        End If

        If GetXPRSetting("dbVersion", 0) <= 0 Then 'Never Updated Version
            Dim x = iTempHighestVersion
        End If

        Return bNeedsDBMigration
    End Function

    ''' <summary>
    ''' Hard-deletes every row of xpr_reports, then, when the connection type is SQLite, drops each
    ''' table listed in sqlite_master whose name matches the xpr_reports_backup or xpr_reports_new
    ''' patterns. Version 3 is written whatever the outcome; the result is True when the delete
    ''' returned zero or more.
    ''' </summary>
    Private Function RunMigration03() As Boolean
        Dim bNeedsDBMigration As Boolean = False
        bNeedsDBMigration = ExecuteNonQuery("DELETE from xpr_reports") >= 0

        If ConnectionType() = "System.Data.SQLite" Then
            Dim drs As DataRowCollection = GetDataRowsBySQL("Select name from sqlite_master where type='table' and (name LIKE 'xpr_reports_backup%' OR name LIKE 'xpr_reports_new%') ")
            For Each dr As DataRow In drs
                ExecuteNonQuery("DROP TABLE " & dr("name"))
            Next
        End If

        SetDBVersion(3)
        Return bNeedsDBMigration
    End Function

    ''' <summary>
    ''' After this step, rows that existed before default tracking count as default content at
    ''' version 1, so UpdateDefaultsReportTable replaces them with any shipped default of version 2
    ''' or higher and removes those whose names are absent from the defaults. Only the xpr_files
    ''' update decides the result, and version 4 is written only when it succeeds.
    ''' </summary>
    Private Function RunMigration04() As Boolean
        'Set All the tables version to 1, with is default true
        Dim sErr As String = ""

        CreateTableIfNecessary("xpr_reports", g_htXPressReportsCreateStatements("xpr_reports"), g_htXPressReportsTableVersions("xpr_reports"), sErr)
        ExecuteNonQuery("update xpr_reports set version=1, is_default=1", sErr)
        CreateTableIfNecessary("xpr_filters", g_htXPressReportsCreateStatements("xpr_filters"), g_htXPressReportsTableVersions("xpr_filters"), sErr)
        ExecuteNonQuery("update xpr_filters set version=1, is_default=1", sErr)
        CreateTableIfNecessary("xpr_reports_filters", g_htXPressReportsCreateStatements("xpr_reports_filters"), g_htXPressReportsTableVersions("xpr_reports_filters"), sErr)
        ExecuteNonQuery("update xpr_reports_filters set version=1, is_default=1", sErr)
        CreateTableIfNecessary("xpr_report_sections", g_htXPressReportsCreateStatements("xpr_report_sections"), g_htXPressReportsTableVersions("xpr_report_sections"), sErr)
        ExecuteNonQuery("update xpr_report_sections set version=1, is_default=1", sErr)
        CreateTableIfNecessary("xpr_files", g_htXPressReportsCreateStatements("xpr_files"), g_htXPressReportsTableVersions("xpr_files"), sErr)
        Dim bNeedsDBMigration As Boolean = ExecuteNonQuery("update xpr_files set version=1, is_default=1", sErr) >= 0

        If bNeedsDBMigration Then SetDBVersion(4)

        Return bNeedsDBMigration
    End Function
    ''' <summary>
    ''' Sets visible on every section row, including soft-deleted ones, then records version 6; it
    ''' always reports a change.
    ''' </summary>
    Private Function RunMigration06() As Boolean
        'Set all the report sections visible
        Dim sErr As String = ""

        ExecuteNonQuery("update xpr_report_sections set visible=1", sErr)

        SetDBVersion(6)
        Return True
    End Function

    ''' <summary>
    ''' Returns name and id pairs of live filters sorted by name, with the id as text and -1
    ''' standing for a NULL id; a failed or empty query yields an empty list.
    ''' </summary>
    Public Function GetFiltersList(Optional sErr As String = "") As List(Of ItemWithID) Implements IcDbReports.GetFiltersList
        Dim lswResults As List(Of ItemWithID) = New List(Of ItemWithID)
        Dim sql As String = "SELECT name, id FROM xpr_filters WHERE deleted_at IS NULL ORDER by name ASC "
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                lswResults.Add(New ItemWithID(NullToString(dr("name"), ""), NullToInteger(dr("id"), -1).ToString))
            Next
        End If
        Return lswResults

    End Function
    ''' <summary>
    ''' Rejects a Nothing filter and a name already used by a live filter, then inserts every filter
    ''' field with fresh timestamps; the new id is passed back through iLastInsertedId. With default
    ''' changes allowed the row starts as default content at version 1.
    ''' </summary>
    Public Function CreateFilter(fil As XPRFilter, ByRef sErr As String, Optional ByRef iLastInsertedId As Integer = -1) As Boolean Implements IcDbReports.CreateFilter
        If fil Is Nothing Then
            sErr = "Filter not specified"
            Return False
        End If
        Dim sql As String = "SELECT id, version FROM xpr_filters WHERE name = @pname1 AND deleted_at IS NULL"
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("@pname1", DbType.String, fil.name))
        ' A failed query returns False with the helper's message in sErr; a duplicate name returns
        ' False with its own message.
        Dim dt As DataTable = GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)
        If dt Is Nothing Then
            Return False
        ElseIf dt.Rows.Count > 0 Then
            sErr = "Report name " & fil.name & " already exists."
            Return False
        End If

        Dim lsFields As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        If g_bAllowDefaultReportChanges Then
            lsFields.Add("version")
            loData.Add(1)     'This is the default version
            lsFields.Add("is_default")
            loData.Add(True)
        End If
        lsFields.Add("name")
        loData.Add(fil.name)
        lsFields.Add("replace_name")
        loData.Add(fil.replace_name)
        lsFields.Add("description")
        loData.Add(fil.description)
        lsFields.Add("uses_query")
        loData.Add(fil.uses_query)
        lsFields.Add("load_data")
        loData.Add(fil.load_data)

        lsFields.Add("query")
        loData.Add(fil.query)
        lsFields.Add("id_name")
        loData.Add(fil.id_name)
        lsFields.Add("value_name")
        loData.Add(fil.value_name)

        lsFields.Add("contains_all_filter")
        loData.Add(fil.contains_all_filter)
        lsFields.Add("single_selection")
        loData.Add(fil.single_selection)
        lsFields.Add("default_value")
        loData.Add(fil.default_value)

        lsFields.Add("data_type")
        loData.Add(fil.data_type)

        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())

        lsFields.Add("created_at")
        loData.Add(UtcNowForDBInsert())

        Return InsertRecord(lsFields, loData, "xpr_filters", , , , sErr, True,
                            iLastInsertedId)
    End Function

    ''' <summary>
    ''' Same name check as CreateFilter but excluding this filter's own id, so saving without
    ''' renaming is allowed. With default changes allowed, the version written is the caller's
    ''' fil.version plus 1, so the object must carry the stored version. Example: a filter loaded at
    ''' version 2 is saved as version 3. Returns True only when at least one row was updated.
    ''' </summary>
    Public Function UpdateFilter(fil As XPRFilter, sErr As String) As Boolean Implements IcDbReports.UpdateFilter
        If fil Is Nothing Then
            sErr = "Filter not specified"
            Return False
        End If
        If fil.id <= 0 Then
            sErr = "Filter ID not specified"
            Return False
        End If

        'Check to see if name exists with another report
        Dim sql As String = "SELECT id FROM xpr_filters WHERE name = @pname1 AND deleted_at IS NULL and ID <> " & fil.id
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("@pname1", DbType.String, fil.name))
        Dim dt As DataTable = GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)
        If dt Is Nothing Then
            Return False
        ElseIf dt.Rows.Count > 0 Then
            sErr = "Report name " & fil.name & " already exists."
            Return False
        End If

        Dim lsFields As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        If g_bAllowDefaultReportChanges Then
            lsFields.Add("version")
            loData.Add(fil.version + 1)     'This is the default version
            lsFields.Add("is_default")
            loData.Add(True)
        End If
        lsFields.Add("name")
        loData.Add(fil.name)
        lsFields.Add("replace_name")
        loData.Add(fil.replace_name)
        lsFields.Add("description")
        loData.Add(fil.description)
        lsFields.Add("uses_query")
        loData.Add(fil.uses_query)
        lsFields.Add("load_data")
        loData.Add(fil.load_data)

        lsFields.Add("query")
        loData.Add(fil.query)
        lsFields.Add("id_name")
        loData.Add(fil.id_name)
        lsFields.Add("value_name")
        loData.Add(fil.value_name)

        lsFields.Add("contains_all_filter")
        loData.Add(fil.contains_all_filter)
        lsFields.Add("single_selection")
        loData.Add(fil.single_selection)
        lsFields.Add("default_value")
        loData.Add(fil.default_value)

        lsFields.Add("data_type")
        loData.Add(fil.data_type)

        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())

        Return UpdateRecord(lsFields, loData, "xpr_filters", m_sConnString, " WHERE id=" & fil.id, , , , sErr, True) > 0
    End Function

    ''' <summary>
    ''' Returns Nothing unless exactly one live row has this id.
    ''' </summary>
    Public Function LoadFilter(iID As Integer, Optional ByRef sErr As String = "") As XPRFilter Implements IcDbReports.LoadFilter
        Dim sql As String = "SELECT * FROM xpr_filters WHERE id = @id AND deleted_at IS NULL"
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("@id", DbType.Int32, iID))

        Dim dt As DataTable = GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count = 1 Then
            Return New XPRFilter(dt.Rows(0))
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Soft-deletes by id. The WHERE clause has no deleted_at test, so deleting an already deleted
    ''' filter succeeds again and moves its deleted_at forward; link rows in xpr_reports_filters are
    ''' not touched here.
    ''' </summary>
    Public Function DeleteFilter(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IcDbReports.DeleteFilter
        Dim lsFields As New List(Of String)
        Dim loData As New List(Of Object)
        lsFields.Add("deleted_at")
        loData.Add(UtcNowForDBInsert())
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())

        Return UpdateRecord(lsFields, loData, "xpr_filters", m_sConnString, "WHERE id = " & iID, , , , "") > 0
    End Function

    ''' <summary>
    ''' Pairs each live filter's id with display text made of its name and replace name joined by a
    ''' colon, in query order.
    ''' </summary>
    Public Function GetListOfFilters(Optional sErr As String = "") As List(Of ItemWithID) Implements IcDbReports.GetListOfFilters
        Dim lswid As List(Of ItemWithID) = New List(Of ItemWithID)
        Dim sql As String = "SELECT name, replace_name, id FROM xpr_filters WHERE deleted_at IS NULL"
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                Dim iwID As ItemWithID = New ItemWithID(NullToString(dr("name"), "") & ":" & NullToString(dr("replace_name"), ""), CStr(NullToInteger(dr("id"), -1)))
                lswid.Add(iwID)
            Next
        End If
        Return lswid

    End Function

    ''' <summary>
    ''' Example: ids 3 and 7 become 3,7 inside IN(...). There is no deleted_at condition, so
    ''' soft-deleted filters are returned as well when asked for by id.
    ''' </summary>
    Public Function GetListOfFiltersFromIDs(liwiReports As List(Of Integer), Optional sErr As String = "") As List(Of XPRFilter) Implements IcDbReports.GetListOfFiltersFromIDs
        Dim sIDs As String = ""
        For Each i As Integer In liwiReports
            sIDs &= i.ToString() & ","
        Next
        sIDs = sIDs.TrimEnd(","c)

        Dim sql As String = "SELECT * FROM xpr_filters WHERE id IN(" & sIDs & ")"
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        Dim lr As List(Of XPRFilter) = New List(Of XPRFilter)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                lr.Add(New XPRFilter(dr))
            Next
        End If
        Return lr

    End Function

    ''' <summary>
    ''' Wraps every live filter row in an XPRFilter; an empty list stands for both no rows and a
    ''' failed query, with the message left in sErr.
    ''' </summary>
    Public Function GetAllFilterInfo(ByRef sErr As String) As List(Of XPRFilter) Implements IcDbReports.GetAllFilterInfo
        Dim lr As List(Of XPRFilter) = New List(Of XPRFilter)

        Dim sql As String = "SELECT * FROM xpr_filters WHERE deleted_at IS NULL"
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                Dim r As XPRFilter = New XPRFilter(dr)
                lr.Add(r)
            Next
        End If

        Return lr

    End Function

    Public Shared Function ReplaceFilterWithDirectValue(ByRef sFullString As String, sPlaceholder As String, sReplace As String, Optional sErr As String = "") As Boolean
        Dim bRet As Boolean = True
        Try
            sFullString = Replace(sFullString, sPlaceholder, sReplace, 1, -1, CompareMethod.Text)
        Catch ex As Exception
            bRet = False
            sErr = ex.Message
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Substitutes a filter placeholder with a comma-separated id list. If the placeholder is
    ''' absent, compared without case, the text is left unchanged and True is returned. Given values
    ''' are inserted as they are; without them the filter query is run and every non-NULL value of
    ''' the id column is listed. Example: ids 4 and 9 give 4, 9, -1; a query with no rows gives -1
    ''' and returns False with an error message, so the resulting list is never empty.
    ''' </summary>
    Public Function ReplaceFilterParamsWithDataFromQuery(ByRef sFullString As String, sPlaceholder As String, sQuery As String, sIdName As String, sValueName As String, sErr As String, sValues As String) As Boolean Implements IcDbReports.ReplaceFilterParamsWithDataFromQuery
        Dim bRet As Boolean = True
        Dim bContainsAll As Boolean = False
        'need to query from sql into string

        If Not sFullString.ToLower.Contains(sPlaceholder.ToLower()) Then
            Return bRet
        End If

        Dim liIDs As List(Of Integer) = New List(Of Integer)
        Dim strFinalResults As String = ""

        If String.IsNullOrEmpty(sValues) Then
            bContainsAll = True
            Dim dt As DataTable = GetDataTableBySQL(sQuery, Nothing, Nothing, sErr)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                liIDs = New List(Of Integer)
                For Each dr As DataRow In dt.Rows
                    ' Rows whose id is NULL become -1 through NullToInteger and are skipped;
                    ' others are added by implicit conversion of the raw value.
                    If NullToInteger(dr(sIdName), -1) <> -1 Then liIDs.Add(dr(sIdName))
                Next
            Else
                bRet = False
                sErr = "Invalid Filter Query: " & sPlaceholder
            End If

            For Each id As Integer In liIDs
                strFinalResults = strFinalResults & id.ToString & ", "
            Next
            If bContainsAll Then
                strFinalResults &= "-1"
            ElseIf strFinalResults <> "" Then
                strFinalResults = strFinalResults.Substring(0, strFinalResults.Length - 2)
            End If

        Else
            strFinalResults = sValues
        End If

        ' Same case-insensitive, replace-all call as ReplaceFilterWithDirectValue.
        sFullString = Replace(sFullString, sPlaceholder, strFinalResults, 1, -1, CompareMethod.Text)
        Return bRet

    End Function


    ''' <summary>
    ''' Same result as GetListOfFiles: live files as name and id pairs sorted by name.
    ''' </summary>
    Public Function GetFileList(Optional sErr As String = "") As List(Of ItemWithID) Implements IcDbReports.GetFileList
        Dim lswResults As List(Of ItemWithID) = New List(Of ItemWithID)
        Dim sql As String = "SELECT name, id FROM xpr_files WHERE deleted_at IS NULL ORDER by name ASC "
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                lswResults.Add(New ItemWithID(NullToString(dr("name"), ""), NullToInteger(dr("id"), -1).ToString))
            Next
        End If
        Return lswResults

    End Function

    ''' <summary>
    ''' lsFields and loData are parallel lists and must contain a name entry, whose value is checked
    ''' against live files; a missing entry makes IndexOf return -1 and the indexer throw. When the
    ''' name is taken, False is returned and iLastInsertedId receives the existing file's id so the
    ''' caller can use that file; otherwise the fields are inserted and the new id is returned
    ''' there.
    ''' </summary>
    Public Function SaveNewOrClonedFile(lsFields As List(Of String), loData As List(Of Object), ByRef sErr As String, Optional ByRef iLastInsertedId As Integer = -1) As Boolean Implements IcDbReports.SaveNewOrClonedFile

        Dim iFieldIndex As Integer = lsFields.IndexOf("name")
        Dim sName As String = loData(iFieldIndex)

        Dim sql As String = "SELECT id FROM xpr_files WHERE name = @name AND deleted_at IS NULL"
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("@name", DbType.String, sName))
        Dim dt As DataTable = GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)
        If dt Is Nothing Then
            Return False
        ElseIf dt.Rows.Count > 0 Then
            iLastInsertedId = NullToInteger(dt.Rows(0)("id"), -1)
            sErr = "Report name " & sName & " already exists."
            Return False
        End If

        Return InsertRecord(lsFields, loData, "xpr_files", , , , sErr, True, iLastInsertedId)

    End Function

    ''' <summary>
    ''' Returns a Hashtable with name, file_data cast to text, version and is_default, using empty
    ''' text and -1 for NULLs; when the id is unknown or deleted the Hashtable is empty, so callers
    ''' must check for keys rather than for Nothing.
    ''' </summary>
    Public Function LoadFile(iID As Integer, Optional ByRef sErr As String = "") As Hashtable Implements IcDbReports.LoadFile
        Dim hsReturnValue As Hashtable = New Hashtable

        Dim sql As String = "SELECT name, id, CAST(file_data AS TEXT) as file_data, version,is_default FROM xpr_files WHERE id = @id AND deleted_at IS NULL"
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("@id", DbType.Int32, iID))
        Dim dt As DataTable = GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count = 1 Then
            hsReturnValue("name") = NullToString(dt.Rows(0)("name"), "")
            hsReturnValue("file_data") = NullToString(dt.Rows(0)("file_data"), "")
            hsReturnValue("version") = NullToInteger(dt.Rows(0)("version"), -1)
            hsReturnValue("is_default") = NullToInteger(dt.Rows(0)("is_default"), -1)
        End If
        Return hsReturnValue

    End Function

    ''' <summary>
    ''' Soft-deletes a file by id; reports whose file_id points to it are not changed.
    ''' </summary>
    Public Function DeleteFile(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IcDbReports.DeleteFile
        Dim lsFields As New List(Of String)
        Dim loData As New List(Of Object)
        lsFields.Add("deleted_at")
        loData.Add(UtcNowForDBInsert())
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())

        Return UpdateRecord(lsFields, loData, "xpr_files", m_sConnString, "WHERE id = " & iID, , , , "") > 0
    End Function

    ''' <summary>
    ''' Live files as name and id pairs sorted by name, the id given as text with -1 for NULL.
    ''' </summary>
    Public Function GetListOfFiles(Optional sErr As String = "") As List(Of ItemWithID) Implements IcDbReports.GetListOfFiles
        Dim lswid As List(Of ItemWithID) = New List(Of ItemWithID)
        Dim sql As String = "SELECT name, id FROM xpr_files WHERE deleted_at IS NULL ORDER BY name asc"
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                Dim iwID As ItemWithID = New ItemWithID(NullToString(dr("name"), ""), CStr(NullToInteger(dr("id"), -1)))
                lswid.Add(iwID)
            Next
        End If
        Return lswid

    End Function

    ''' <summary>
    ''' With bVisible True only sections whose visible column is non-zero are returned, otherwise
    ''' all live sections; both are ordered by sort_order, and each row is handed together with this
    ''' object to XPRReportSection.
    ''' </summary>
    Public Function GetVisibleSections(bVisible As Boolean, ByRef sErr As String) As List(Of XPRReportSection) Implements IcDbReports.GetVisibleSections
        Dim lr As List(Of XPRReportSection) = New List(Of XPRReportSection)

        Dim stringFilter As String = ""
        If bVisible Then stringFilter = " AND visible <> 0 "
        Dim sql As String = "SELECT id, name,* FROM xpr_report_sections WHERE deleted_at IS NULL " & stringFilter & " ORDER BY sort_order ASC "
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                Dim r As XPRReportSection = New XPRReportSection(dr, Me)
                lr.Add(r)
            Next
        End If

        Return lr

    End Function


    ''' <summary>
    ''' Live sections as name and id pairs sorted by name.
    ''' </summary>
    Public Function GetListOfSections(ByRef sErr As String) As List(Of ItemWithID) Implements IcDbReports.GetListOfSections
        Dim lswResults As List(Of ItemWithID) = New List(Of ItemWithID)
        Dim sql As String = "SELECT name, id FROM xpr_report_sections WHERE deleted_at IS NULL " &
            " ORDER by name ASC "
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                lswResults.Add(New ItemWithID(NullToString(dr("name"), ""), NullToInteger(dr("id"), -1).ToString))
            Next
        End If
        Return lswResults

    End Function

    ''' <summary>
    ''' Returns Nothing unless exactly one live section has this id.
    ''' </summary>
    Public Function LoadSection(iID As Integer, Optional ByRef sErr As String = "") As XPRReportSection Implements IcDbReports.LoadSection

        Dim r As XPRReportSection = Nothing

        Dim sql As String = "SELECT * FROM xpr_report_sections WHERE id = @id AND deleted_at IS NULL"
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("@id", DbType.Int32, iID))

        Dim dt As DataTable = GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count = 1 Then
            Dim secData As XPRReportSection = New XPRReportSection(dt.Rows(0), Me)
            Return secData
        End If

        Return r

    End Function
    ''' <summary>
    ''' Soft-deletes a section by id; its reports keep their parent_section_id.
    ''' </summary>
    Public Function DeleteSection(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IcDbReports.DeleteSection
        Dim lsFields As New List(Of String)
        Dim loData As New List(Of Object)
        lsFields.Add("deleted_at")
        loData.Add(UtcNowForDBInsert())
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())

        Return UpdateRecord(lsFields, loData, "xpr_report_sections", m_sConnString, "WHERE id = " & iID, , , , "") > 0
    End Function

    'Scheduler Specific Functions
    Public Function GetVisibleReports(bIncludeFileData As Boolean, sReportIDs As String, ByRef sErr As String) As List(Of ReportInformation) Implements IcDbReports.GetVisibleReports
        Dim lr As List(Of ReportInformation) = New List(Of ReportInformation)
        Dim conn As DbConnection = Nothing
        Try
            Dim sql As String
            'disregard all reports not in the report section.
            conn = CreateDbConnection()
            conn.Open()
            Dim sqlReportIDSelection As String = ""
            ' The id list is parsed before any SQL is built: blank parts are skipped, and any
            ' non-integer part returns an empty list rather than a partial one. Example: 3, ,7
            ' becomes IN (3,7); 3,x returns no reports; a lone comma returns no reports because no
            ' id remains.
            If Not String.IsNullOrEmpty(sReportIDs) Then
                Dim lsIDs As List(Of String) = New List(Of String)
                For Each sPart As String In sReportIDs.Split(","c)
                    If String.IsNullOrWhiteSpace(sPart) Then Continue For
                    Dim iReportID As Integer
                    If Not Integer.TryParse(sPart.Trim(), iReportID) Then Return lr
                    lsIDs.Add(iReportID.ToString(System.Globalization.CultureInfo.InvariantCulture))
                Next
                If lsIDs.Count = 0 Then Return lr
                sqlReportIDSelection = " AND xpr_reports.id IN (" & String.Join(",", lsIDs) & ") "
            End If
            sql = "SELECT xpr_reports.*, xpr_files.name as reportman_filename" & If(bIncludeFileData, ", xpr_files.file_data", "") & " FROM xpr_reports "
            sql &= "LEFT JOIN xpr_report_sections ON xpr_report_sections.id=parent_section_id "
            sql &= "LEFT JOIN xpr_files on xpr_files.id = xpr_reports.file_id and xpr_files.deleted_at IS NULL "
            ' The section is joined with LEFT JOIN, but the WHERE test on its visible column is
            ' not true for NULL, so reports without a section are left out.
            sql &= "WHERE xpr_report_sections.visible <> 0 " & sqlReportIDSelection & " AND xpr_reports.visible <> 0 AND xpr_reports.deleted_at IS NULL  ORDER by xpr_reports.sort_order ASC "
            Dim dt As DataTable = GetDataTableBySQL(sql, conn, Nothing, sErr)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    lr.Add(New ReportInformation(dr, Me, bIncludeFileData, conn))
                Next
            End If
        Catch ex As Exception
            sErr = ex.Message
        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        Return lr
    End Function


    'End Scheduler Specific Functions

    Public Function GetReportsList(ByRef sErr As String) As List(Of ItemWithID) Implements IcDbReports.GetReportsList
        ' Live reports ordered by their section's sort order, then their own, then name. The
        ' section's deleted_at test sits in the join, so reports whose section is missing or
        ' deleted are still listed, with a NULL section sort order.
        Dim lswResults As List(Of ItemWithID) = New List(Of ItemWithID)
        Dim sql As String = "SELECT xpr_reports.name, xpr_reports.id FROM xpr_reports " &
            " LEFT JOIN xpr_report_sections ON xpr_reports.parent_section_id = xpr_report_sections.id AND xpr_report_sections.deleted_at IS NULL " &
            " WHERE xpr_reports.deleted_at IS NULL ORDER BY xpr_report_sections.sort_order, xpr_reports.sort_order, xpr_reports.name ASC "
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                lswResults.Add(New ItemWithID(NullToString(dr("name"), ""), NullToInteger(dr("id"), -1).ToString))
            Next
        End If
        Return lswResults
    End Function

    ''' <summary>
    ''' Soft-deletes the report and then its live filter links, as two separate updates rather than
    ''' one transaction. The link update accepts zero rows, since a report may have no filters, but
    ''' any message left in sErr makes the result False; the first update is passed an empty error
    ''' string, so only link errors reach sErr.
    ''' </summary>
    Public Function DeleteReport(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IcDbReports.DeleteReport
        Dim lsFields As New List(Of String)
        Dim loData As New List(Of Object)
        lsFields.Add("deleted_at")
        loData.Add(UtcNowForDBInsert())
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())

        Dim bResult As Boolean = UpdateRecord(lsFields, loData, "xpr_reports", m_sConnString, "WHERE id = " & iID, , , , "") > 0

        If bResult Then
            bResult = UpdateRecord(lsFields, loData, "xpr_reports_filters", m_sConnString, "WHERE report_id = " & iID & " AND deleted_at IS NULL", , , , sErr) >= 0
            If sErr <> "" Then bResult = False
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Inserts a report and its filter links in one transaction, committing only when both succeed.
    ''' The name taken from the parallel lists must not belong to a live report, and that check runs
    ''' inside the same transaction. Early returns still pass through Finally, which disposes the
    ''' uncommitted transaction and the connection. The Boolean result is returned as Object.
    ''' </summary>
    Public Function SaveNewOrClonedReport(lsFields As List(Of String), loData As List(Of Object), ByRef sErr As String, ByRef iLastInsertedId As Integer, liwiFilters As List(Of ItemWithID)) As Object Implements IcDbReports.SaveNewOrClonedReport
        Dim bRet As Boolean
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Try
            conn = CreateDbConnection()
            conn.Open()
            trans = conn.BeginTransaction()

            ' A missing name entry makes IndexOf return -1 and the list indexer throw, which ends
            ' in the Catch block with a rollback.
            Dim iFieldIndex As Integer = lsFields.IndexOf("name")
            Dim sName As String = loData(iFieldIndex)
            Dim sql As String = "SELECT id FROM xpr_reports WHERE name = @name and deleted_at IS NULL "
            Dim params As List(Of DbParameter) = New List(Of DbParameter)
            params.Add(NewDbParameter("@name", DbType.String, sName))

            Dim dt As DataTable = GetDataTableBySQL(sql, params, conn, trans, sErr)
            If dt Is Nothing Then
                Return False
            ElseIf dt.Rows.Count > 0 Then
                sErr = "Report name " & sName & " already exists."
                Return False
            End If


            bRet = InsertRecord(lsFields, loData, "xpr_reports", , conn, trans, sErr, False, iLastInsertedId)
            If bRet And Not (liwiFilters Is Nothing) Then
                If bRet Then
                    bRet = SaveReportFilters(iLastInsertedId, liwiFilters, conn, trans, sErr)
                    If Not bRet Then sErr = "Error in Save Report Filters. " & sErr
                End If
            Else
                sErr = "Failed to insert xpr_report. " & sErr
            End If

            If Not trans Is Nothing Then If bRet Then trans.Commit() Else trans.Rollback()
        Catch ex As Exception
            bRet = False
            If Not trans Is Nothing Then trans.Rollback()
            sErr = "Unhandled Exception: " & ex.Message
        Finally
            If Not trans Is Nothing Then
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

        Return bRet
    End Function

    ''' <summary>
    ''' Makes the report's live filter links match lsFilters, in list order. For each filter it
    ''' looks up any link for this report and filter, deleted or not, and updates it, clearing
    ''' deleted_at and setting filter_index to the list position, or inserts a new link. Afterwards
    ''' every other live link of the report is soft-deleted. Example: links to filters 5 and 8 and a
    ''' list of 8 then 2 update link 8 to index 0, insert link 2 with index 1 and delete link 5.
    ''' </summary>
    Private Function SaveReportFilters(report_id As Integer, lsFilters As List(Of ItemWithID), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        Dim lsNames As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        If report_id = -1 Then
            sErr = "Report ID is invalid for saving filters!"
            Return False
        ElseIf lsFilters Is Nothing Then
            sErr = "Filters is empty"
            Return False
        End If
        'Clean the filters of any records not in the list
        Dim sSavedIDs As String = ""
        Dim iIndex As Integer = 0
        For Each iwiFilter As ItemWithID In lsFilters
            lsNames.Clear()
            loData.Clear()

            'Get the id if it exists for this report and filter id (There can only be one)
            Dim drs As DataRowCollection = GetDataRowsBySQL("SELECT id,version from xpr_reports_filters where filter_id=" & iwiFilter.ID &
              " AND report_id=" & report_id, conn, trans, sErr)
            If drs Is Nothing Then
                sErr = "Failed to query Filters. " & sErr
                Return False
            End If
            ' A link found by the lookup may be soft-deleted; reusing it keeps one row per report
            ' and filter pair instead of adding a row each time a filter is re-added.
            Dim iReportFilterID As Integer = -1
            Dim iReportFilterVersion As Integer = 0
            If drs.Count > 0 Then
                iReportFilterID = NullToInteger(drs(0)("id"), -1)
                iReportFilterVersion = NullToInteger(drs(0)("version"), -1)
            End If

            ' With default changes allowed the version goes up by one: a new link gets 0 + 1 = 1,
            ' an existing link at version 2 gets 3, and a NULL version becomes -1 + 1 = 0.
            If g_bAllowDefaultReportChanges Then
                lsNames.Add("version")
                loData.Add(iReportFilterVersion + 1)     'This is the default version
                lsNames.Add("is_default")
                loData.Add(True)
            End If

            lsNames.Add("report_id")
            loData.Add(report_id)
            lsNames.Add("filter_id")
            loData.Add(iwiFilter.ID)

            lsNames.Add("filter_index")
            loData.Add(iIndex)

            '-------------------------------------
            'deleted_at: A date time representing when this record was logically "deleted". If null; the record still exists.
            lsNames.Add("deleted_at")
            loData.Add(DBNull.Value)
            lsNames.Add("updated_at")
            loData.Add(UtcNowForDBInsert())

            ' Updates must change at least one row to count as success. The insert writes the new
            ' id back into iReportFilterID, so both paths add the link's id to the kept list.
            If iReportFilterID > 0 Then
                bRet = UpdateRecord(lsNames, loData, "xpr_reports_filters", conn.ConnectionString, " WHERE id=" & iReportFilterID, , conn, trans, sErr, False) > 0
            Else
                lsNames.Add("created_at")
                loData.Add(UtcNowForDBInsert())
                bRet = InsertRecord(lsNames, loData, "xpr_reports_filters", , conn, trans, sErr, False, iReportFilterID)
            End If
            If bRet Then
                sSavedIDs &= iReportFilterID & ","
            End If

            iIndex += 1
        Next

        'Set all the ones not in this list to deleted
        If bRet Then
            sSavedIDs = sSavedIDs.TrimEnd(","c)
            ' An empty kept list becomes -1, which matches no id, so NOT IN(-1) soft-deletes every
            ' live link of the report.
            If String.IsNullOrEmpty(sSavedIDs) Then sSavedIDs = "-1" 'IF sSavedIDs is empty, Remove EVERYTHING from this filter
            bRet = ExecuteNonQuery("UPDATE xpr_reports_filters set deleted_at=NOW(),updated_at=NOW() where deleted_at IS NULL and report_id=" &
                      report_id & " and ID NOT IN(" & sSavedIDs & ")", sErr, conn, trans) >= 0
            If Not bRet Then sErr = "Failed to Update xpr_reports_filters. " & sErr
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Updates the report row and replaces its filter links in one transaction. The update must
    ''' touch a row, and a Nothing filter list makes SaveReportFilters fail, so either case rolls
    ''' back the report change as well. Cleanup runs after the Try block rather than in a Finally
    ''' block.
    ''' </summary>
    Public Function UpdateReport(lsFields As List(Of String), loData As List(Of Object), iRowId As Integer, ByRef sErr As String, lwiFilters As List(Of ItemWithID)) As Boolean Implements IcDbReports.UpdateReport
        Dim bRet As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Try
            conn = CreateDbConnection()
            conn.Open()
            trans = conn.BeginTransaction()
            Dim sWhere As String = "WHERE id =" & iRowId
            bRet = UpdateRecord(lsFields, loData, "xpr_reports", m_sConnString, sWhere, , conn, trans, sErr, False) > 0

            If bRet Then
                bRet = SaveReportFilters(iRowId, lwiFilters, conn, trans, sErr)
            End If

            If Not trans Is Nothing Then If bRet Then trans.Commit() Else trans.Rollback()
        Catch ex As Exception
            bRet = False
            If Not trans Is Nothing Then trans.Rollback()
            sErr = "Unhandled Exception: " & ex.Message
        End Try

        If Not trans Is Nothing Then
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

        Return bRet
    End Function

    Public Function LoadReport(iID As Integer, Optional ByRef sErr As String = "") As ReportInformation Implements IcDbReports.LoadReport
        ' A New expression never yields Nothing, so the check below always returns the object;
        ' whether the id existed has to be judged from the ReportInformation itself, and sErr is
        ' not used.
        Dim r As ReportInformation = New ReportInformation(iID, Me, True, Nothing)
        If Not r Is Nothing Then
            Return r
        End If
        Return Nothing
    End Function

    ' only used for scheduler
    Public Function LoadReportByName(sName As String, Optional ByRef sErr As String = "") As ReportInformation Implements IcDbReports.LoadReportByName
        ' If the name matches no live report or more than one, the id stays -1 and a
        ' ReportInformation is still built for -1.
        Dim iId As Integer = -1
        Dim sql As String = "SELECT id FROM xpr_reports WHERE name = @name AND deleted_at IS NULL"
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("@name", DbType.String, sName))
        Dim dt As DataTable = GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count = 1 Then
            iId = dt.Rows(0)("id")
        End If
        Dim r As ReportInformation = New ReportInformation(iId, Me, True, Nothing)
        If Not r Is Nothing Then
            Return r
        End If
        Return Nothing
    End Function

    Public Function VerifyReportmanFileDataExists(iId As Integer, Optional ByRef sErr As String = "") As Boolean Implements IcDbReports.VerifyReportmanFileDataExists
        ' True only when the report's linked file has non-empty file_data after a cast to text. An
        ' unknown report, a report without a file, or a file without data gives False; neither
        ' table's deleted_at is tested.
        Dim bDataExists As Boolean = False
        Dim sql As String = "SELECT CAST(file_data AS TEXT) as file_data FROM xpr_reports " &
            " INNER JOIN xpr_files on xpr_files.id = xpr_reports.file_id " &
            " WHERE xpr_reports.id = @id"
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("@id", DbType.Int32, iId))
        Dim dt As DataTable = GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            bDataExists = Not String.IsNullOrEmpty(NullToString(dt.Rows(0)("file_data"), ""))
        End If
        Return bDataExists

    End Function

    Public Function GetReportType(iId As Integer, Optional ByRef sErr As String = "") As ReportEngine Implements IcDbReports.GetReportType
        ' Reads the stored engine number and casts it to ReportEngine; a missing row or NULL
        ' column gives ReportEngine.Unknown.
        Dim iReportType As ReportEngine = ReportEngine.Unknown
        Dim sql As String = "SELECT report_engine_type FROM xpr_reports " &
            " WHERE xpr_reports.id = @id"
        Dim params As List(Of DbParameter) = New List(Of DbParameter)
        params.Add(NewDbParameter("@id", DbType.Int32, iId))
        Dim dt As DataTable = GetDataTableBySQL(sql, params, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            iReportType = CType(NullToInteger(dt.Rows(0)("report_engine_type"), ReportEngine.Unknown), ReportEngine)
        End If
        Return iReportType
    End Function

    Public Function LoadScheduledReport(iID As Integer, Optional ByRef sErr As String = "") As ScheduledReport Implements IcDbReports.LoadScheduledReport
        ' Same pattern as LoadReport: the object built from the id is always returned.
        Dim r As ScheduledReport = New ScheduledReport(iID, Me)
        If Not r Is Nothing Then
            Return r
        End If

        Return Nothing
    End Function

    Public Function DeleteScheduledReport(iID As Integer, Optional ByRef sErr As String = "") As Boolean Implements IcDbReports.DeleteScheduledReport
        ' Soft-deletes the scheduled report by id; its rows in xpr_scheduled_reports_filters are
        ' left as they are.
        Dim lsFields As New List(Of String)
        Dim loData As New List(Of Object)
        lsFields.Add("deleted_at")
        loData.Add(UtcNowForDBInsert())
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())

        Return UpdateRecord(lsFields, loData, "xpr_scheduled_reports", m_sConnString, "WHERE id = " & iID, , , , "") > 0
    End Function

    Public Function GetScheduledReportsList(Optional sErr As String = "") As List(Of ItemWithID) Implements IcDbReports.GetScheduledReportsList
        ' Live scheduled reports as name and id pairs sorted by name.
        Dim lswResults As List(Of ItemWithID) = New List(Of ItemWithID)
        Dim sql As String = "SELECT name, id FROM xpr_scheduled_reports WHERE deleted_at IS NULL ORDER by name ASC "
        Dim dt As DataTable = GetDataTableBySQL(sql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                lswResults.Add(New ItemWithID(NullToString(dr("name"), ""), NullToInteger(dr("id"), -1).ToString))
            Next
        End If
        Return lswResults

    End Function

    Public Function UpdateScheduledReportErrorTimes(iScheduledReportID As Integer,
                                                    bSuccess As Boolean,
                                                    sErrorMsg As String) As Boolean Implements IcDbReports.UpdateScheduledReportErrorTimes
        ' Records the outcome of a scheduled run: success stamps last_report_success, failure
        ' stamps last_report_failure and stores the message, each leaving the other columns alone.
        ' conn and trans are never assigned here, so the update is given Nothing for both and the
        ' commit, rollback and dispose branches below do not run. Returns True when at least one
        ' row was updated.
        Dim bRet As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Try
            Dim lsFields As List(Of String) = New List(Of String)
            Dim loData As List(Of Object) = New List(Of Object)
            If bSuccess Then
                lsFields.Add("last_report_success")
                loData.Add(UtcNowForDBInsert())
            Else
                lsFields.Add("last_report_failure")
                loData.Add(UtcNowForDBInsert())

                lsFields.Add("last_report_failure_error_message")
                loData.Add(sErrorMsg)
            End If
            Dim sWhere As String = "WHERE id =" & iScheduledReportID
            bRet = UpdateRecord(lsFields, loData, "xpr_scheduled_reports", m_sConnString, sWhere, , conn, trans, "", False) > 0


            If Not trans Is Nothing Then trans.Commit()
        Catch ex As Exception
            If Not trans Is Nothing Then trans.Rollback()
        End Try
        If Not trans Is Nothing Then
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
        Return bRet
    End Function

    Public Function CreateScheduledReport(sr As ScheduledReport, ByRef sErr As String, ByRef iReportID As Integer) As Boolean Implements IcDbReports.CreateScheduledReport
        ' Inserts the scheduled report and its filter values in one transaction. The new id is
        ' stored in sr.id before the filters are saved, because UpdateScheduledReportFilters
        ' rejects an id of -1, and the same id is returned through iReportID. The timespan enum is
        ' stored as its integer value, and the timespan_custom_is_relative column is fed from the
        ' timespan_custom_is_relative_date property.
        Dim bRet As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Try
            Dim lsFields As List(Of String) = New List(Of String)
            Dim loData As List(Of Object) = New List(Of Object)

            lsFields.Add("report_id")
            loData.Add(sr.report_id)
            lsFields.Add("name")
            loData.Add(sr.name)
            lsFields.Add("interval")
            loData.Add(sr.interval)
            lsFields.Add("sorting_value")
            loData.Add(sr.sorting_value)
            lsFields.Add("last_report_success")
            loData.Add(sr.last_report_success)
            lsFields.Add("last_report_failure")
            loData.Add(sr.last_report_failure)
            lsFields.Add("last_report_failure_error_message")
            loData.Add(sr.last_report_failure_error_message)
            lsFields.Add("report_alert_type")
            loData.Add(sr.report_alert_type)
            lsFields.Add("report_alert_data")
            loData.Add(sr.report_alert_data)
            lsFields.Add("report_alert_filename")
            loData.Add(sr.report_alert_filename)

            lsFields.Add("timespan_type")
            loData.Add(CInt(sr.timespan_type))

            lsFields.Add("timespan_custom_is_relative")
            loData.Add(sr.timespan_custom_is_relative_date)
            lsFields.Add("timespan_custom_is_relative_time")
            loData.Add(sr.timespan_custom_is_relative_time)
            lsFields.Add("timespan_custom_relative_now")
            loData.Add(sr.timespan_custom_relative_now)
            lsFields.Add("timespan_custom_relative_start")
            loData.Add(sr.timespan_custom_relative_start)
            lsFields.Add("timespan_custom_relative_end")
            loData.Add(sr.timespan_custom_relative_end)

            lsFields.Add("exclude_timeframe_enabled")
            loData.Add(sr.exclude_timeframe_enabled)
            lsFields.Add("exclude_timeframe_start_date")
            loData.Add(sr.exclude_timeframe_start_date)
            lsFields.Add("exclude_timeframe_end_date")
            loData.Add(sr.exclude_timeframe_end_date)
            lsFields.Add("apply_holidays")
            loData.Add(sr.apply_holidays)
            lsFields.Add("send_empty_report")
            loData.Add(sr.send_empty_report)
            lsFields.Add("updated_at")
            loData.Add(UtcNowForDBInsert())

            lsFields.Add("created_at")
            loData.Add(UtcNowForDBInsert())

            conn = CreateDbConnection()
            conn.Open()
            trans = conn.BeginTransaction()

            bRet = InsertRecord(lsFields, loData, "xpr_scheduled_reports", , conn, trans, sErr, False, iReportID)

            If bRet Then
                sr.id = iReportID
                bRet = UpdateScheduledReportFilters(sr, conn, trans, sErr)
            End If

            If Not trans Is Nothing Then If bRet Then trans.Commit() Else trans.Rollback()
        Catch ex As Exception
            bRet = False
            If Not trans Is Nothing Then trans.Rollback()
            sErr = "Unhandled Exception: " & ex.Message
        End Try

        If Not trans Is Nothing Then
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

        Return bRet
    End Function

    Public Function UpdateScheduledReport(sr As ScheduledReport, ByRef sErr As String) As Boolean Implements IcDbReports.UpdateScheduledReport
        ' Writes the same settings as CreateScheduledReport but leaves out the last success,
        ' failure and error message columns and created_at, so editing a schedule does not erase
        ' its run history. The update must touch a row before the filters are saved, and both
        ' commit or roll back together.
        Dim bRet As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Try
            Dim lsFields As List(Of String) = New List(Of String)
            Dim loData As List(Of Object) = New List(Of Object)

            lsFields.Add("report_id")
            loData.Add(sr.report_id)
            lsFields.Add("name")
            loData.Add(sr.name)
            lsFields.Add("interval")
            loData.Add(sr.interval)
            lsFields.Add("sorting_value")
            loData.Add(sr.sorting_value)
            lsFields.Add("report_alert_type")
            loData.Add(sr.report_alert_type)
            lsFields.Add("report_alert_data")
            loData.Add(sr.report_alert_data)
            lsFields.Add("report_alert_filename")
            loData.Add(sr.report_alert_filename)

            lsFields.Add("timespan_type")
            loData.Add(CInt(sr.timespan_type))

            lsFields.Add("timespan_custom_is_relative")
            loData.Add(sr.timespan_custom_is_relative_date)
            lsFields.Add("timespan_custom_is_relative_time")
            loData.Add(sr.timespan_custom_is_relative_time)
            lsFields.Add("timespan_custom_relative_now")
            loData.Add(sr.timespan_custom_relative_now)
            lsFields.Add("timespan_custom_relative_start")
            loData.Add(sr.timespan_custom_relative_start)
            lsFields.Add("timespan_custom_relative_end")
            loData.Add(sr.timespan_custom_relative_end)

            lsFields.Add("exclude_timeframe_enabled")
            loData.Add(sr.exclude_timeframe_enabled)
            lsFields.Add("exclude_timeframe_start_date")
            loData.Add(sr.exclude_timeframe_start_date)
            lsFields.Add("exclude_timeframe_end_date")
            loData.Add(sr.exclude_timeframe_end_date)
            lsFields.Add("apply_holidays")
            loData.Add(sr.apply_holidays)
            lsFields.Add("send_empty_report")
            loData.Add(sr.send_empty_report)

            lsFields.Add("updated_at")
            loData.Add(UtcNowForDBInsert())

            conn = CreateDbConnection()
            conn.Open()
            trans = conn.BeginTransaction()

            Dim sWhere As String = " WHERE id =" & sr.id
            bRet = UpdateRecord(lsFields, loData, "xpr_scheduled_reports", m_sConnString, sWhere, , conn, trans, sErr, False) > 0

            If bRet Then
                bRet = UpdateScheduledReportFilters(sr, conn, trans, sErr)
            End If

            If Not trans Is Nothing Then If bRet Then trans.Commit() Else trans.Rollback()
        Catch ex As Exception
            bRet = False
            If Not trans Is Nothing Then trans.Rollback()
            sErr = "Unhandled Exception: " & ex.Message
        End Try

        If Not trans Is Nothing Then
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

        Return bRet
    End Function

    Private Function UpdateScheduledReportFilters(sr As ScheduledReport, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        ' Requires a scheduled report with a filter list and an id other than -1. Each filter
        ' value without an id first looks up an existing link for the same filter and scheduled
        ' report, deleted or not, so that row is reused. The filter id falls back to the nested
        ' filter object's id when filter_id is -1. New links get their id written back into the
        ' ScheduledReportFilter, and afterwards every other live link of this scheduled report is
        ' soft-deleted.
        Dim bRet As Boolean = True
        Dim lsNames As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        If sr Is Nothing OrElse sr.liScheduledReportFilters Is Nothing Then
            sErr = "Scheduled Report filters are empty!"
            Return False
        ElseIf Not sr Is Nothing AndAlso sr.id = -1 Then
            sErr = "Scheduled Report ID is invalid for saving filters!"
            Return False
        End If
        'Clean the filters of any records not in the list
        Dim sSavedIDs As String = ""
        For Each srfi As ScheduledReportFilter In sr.liScheduledReportFilters
            lsNames.Clear()
            loData.Clear()
            If srfi.id = -1 Then srfi.id = ExecuteScalarQuery("SELECT id from xpr_scheduled_reports_filters where filter_id=" & srfi.filter_id &
                                                              " AND scheduled_report_id=" & sr.id, "", conn, trans, sErr)

            lsNames.Add("scheduled_report_id")
            loData.Add(sr.id)

            'Get filter ID, try the filter_id, if it's -1 try the filter object
            Dim filterInsertID As Integer = srfi.filter_id
            If filterInsertID = -1 Then
                If Not srfi.filter Is Nothing Then
                    If srfi.filter.id <> -1 Then filterInsertID = srfi.filter.id
                End If
            End If

            lsNames.Add("filter_id")
            loData.Add(filterInsertID)

            lsNames.Add("deleted_at")
            loData.Add(DBNull.Value)
            lsNames.Add("updated_at")
            loData.Add(UtcNowForDBInsert())

            lsNames.Add("value")
            loData.Add(srfi.value)

            ' Unlike SaveReportFilters, an update touching zero rows still counts as success here.
            If srfi.id > 0 Then
                bRet = UpdateRecord(lsNames, loData, "xpr_scheduled_reports_filters", conn.ConnectionString, " WHERE id=" & srfi.id, , conn, trans, sErr, False) >= 0
            Else
                lsNames.Add("created_at")
                loData.Add(UtcNowForDBInsert())
                bRet = InsertRecord(lsNames, loData, "xpr_scheduled_reports_filters", , conn, trans, sErr, False, srfi.id)
            End If
            If bRet Then
                sSavedIDs &= srfi.id & ","
            End If
        Next

        'Set all the ones not in this list to deleted
        If bRet Then
            sSavedIDs = sSavedIDs.TrimEnd(","c)
            'IF sSavedIDs is empty, Remove EVERYTHING from this filter
            If String.IsNullOrEmpty(sSavedIDs) Then sSavedIDs = "-1"
            bRet = ExecuteNonQuery("UPDATE xpr_scheduled_reports_filters set deleted_at=NOW(),updated_at=NOW() where deleted_at IS NULL and scheduled_report_id=" &
                                               sr.id & " and ID NOT IN(" & sSavedIDs & ")", sErr, conn, trans) >= 0
        End If
        Return bRet
    End Function

    Public Function UpdateIndicies(htOrder As Hashtable, iReportId As Integer, Optional ByRef sErr As String = "") As Boolean Implements IcDbReports.UpdateIndicies
        ' htOrder maps a position, the key, to a filter id, the value, and the report's live link
        ' to that filter gets the position as filter_index. A value of 0 or less stands for the
        ' group of filters that do not use a query: every live link to such a filter gets the same
        ' position. Example: {0: 12, 1: 0} gives filter 12 index 0 and every non-query filter
        ' index 1. The result reflects only the last update, and the transaction is committed
        ' whenever no exception occurs.
        Dim bResult As Boolean = False
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Try
            conn = CreateDbConnection()
            conn.Open()
            trans = conn.BeginTransaction()

            Dim lsFields As List(Of String) = New List(Of String)
            Dim loData As List(Of Object) = New List(Of Object)

            For iRow As Integer = 0 To htOrder.Keys.Count - 1

                ' The Hashtable is not changed inside the loop, so stepping through Keys by
                ' position visits each key once, and iValue is read back with that same key.
                Dim iKey As Integer = htOrder.Keys.Cast(Of Object)().ElementAtOrDefault(iRow)
                Dim iValue As Integer = htOrder(iKey)

                lsFields.Clear()
                loData.Clear()

                lsFields.Add("filter_index")
                loData.Add(iKey)
                lsFields.Add("updated_at")
                loData.Add(UtcNowForDBInsert())

                If iValue > 0 Then
                    Dim sWhere As String = String.Format("WHERE report_id = {0} AND filter_id = {1} AND deleted_at IS NULL", iReportId, iValue)
                    bResult = UpdateRecord(lsFields, loData, "xpr_reports_filters", m_sConnString, sWhere, , conn, trans, sErr, False) > 0
                Else
                    Dim sSQL As String = String.Format("SELECT rf.filter_id FROM xpr_reports_filters rf " &
                        "LEFT JOIN xpr_filters f ON rf.filter_id = f.id WHERE rf.report_id = {0} AND f.uses_query = 0 " &
                        "AND rf.deleted_at IS NULL AND f.deleted_at IS NULL", iReportId)

                    Dim dtFilters As DataTable = GetDataTableBySQL(sSQL, conn, trans, sErr)
                    If Not dtFilters Is Nothing AndAlso dtFilters.Rows.Count > 0 Then
                        For Each dr As DataRow In dtFilters.Rows

                            Dim sWhere As String = String.Format("WHERE report_id = {0} AND filter_id = {1} AND deleted_at IS NULL", iReportId, NullToInteger(dr("filter_id"), -1))
                            bResult = UpdateRecord(lsFields, loData, "xpr_reports_filters", m_sConnString, sWhere, , conn, trans, sErr, False) > 0
                        Next
                    End If
                End If
            Next

            trans.Commit()
        Catch ex As Exception
            bResult = False
            DatabaseLogger.AddToDatabaseLog("Error creating database tables: " & sErr, LOG_TYPE.DB_ERROR, LOG_SOURCE.DATABASE)
        Finally
            If Not trans Is Nothing Then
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

        Return bResult
    End Function


    Public Function AddSection(sSectionName As String, iSortOrder As Integer, ByRef iSectionID As Integer, ByRef sErr As String) As Boolean Implements IcDbReports.AddSection
        ' Inserts a section with the given sort order and returns its id through iSectionID; no
        ' version or is_default value is written.
        Dim lsFields As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        lsFields.Add("name")
        loData.Add(sSectionName)
        lsFields.Add("sort_order")
        loData.Add(iSortOrder)
        lsFields.Add("created_at")
        loData.Add(UtcNowForDBInsert())
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())


        Return InsertRecord(lsFields, loData, "xpr_report_sections", , , , "", True, iSectionID)
    End Function

    Public Function UpdateSection(sSectionName As String, iSectionId As Integer, iSortOrder As Integer, ByRef sErr As String) As Boolean Implements IcDbReports.UpdateSection
        ' Renames and reorders a section by id; True only when a row changed.
        Dim lsFields As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        lsFields.Add("name")
        loData.Add(sSectionName)
        lsFields.Add("sort_order")
        loData.Add(iSortOrder)
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())
        Return UpdateRecord(lsFields, loData, "xpr_report_sections", m_sConnString, "WHERE id = " & iSectionId, , , , sErr, True) > 0
    End Function

    Public Function UpdateSectionOrder(iSectionId As Integer, iSortOrder As Integer, ByRef sErr As String, conn As DbConnection, trans As DbTransaction) As Boolean
        ' Used on its own or from UpdateAllSectionOrders: with a connection supplied the update
        ' joins the caller's transaction, and the final argument tells the helper whether no
        ' connection was given.
        Dim lsFields As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        lsFields.Add("sort_order")
        loData.Add(iSortOrder)
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())

        Return UpdateRecord(lsFields, loData, "xpr_report_sections", m_sConnString, "WHERE id = " & iSectionId, , conn, trans, sErr, conn Is Nothing) > 0
    End Function

    Public Function UpdateAllSectionOrders(tnc As TreeNodeCollection, ByRef sErr As String) As Boolean Implements IcDbReports.UpdateAllSectionOrders
        ' Renumbers sections from 1 in the order of the tree nodes, whose Name holds the section
        ' id. Nodes whose Name is not a positive integer are skipped but still use up a number.
        ' Example: nodes named 4, x and 9 give section 4 order 1 and section 9 order 3. The first
        ' failed update stops the loop, and the Finally block commits on success or rolls back
        ' otherwise.
        Dim bRet As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Try
            Dim sSQL As String = ""
            conn = CreateDbConnection()
            conn.Open()
            trans = conn.BeginTransaction()

            Dim iLocalCounter As Integer = 1

            For Each tn As TreeNode In tnc
                Dim iID As Integer = -1
                If Integer.TryParse(tn.Name, iID) AndAlso iID > 0 AndAlso Not UpdateSectionOrder(iID, iLocalCounter, sErr, conn, trans) Then
                    bRet = False
                    Exit For
                End If
                iLocalCounter += 1
            Next
            'Now Update all the Version numbers that were changed, in one call so it's more efficient
            If g_bAllowDefaultReportChanges Then
                ' With default changes allowed, every section row, not only those reordered, gets
                ' its version raised by one and is flagged default, in one statement.
                sSQL = "UPDATE xpr_report_sections set version=version+1, is_default=1"
                ExecuteNonQuery(sSQL, sErr, conn, trans)
            End If

        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        Finally
            If Not trans Is Nothing Then
                If bRet Then
                    trans.Commit()
                Else
                    trans.Rollback()
                End If
            End If
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()

                End If
                conn.Dispose()
            End If
        End Try
        Return bRet
    End Function

    Public Function RemoveSection(iSectionId As String, Optional ByRef serr As String = "") As Boolean Implements IcDbReports.RemoveSection
        ' Soft-deletes a section whose id arrives as a String; reports keep their
        ' parent_section_id.
        Dim lsFields As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())
        lsFields.Add("deleted_at")
        loData.Add(UtcNowForDBInsert())

        Return UpdateRecord(lsFields, loData, "xpr_report_sections", m_sConnString, "WHERE id = " & iSectionId, , , , serr, True) > 0
    End Function

    Public Function SaveReportToSection(iReportID As Integer, iSectionId As Integer, Optional ByRef sErr As String = "") As Boolean Implements IcDbReports.SaveReportToSection
        ' Moves a report into a section by setting parent_section_id; the section's existence is
        ' not checked, and True means at least one report row changed.
        Dim lsFields As List(Of String) = New List(Of String)
        Dim loData As List(Of Object) = New List(Of Object)
        lsFields.Add("parent_section_id")
        loData.Add(iSectionId)

        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())


        Return UpdateRecord(lsFields, loData, "xpr_reports", m_sConnString, "WHERE id = " & iReportID, , , , sErr, True) > 0
    End Function

    Private Sub WriteSpecificTableWithOptions(writer As System.IO.StreamWriter, dt As DataTable, conn As DbConnection, bSkipIDs As Boolean)
        For Each dr As Data.DataRow In dt.Rows
            If dr.ItemArray.Length <= 0 Then Continue For

            If Not bSkipIDs Then writer.WriteLine(dr("sql") + ";")

            Dim dsTableInfo As DataSet = New DataSet()
            NewDbDataAdapter("PRAGMA table_info(" + dr("name") & ")", conn).Fill(dsTableInfo)
            Dim sColNames As String = ""    'The name of the fields in parenthesis
            Dim sColData As String = "'VALUES(' || "    'contains the names of the fields with data to insert

            For Each sourceTable As DataTable In dsTableInfo.Tables
                Dim iColNumber As Integer = 0
                For Each infoRow As DataRow In sourceTable.Rows
                    If infoRow.ItemArray.Length <= 0 Then Continue For ' would anyone have a table with no fields?
                    If iColNumber > 0 Then
                        sColData &= ") || ',' || "
                        sColNames &= ","
                    End If
                    sColNames = sColNames & infoRow("name")
                    If bSkipIDs AndAlso infoRow("name") = "id" Then
                        sColData &= "(""NULL"""
                    Else
                        sColData = sColData & "quote(""" & infoRow("name") & """"
                    End If
                    iColNumber += 1
                Next
                sColData &= ") "
            Next
            ' Example for a table t with columns id and name and bSkipIDs set: SELECT 'INSERT INTO
            ' ' || '"t"' || ' (id,name) ' || 'VALUES(' || ("NULL") || ',' || quote("name") || ')'
            ' FROM "t", and each resulting text is written followed by a semicolon.
            sColData = "SELECT 'INSERT INTO ' || '""" + dr("name") & """' || ' (" & sColNames & (") ' || " + sColData + "|| ')' FROM  """ + dr("name")) & """"

            Dim dsInsertRows As DataSet = New DataSet()
            NewDbDataAdapter(sColData, conn).Fill(dsInsertRows)
            For Each sourceTable As DataTable In dsInsertRows.Tables
                For Each drInsert As DataRow In sourceTable.Rows
                    If drInsert.ItemArray.Length <= 0 Then Continue For
                    writer.WriteLine(drInsert.ItemArray(0).ToString() + ";")
                Next
            Next
        Next
    End Sub

    Public Function SQLExport(liReports As List(Of Integer), bIncludeFilters As Boolean, sFilePath As String, sReportFilesSQLFilePath As String, ByRef sErr As String) As String Implements IcDbReports.SQLExport
        ' Writes two scripts, each wrapped in BEGIN TRANSACTION and COMMIT: report files go to
        ' sReportFilesSQLFilePath, then sections, reports and optionally filters and links go to
        ' sFilePath. References between tables are written as subselects by name, so the scripts
        ' load into a database with different ids; this is the pair
        ' CreateAndUpdateOrRemoveDefaultReports reads, files first. Without report ids everything
        ' is exported and each table is emptied first; with ids only those reports and their files
        ' and sections are written and nothing is deleted.
        Dim sResult As String = ""

        Dim writer As StreamWriter = Nothing
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Dim bIsExportEverything As Boolean = True

        ' Only sFilePath is tested for emptiness; when it is empty the method returns an empty
        ' summary with an error message.
        If sFilePath <> "" Then
            Try
                writer = New StreamWriter(sReportFilesSQLFilePath, False)
                writer.WriteLine($"BEGIN TRANSACTION;")

                conn = CreateDbConnection()
                conn.Open()

                Dim sSQL As String = ""

                Dim sReportIDs As String = ""
                Dim sReports As String = ""

                ' Example: reports 2 and 5 give sReportIDs 2,5 and the condition xpr_reports.id
                ' IN( 2,5), which restricts files, sections and reports below.
                If Not liReports Is Nothing AndAlso liReports.Count > 0 Then
                    bIsExportEverything = False
                    For Each iRep As Integer In liReports
                        sReportIDs &= iRep.ToString() & ","
                    Next
                    sReportIDs = sReportIDs.TrimEnd(","c)
                    sReports = " xpr_reports.id IN( " & sReportIDs & ") "
                End If

                Dim dt As DataTable = Nothing
                Dim sFileInListString As String = ""
                ' Example: the chosen reports use files 3 and 4, giving AND xpr_files.id IN (3,
                ' 4). If the query yields no rows, the list stays empty and every live file is
                ' exported.
                If sReports <> "" Then
                    dt = GetDataTableBySQL("SELECT DISTINCT(file_id) as file_id from xpr_reports where " & sReports, conn, trans, sErr)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        sFileInListString = " AND xpr_files.id IN ("
                        For Each dr As DataRow In dt.Rows
                            sFileInListString &= dr("file_id") & ", "
                        Next
                        sFileInListString = sFileInListString.Substring(0, sFileInListString.Length - 2)
                        sFileInListString &= ")"
                    End If
                End If

                If bIsExportEverything Then
                    writer.WriteLine("DELETE FROM xpr_files;")
                End If
                dt = GetDataTableBySQL("SELECT name, CAST(file_data as TEXT) as file_data,is_default,version FROM xpr_files WHERE deleted_at IS NULL " & sFileInListString, conn, , sErr)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim values As String = ""
                    For Each dr As DataRow In dt.Rows

                        values &= NullToInteger(dr("is_default"), -1) & ", "
                        values &= NullToInteger(dr("version"), -1) & ", "
                        values &= """" & NullToString(dr("name"), "") & """, "
                        ' file_data is wrapped in single quotes with embedded single quotes
                        ' doubled, the standard SQL escaping, and the timestamps are computed by
                        ' SQLite's strftime when the script runs.
                        values &= "'" & NullToString(dr("file_data"), "").Replace("'", "''") & "', "

                        values &= "strftime('%Y-%m-%d %H:%M:%f', 'now'), "
                        values &= "strftime('%Y-%m-%d %H:%M:%f', 'now') "
                        sSQL = "INSERT INTO xpr_files(is_default,version,name, file_data, created_at, updated_at) VALUES(" & values & ");"

                        writer.WriteLine(sSQL)
                        values = ""
                    Next
                    sResult = dt.Rows.Count & " Report Files Exported" & vbCrLf
                End If

                ' The files script is finished and closed before the second script is opened, so
                ' the two files hold separate transactions and are meant to run one after the
                ' other.
                writer.WriteLine($"COMMIT;")
                writer.Close()
                writer.Dispose()
                writer = New StreamWriter(sFilePath, False)
                writer.WriteLine($"BEGIN TRANSACTION;")


                If bIsExportEverything Then
                    writer.WriteLine("DELETE FROM xpr_report_sections;")
                End If
                ' In a partial export only sections that parent one of the chosen reports are
                ' written.
                dt = GetDataTableBySQL("SELECT name, sort_order,is_default,version   FROM xpr_report_sections WHERE deleted_at IS NULL " & If(sReports <> "", " AND id IN (SELECT parent_section_id FROM xpr_reports WHERE " & sReports & ")", ""), conn, , sErr)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim values As String = ""
                    For Each dr As DataRow In dt.Rows

                        values &= NullToInteger(dr("is_default"), -1) & ", "
                        values &= NullToInteger(dr("version"), -1) & ", "

                        values &= """" & NullToString(dr("name"), "") & """, "
                        values &= NullToInteger(dr("sort_order"), -1) & ", "

                        values &= "strftime('%Y-%m-%d %H:%M:%f', 'now'), "
                        values &= "strftime('%Y-%m-%d %H:%M:%f', 'now') "
                        sSQL = "INSERT INTO xpr_report_sections (is_default,version,name, sort_order, created_at, updated_at) VALUES(" & values & ");"

                        writer.WriteLine(sSQL)
                        values = ""
                    Next
                    sResult &= dt.Rows.Count & " Report Sections Exported" & vbCrLf
                End If

                If bIsExportEverything Then
                    writer.WriteLine("DELETE FROM xpr_reports;")
                End If
                ' With no report ids the WHERE clause starts directly with the deleted_at test;
                ' the joins supply the file and section names used for the lookups written below.
                dt = GetDataTableBySQL("SELECT xf.name as xf_filename, sec.name as section_name, xpr_reports.* " _
                                        & " FROM xpr_reports" _
                                        & " LEFT JOIN xpr_files xf on xf.id = file_id" _
                                        & " LEFT JOIN xpr_report_sections sec ON xpr_reports.parent_section_id = sec.id" _
                                        & " WHERE " & sReports & If(sReports <> "", " AND ", "") & " xpr_reports.deleted_at IS NULL", conn, , sErr)

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim values As String = ""
                    For Each dr As DataRow In dt.Rows
                        values &= NullToInteger(dr("is_default"), -1) & ", "
                        values &= NullToInteger(dr("version"), -1) & ", "
                        values &= "'" & NullToInteger(dr("visible"), -1).ToString() & "', "
                        values &= "'" & NullToInteger(dr("report_engine_type"), -1).ToString() & "', "
                        values &= "'" & NullToInteger(dr("report_file_type"), -1).ToString() & "', "
                        values &= NullToInteger(dr("sort_order"), -1) & ", "
                        values &= """" & NullToString(dr("name"), "") & """, "
                        values &= """" & NullToString(dr("description"), "") & """, "
                        values &= "'" & NullToInteger(dr("center_in_grid"), -1).ToString() & "', "
                        values &= "'" & NullToInteger(dr("print_levels_by_levels"), -1).ToString() & "', "
                        values &= "'" & NullToInteger(dr("fit_columns_to_sheet"), -1).ToString() & "', "
                        ' File and section ids are written as lookups by name limited to one row,
                        ' so those rows must already exist when the script runs; the files script
                        ' and the section inserts placed before the reports provide them.
                        values &= "(SELECT id FROM xpr_files WHERE name = '" & NullToString(dr("xf_filename"), "").Replace("'", "''") & "' LIMIT 1), "
                        values &= """" & NullToString(dr("sql_query"), "") & """, "
                        values &= """" & NullToString(dr("sql_query_2"), "") & """, "
                        values &= """" & NullToString(dr("sql_query_3"), "") & """, "

                        values &= """" & NullToString(dr("sorting_options"), "") & """, "
                        values &= """" & NullToString(dr("filter_text"), "") & """, "
                        values &= "'" & NullToString(dr("font"), "") & "', "
                        values &= "'" & NullToString(dr("font_color"), "") & "', "
                        values &= "'" & NullToInteger(dr("is_custom"), -1).ToString() & "', "
                        values &= """" & NullToString(dr("title"), "") & """, "
                        values &= "'" & NullToInteger(dr("is_start_date"), -1).ToString() & "', "
                        values &= "'" & NullToInteger(dr("is_end_date"), -1).ToString() & "', "
                        values &= "'" & NullToInteger(dr("is_start_time"), -1).ToString() & "', "
                        values &= "'" & NullToInteger(dr("is_end_time"), -1).ToString() & "', "
                        values &= "(SELECT id FROM xpr_report_sections WHERE name = '" & NullToString(dr("section_name"), "").Replace("'", "''") & "' LIMIT 1), "

                        values &= "strftime('%Y-%m-%d %H:%M:%f', 'now'), "
                        values &= "strftime('%Y-%m-%d %H:%M:%f', 'now') "
                        sSQL = "INSERT INTO xpr_reports(is_default,version,visible, report_engine_type, report_file_type, sort_order, name, description,center_in_grid,print_levels_by_levels,fit_columns_to_sheet, file_id, sql_query,sql_query_2,sql_query_3, sorting_options, filter_text, font, font_color, is_custom, title, is_start_date, is_end_date, is_start_time, is_end_time, parent_section_id,created_at, updated_at) VALUES(" & values & ");"
                        writer.WriteLine(sSQL)
                        values = ""
                    Next
                    sResult &= dt.Rows.Count & " Reports Exported" & vbCrLf
                End If

                ' For a full export links are deleted before filters. For a partial export only
                ' filters linked to the chosen reports are read, through their links, so a filter
                ' shared by several reports appears several times and liFilterIDs keeps only its
                ' first row.
                If bIncludeFilters Then
                    Dim sValues As String = ""

                    If bIsExportEverything Then
                        writer.WriteLine("DELETE FROM xpr_reports_filters;")
                        writer.WriteLine("DELETE FROM xpr_filters;")
                    End If
                    Dim sExtraFilter As String = ""
                    Dim sFilterSQL As String = "SELECT * FROM xpr_filters WHERE deleted_at IS NULL"
                    If Not String.IsNullOrEmpty(sReportIDs) Then
                        sExtraFilter = "rf.[report_id] IN (" & sReportIDs & ") AND "
                        sFilterSQL = "SELECT f.*, r.name AS 'report_name' FROM xpr_reports_filters rf LEFT JOIN xpr_filters f ON f.id = rf.[filter_id] LEFT JOIN xpr_reports r ON r.id = rf.[report_id] WHERE rf.[report_id] IN (" & sReportIDs & ") AND  r.deleted_at IS NULL AND rf.deleted_at IS NULL AND f.deleted_at IS NULL"
                    End If

                    dt = GetDataTableBySQL(sFilterSQL, conn,, sErr)
                    Dim liFilterIDs As List(Of Integer) = New List(Of Integer)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            Dim bIncludeFilter As Boolean = True

                            If liFilterIDs.Contains(NullToInteger(dr("id"), -1)) Then
                                bIncludeFilter = False
                            Else
                                bIncludeFilter = True
                                liFilterIDs.Add(NullToInt(dr("id"), -1))
                            End If

                            If bIncludeFilter Then
                                ' Filters named Start Time, End Time, Start Date or End Date are
                                ' never written to the script.
                                If NullToString(dr("name"), "") <> "Start Time" And
                                NullToString(dr("name"), "") <> "End Time" And
                                NullToString(dr("name"), "") <> "Start Date" And
                                NullToString(dr("name"), "") <> "End Date" Then

                                    sValues &= NullToInteger(dr("is_default"), -1) & ", "
                                    sValues &= NullToInteger(dr("version"), -1) & ", "
                                    sValues &= """" & NullToString(dr("name"), "") & """, "
                                    sValues &= """" & NullToString(dr("replace_name"), "") & """, "
                                    sValues &= """" & NullToString(dr("description"), "") & """, "
                                    sValues &= NullToInteger(dr("uses_query"), -1).ToString() & ", "
                                    sValues &= NullToInteger(dr("load_data"), -1).ToString() & ", "
                                    sValues &= """" & NullToString(dr("query"), "") & """, "
                                    sValues &= "'" & NullToString(dr("id_name"), "") & "', "
                                    sValues &= "'" & NullToString(dr("value_name"), "") & "', "
                                    sValues &= "'" & NullToInteger(dr("contains_all_filter"), -1).ToString() & "', "
                                    sValues &= "'" & NullToInteger(dr("single_selection"), -1).ToString() & "', "
                                    sValues &= """" & NullToString(dr("default_value"), "") & """, "
                                    sValues &= "'" & NullToString(dr("data_type"), "") & "', "

                                    sValues &= "strftime('%Y-%m-%d %H:%M:%f', 'now'), "
                                    sValues &= "strftime('%Y-%m-%d %H:%M:%f', 'now') "
                                    sSQL = "INSERT INTO xpr_filters(is_default,version,name, replace_name, description, uses_query,load_data, query, id_name, value_name, contains_all_filter, single_selection,default_value, data_type, created_at, updated_at) VALUES (" & sValues & ");"
                                    writer.WriteLine(sSQL)
                                    sValues = ""
                                End If
                            End If
                        Next
                    End If
                    ' The count in the summary is the number of rows read, before repeated filters
                    ' and the four skipped names are removed.
                    sResult &= dt.Rows.Count & " Filters Exported"

                    ' Links are written with the report id looked up by name, newest id first when
                    ' names repeat, and the filter id looked up by name, so they depend on the
                    ' report and filter inserts above; with no report ids the WHERE clause starts
                    ' with the deleted_at test.
                    Dim dtReportFilters As DataTable = GetDataTableBySQL("SELECT f.name as filter_name, r.name AS 'report_name', rf.* FROM xpr_reports_filters rf INNER JOIN xpr_filters AS f on f.id = rf.filter_id INNER JOIN xpr_reports AS r on r.id = rf.report_id  WHERE " & sExtraFilter & " rf.deleted_at IS NULL  AND f.deleted_at IS NULL  AND r.deleted_at IS NULL", conn, trans, sErr)
                    If Not dtReportFilters Is Nothing Then
                        For Each dr As DataRow In dtReportFilters.Rows

                            sValues &= NullToInteger(dr("is_default"), -1) & ", "
                            sValues &= NullToInteger(dr("version"), -1) & ", "

                            'Get Report PK
                            sValues &= "(SELECT id FROM xpr_reports WHERE name = '" & NullToString(dr("report_name"), "").Replace("'", "''") & "' ORDER BY id desc), "
                            sValues &= "(SELECT id FROM xpr_filters WHERE name = '" & NullToString(dr("filter_name"), "").Replace("'", "''") & "'), "
                            sValues &= "'" & NullToString(dr("default_value"), "") & "', "
                            sValues &= NullToInteger(dr("filter_index"), -1).ToString() & ", "

                            sValues &= "strftime('%Y-%m-%d %H:%M:%f', 'now'), "
                            sValues &= "strftime('%Y-%m-%d %H:%M:%f', 'now')"
                            sSQL = "INSERT INTO xpr_reports_filters (is_default,version,report_id, filter_id, default_value, filter_index, created_at, updated_at) VALUES (" & sValues & ");"
                            writer.WriteLine(sSQL)
                            sValues = ""
                        Next
                    End If
                    sResult &= dtReportFilters.Rows.Count & " Report Filters Exported"
                End If

                writer.WriteLine($"COMMIT;")

            Catch ex As Exception
                sErr = "Error Creating SQL File: " & ex.Message
            Finally
                ' Closing the writer here flushes whatever was written, even when an exception
                ' stopped the export part-way.
                If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                    conn.Close()

                End If
                If Not conn Is Nothing Then
                    conn = Nothing
                End If
                If Not writer Is Nothing Then
                    writer.Close()

                End If
            End Try
        Else
            sErr = "File Path Cannot Be Empty"
        End If

        Return sResult
    End Function
    ''' <summary>
    ''' Sets the start and end of a named date range from the local clock, each built as the date's
    ''' short text plus a time of day and parsed back with CDate, so both steps use the current
    ''' culture. Ranges run from 12:00:00 AM of the first day to 11:59:59 PM of the last. Range
    ''' values not listed here leave both dates as they were.
    ''' </summary>
    Public Shared Sub ConvertTimeSpanTextToDates(timespan_type As DATE_RANGES, ByRef dDateFilterStart As Date, ByRef dDateFilterEnd As Date)
        Select Case timespan_type
            Case DATE_RANGES.TODAY
                dDateFilterStart = CDate(Now.ToShortDateString & " 12:00:00 AM")
                dDateFilterEnd = CDate(Now.ToShortDateString & " 11:59:59 PM")
            Case DATE_RANGES.YESTERDAY
                dDateFilterStart = CDate(Now.AddDays(-1).ToShortDateString & " 12:00:00 AM")
                dDateFilterEnd = CDate(dDateFilterStart.ToShortDateString & " 11:59:59 PM")
            Case DATE_RANGES.CURRENT_WEEK
                ' Weekday with Monday as first day gives 1 for Monday up to 7 for Sunday, so on a
                ' Wednesday the start moves back 2 days to Monday and the week runs until today.
                dDateFilterStart = CDate(Now.AddDays(-(Weekday(Now, FirstDayOfWeek.Monday) - 1)).ToShortDateString & " 12:00:00 AM")
                dDateFilterEnd = CDate(Now.ToShortDateString & " 11:59:59 PM")
            Case DATE_RANGES.LAST_WEEK
                ' The same Monday moved back seven more days starts the previous week, and adding
                ' 6 days ends it on that week's Sunday.
                dDateFilterStart = CDate(Now.AddDays(-7).AddDays(-(Weekday(Now, FirstDayOfWeek.Monday) - 1)).ToShortDateString & " 12:00:00 AM")
                dDateFilterEnd = CDate(dDateFilterStart.AddDays(6).ToShortDateString & " 11:59:59 PM")
            Case DATE_RANGES.CURRENT_MONTH
                dDateFilterStart = CDate(GetFirstDayOfMonth(Now).ToShortDateString & " 12:00:00 AM")
                dDateFilterEnd = CDate(Now.ToShortDateString & " 11:59:59 PM")
            Case DATE_RANGES.LAST_MONTH
                ' Both ends come from one month back, so the range covers the whole previous
                ' calendar month.
                dDateFilterStart = CDate(GetFirstDayOfMonth(Now.AddMonths(-1)).ToShortDateString & " 12:00:00 AM")
                dDateFilterEnd = CDate(GetLastDayOfMonth(Now.AddMonths(-1)).ToShortDateString & " 11:59:59 PM")
            Case DATE_RANGES.CURRENT_YEAR
                ' 1/1/ followed by the year reads as the first of January whether the culture puts
                ' the month or the day first.
                dDateFilterStart = CDate(CDate("1/1/" & Now.Year).ToShortDateString & " 12:00:00 AM")
                dDateFilterEnd = CDate(Now.ToShortDateString & " 11:59:59 PM")
        End Select
    End Sub

    ''' <summary>
    ''' Subtracts one less than the day number, so day 17 moves back 16 days to day 1; the time of
    ''' day is kept.
    ''' </summary>
    Public Shared Function GetFirstDayOfMonth(dtDate As Date) As Date
        Dim dtTo As Date = dtDate
        dtTo = dtTo.AddDays(-(dtTo.Day - 1))
        Return dtTo
    End Function
    ''' <summary>
    ''' Adds a month, then subtracts that date's day number. Example: from the 15th, the next
    ''' month's 15th minus 15 days is the last day of the original month; from the 31st of a 31-day
    ''' month followed by a 30-day month, AddMonths clamps to the 30th and subtracting 30 lands back
    ''' on the 31st.
    ''' </summary>
    Public Shared Function GetLastDayOfMonth(dtDate As Date) As Date
        Dim dtTo As Date = dtDate
        dtTo = dtTo.AddMonths(1)
        dtTo = dtTo.AddDays(-(dtTo.Day))
        Return dtTo
    End Function

End Class
