' Generates a SQL Server script for one table and writes it to a text file, optionally copying the
' finished file into the TableScript property. Callers set the option properties, pass a
' ConnectionInfo to Connection, then call GenerateScript. GenerateScript writes the pre text and
' the rows of a pre select. If a table name is given and found, it then writes the delete-data,
' drop, create, index and insert sections in that order, followed by the post select rows and the
' post text. Each section reads catalog views or table data through the connection's SqlProcessor
' and throws ApplicationException when a call returns nonzero. GenerateScript turns any exception
' into a -1 result with a message. The private SQL builder functions at the end supply the catalog
' queries, each keyed by object name.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports System.Text.RegularExpressions

''' <summary>
''' All options live in fields, and GenerateScript never resets them. A reused instance therefore
''' keeps earlier settings, and a temp file path chosen on one run is reused on later runs.
''' </summary>
Public Class ScriptBuilder
    Implements IDisposable

    '---------------------------------------------------------------------
    '   Purpose : Provide functionality for generating sql script for
    '             for an entire database

    '---------------------------------------------------------------------
#Region " Class variables "

    ''' <summary>
    ''' Set only by Connection. Every Build method dereferences it, so it must be assigned before
    ''' GenerateScript is used with a table or a select statement.
    ''' </summary>
    Private c_oConnection As ConnectionInfo
    ''' <summary>
    ''' Width of one indent level. Nested lines use multiples of it, for example 4 * 6 = 24 spaces
    ''' before each column of CREATE TABLE.
    ''' </summary>
    Private c_iTabSpaces As Integer = 4
    ''' <summary>
    ''' Only ever padded with PadRight to produce indent strings of the needed width.
    ''' </summary>
    Private c_sEmptySpace As String = String.Empty
    ''' <summary>
    ''' Recomputed by every GenerateScript call. The delete, drop, create, index and insert sections
    ''' are written only while it is True.
    ''' </summary>
    Private c_bTableExists As Boolean = False
    Private c_sTableName As String = String.Empty
    ''' <summary>
    ''' Appended verbatim after the data select and after DELETE FROM, so the text must carry its
    ''' own WHERE keyword.
    ''' </summary>
    Private c_sTableWhereClause As String = String.Empty
    ''' <summary>
    ''' Takes effect only when IncludeInserts is True and TableWhereClause is not blank.
    ''' </summary>
    Private c_bIncludeDeleteByWhere As Boolean = False
    Private c_bIncludeDropTable As Boolean = False
    Private c_bIncludeCreateTable As Boolean = False
    Private c_bIncludeIndexes As Boolean = False
    Private c_bIncludeInserts As Boolean = False
    Private c_bIncludeDeleteTableData As Boolean = False
    Private c_sInsertIfNotExistsSQL As String = String.Empty
    ''' <summary>
    ''' When left empty, GenerateScript creates a temp file and stores its path here.
    ''' </summary>
    Private c_sScriptOutputPath As String = String.Empty
    ''' <summary>
    ''' Appending happens only when the file already exists. Otherwise the file is created or
    ''' overwritten.
    ''' </summary>
    Private c_bAppendScript As Boolean = False
    ''' <summary>
    ''' Name of a selected column. A comment line is written each time its value changes from the
    ''' previous row. It is ignored while CommentBreakBySQLValue is set.
    ''' </summary>
    Private c_sCommentBreakByColumnValue As String = String.Empty
    Private c_sCommentBreakBySQLValue As String = String.Empty
    ''' <summary>
    ''' Appended verbatim after the where clause, so it must carry ORDER BY itself. The row order it
    ''' gives also decides where comment breaks fall.
    ''' </summary>
    Private c_sTableOrderByClause As String = String.Empty
    ''' <summary>
    ''' Filled by OutputScriptToString after a run with WriteScriptToProperty set. It holds the
    ''' whole file, including content appended by earlier runs.
    ''' </summary>
    Private c_sTableScript As String = String.Empty
    Private c_bAddSpaceBetweenInsert As Boolean = False
    Private c_bWriteScriptToProperty As Boolean = False
    Private c_sScriptPreText As String = String.Empty
    Private c_sScriptPostText As String = String.Empty
    ''' <summary>
    ''' A select whose rows each contribute their first column as one script line, written before
    ''' the table sections.
    ''' </summary>
    Private c_sPreScriptSPExecuteSelectStatement As String = String.Empty
    ''' <summary>
    ''' Same as the pre select, but its lines are written after the table sections and before the
    ''' post text.
    ''' </summary>
    Private c_sPostScriptSPExecuteSelectStatement As String = String.Empty
    ''' <summary>
    ''' No initializer, so it starts as False.
    ''' </summary>
    Private c_bAddSpaceBetweenStatements As Boolean

#End Region

#Region " Interface Properties "

    Public Property TableScript() As String
        Get
            Return c_sTableScript
        End Get
        Set(value As String)
            c_sTableScript = value
        End Set
    End Property

    Public Property TableName() As String
        Get
            ' Returned trimmed, so generated SQL and query parameters use the trimmed name.
            ' GenerateScript's blank test reads the untrimmed field.
            Return c_sTableName.Trim
        End Get
        Set(ByVal Value As String)
            c_sTableName = Value
        End Set
    End Property

    Public Property TableWhereClause() As String
        Get
            Return c_sTableWhereClause
        End Get
        Set(ByVal Value As String)
            c_sTableWhereClause = Value
        End Set
    End Property

    Public Property IncludeDeleteByWhere() As Boolean
        Get
            Return c_bIncludeDeleteByWhere
        End Get
        Set(ByVal Value As Boolean)
            c_bIncludeDeleteByWhere = Value
        End Set
    End Property

    Public Property IncludeDropTable() As Boolean
        Get
            Return c_bIncludeDropTable
        End Get
        Set(ByVal Value As Boolean)
            c_bIncludeDropTable = Value
        End Set
    End Property

    Public Property IncludeCreateTable() As Boolean
        Get
            Return c_bIncludeCreateTable
        End Get
        Set(ByVal Value As Boolean)
            c_bIncludeCreateTable = Value
        End Set
    End Property

    Public Property IncludeIndexes() As Boolean
        Get
            Return c_bIncludeIndexes
        End Get
        Set(ByVal Value As Boolean)
            c_bIncludeIndexes = Value
        End Set
    End Property

    Public Property IncludeInserts() As Boolean
        Get
            Return c_bIncludeInserts
        End Get
        Set(ByVal Value As Boolean)
            c_bIncludeInserts = Value
        End Set
    End Property

    Public Property IncludeDeleteTableData() As Boolean
        Get
            Return c_bIncludeDeleteTableData
        End Get
        Set(ByVal Value As Boolean)
            c_bIncludeDeleteTableData = Value
        End Set
    End Property

    Public Property InsertIfNotExistsSQL() As String
        Get
            Return c_sInsertIfNotExistsSQL
        End Get
        Set(ByVal Value As String)
            c_sInsertIfNotExistsSQL = Value
        End Set
    End Property

    Public Property ScriptOutputPath() As String
        Get
            Return c_sScriptOutputPath
        End Get
        Set(ByVal Value As String)
            c_sScriptOutputPath = Value
        End Set
    End Property

    Public Property AppendScript() As Boolean
        Get
            Return c_bAppendScript
        End Get
        Set(ByVal Value As Boolean)
            c_bAppendScript = Value
        End Set
    End Property

    Public Property CommentBreakByColumnValue() As String
        Get
            Return c_sCommentBreakByColumnValue
        End Get
        Set(ByVal Value As String)
            c_sCommentBreakByColumnValue = Value
        End Set
    End Property

    Public Property CommentBreakBySQLValue() As String
        Get
            Return c_sCommentBreakBySQLValue
        End Get
        Set(ByVal Value As String)
            c_sCommentBreakBySQLValue = Value
        End Set
    End Property

    Public Property AddSpaceBetweenInsert() As Boolean
        Get
            Return c_bAddSpaceBetweenInsert
        End Get
        Set(ByVal Value As Boolean)
            c_bAddSpaceBetweenInsert = Value
        End Set
    End Property

    Public Property AddSpaceBetweenStatements() As Boolean
        Get
            Return c_bAddSpaceBetweenStatements
        End Get
        Set(ByVal Value As Boolean)
            c_bAddSpaceBetweenStatements = Value
        End Set
    End Property

    Public Property WriteScriptToProperty() As Boolean
        Get
            Return c_bWriteScriptToProperty
        End Get
        Set(ByVal Value As Boolean)
            c_bWriteScriptToProperty = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to every SqlProcessor call. It is False when no connection has been supplied.
    ''' </summary>
    Public ReadOnly Property IsSQLTransactionInUse() As Boolean
        Get
            If c_oConnection IsNot Nothing Then
                Return c_oConnection.SqlTransactionInUse(String.Empty)
            End If
            Return False
        End Get
    End Property

    Public Property TableOrderByClause() As String
        Get
            Return c_sTableOrderByClause
        End Get
        Set(ByVal Value As String)
            c_sTableOrderByClause = Value
        End Set
    End Property

    Public Property ScriptPreText() As String
        Get
            Return c_sScriptPreText
        End Get
        Set(value As String)
            c_sScriptPreText = value
        End Set
    End Property

    ''' <summary>
    ''' Text written verbatim at the very end of the script, after the post select lines.
    ''' </summary>
    Public Property ScripPostText() As String
        Get
            Return c_sScriptPostText
        End Get
        Set(value As String)
            c_sScriptPostText = value
        End Set
    End Property

    Public Property PreScriptSPExecuteSelectStatement() As String
        Get
            Return c_sPreScriptSPExecuteSelectStatement
        End Get
        Set(value As String)
            c_sPreScriptSPExecuteSelectStatement = value
        End Set
    End Property

    Public Property PostScriptSPExecuteSelectStatement() As String
        Get
            Return c_sPostScriptSPExecuteSelectStatement
        End Get
        Set(value As String)
            c_sPostScriptSPExecuteSelectStatement = value
        End Set
    End Property

#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Keeps a reference to the given ConnectionInfo and always returns 0.
    ''' </summary>
    Public Function Connection(ByRef oConnectionInfo As ConnectionInfo) As Integer
        Dim iRtnValue As Integer = 0

        Connection = iRtnValue
        c_oConnection = oConnectionInfo

    End Function

    ''' <summary>
    ''' Returns 0 on success, or -1 with the reason in sRtnErrMsg. The file is opened before the
    ''' table check, so a missing table still leaves a file holding the pre text and pre select
    ''' lines, and TableScript is not refreshed on that path. The table sections run in the order
    ''' delete data, drop, create, indexes, inserts, so the generated script empties or removes the
    ''' old table before recreating and filling it.
    ''' </summary>
    Public Function GenerateScript(ByRef sRtnErrMsg As String) As Integer
        Dim iRtnValue As Integer = 0
        Dim sTableDeleteScript As Object = Nothing

        Try

            '   Determine if no file specified
            If String.IsNullOrEmpty(c_sScriptOutputPath) Then
                ' GetTempFileName creates an empty file, so when AppendScript is True the append
                ' branch below opens that empty file.
                c_sScriptOutputPath = System.IO.Path.GetTempFileName
            End If

            '   Create/Append to the script file.
            Dim oOutputFile As System.IO.StreamWriter
            If System.IO.File.Exists(c_sScriptOutputPath) AndAlso c_bAppendScript = True Then
                oOutputFile = System.IO.File.AppendText(c_sScriptOutputPath)
            Else
                oOutputFile = System.IO.File.CreateText(c_sScriptOutputPath)
            End If

            ' The Using disposes the writer on every exit, including the early Return -1 and any
            ' exception.
            Using oOutputFile

                '   Output any pre script commands
                BuildCustomScript(c_sScriptPreText, oOutputFile)

                '   Output any preprocessing sql statements
                BuildScriptFromSelect(c_sPreScriptSPExecuteSelectStatement, oOutputFile)

                '   Check if table specified.
                If String.IsNullOrWhiteSpace(c_sTableName) Then
                    ' A blank name skips the table check, and only the custom text and select
                    ' output are written.
                    c_bTableExists = False
                Else
                    ' The check looks up sys.objects by name alone, without filtering by schema or
                    ' object type.
                    c_bTableExists = TableExists()
                    If Not TableExists() Then
                        ' The message uses the trimmed TableName.
                        sRtnErrMsg = "GenerateScript: Table not found: " & TableName
                        Return -1
                    End If
                End If

                '   If table is specified then output the script for this
                '   table.
                If c_bTableExists Then

                    '   Build delete table data
                    BuildDeleteTableData(oOutputFile)

                    '   Build drop table data
                    BuildDropTableScript(oOutputFile)

                    '   Build create table
                    BuildCreateTableScript(oOutputFile)

                    '   Build indexes
                    BuildIndexScript(oOutputFile)

                    '   Build inserts
                    BuildInsertScript(oOutputFile)

                End If

                '   Output any post processing sql statements
                BuildScriptFromSelect(c_sPostScriptSPExecuteSelectStatement, oOutputFile)

                '   Output any post script commands
                BuildCustomScript(c_sScriptPostText, oOutputFile)

                '   Flush file buffers
                oOutputFile.Flush()
                oOutputFile.Close()
            End Using

            '   Check if script rebuild required
            If Me.WriteScriptToProperty Then
                ' Runs only after the Using block has closed the writer, because it reopens the
                ' same path for reading.
                OutputScriptToString()
            End If

        Catch ex As Exception
            ' Catches ApplicationException carrying a SqlProcessor message as well as IO errors.
            ' Whatever had been written before the failure stays in the file.
            sRtnErrMsg = "GenerateScript: " & ex.Message
            iRtnValue = -1
        End Try

        Return iRtnValue

    End Function

    ''' <summary>
    ''' Runs TableExistsSQL, which always yields one row of 1 or 0. A nonzero scalar means an object
    ''' with that name exists. A failed call throws instead of returning False.
    ''' </summary>
    Private Function TableExists() As Boolean
        Dim iRtnValue As Integer = 0
        Dim sRtnErrMsg As String = String.Empty
        Dim oScalar As Object = Nothing
        Dim bTableExists As Boolean = False

        Using oCommand As New SqlClient.SqlCommand

            '   Return the sql statement that checks whether the table exists
            oCommand.CommandText = TableExistsSQL()
            ' Compared against sys.objects.name in TableExistsSQL.
            oCommand.Parameters.Add("@name", SqlDbType.VarChar).Value = Me.TableName

            '   Execute the query
            iRtnValue = c_oConnection.SqlProcessor.ReturnSingleValue(oCommand, Me.IsSQLTransactionInUse, oScalar, sRtnErrMsg)
            If iRtnValue <> 0 Then
                Throw New System.ApplicationException(sRtnErrMsg)
            End If

            'Check if the table was found
            bTableExists = oScalar IsNot Nothing AndAlso Not Information.IsDBNull(oScalar) AndAlso CType(oScalar, Integer) <> 0

        End Using

        Return bTableExists

    End Function

    ''' <summary>
    ''' Whitespace-only text writes nothing. Other text goes out as a single WriteLine, keeping any
    ''' line breaks it contains.
    ''' </summary>
    Private Sub BuildCustomScript(ByVal sCustomText As String, ByRef oStreamWriter As System.IO.StreamWriter)
        If String.IsNullOrWhiteSpace(sCustomText) Then
            Return
        End If
        Dim oCustomStatementScript As String = sCustomText
        oStreamWriter.WriteLine(oCustomStatementScript)
        If Me.c_bAddSpaceBetweenStatements Then
            oStreamWriter.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Runs an arbitrary select and writes column 0 of each row as one line. DBNull.ToString gives
    ''' an empty string, so a null value produces an empty line. A blank statement writes nothing
    ''' and touches no connection.
    ''' </summary>
    Private Sub BuildScriptFromSelect(ByVal sCustomSelect As String, ByRef oStreamWriter As System.IO.StreamWriter)

        '   If no preprocessing sql then returning nothing
        If String.IsNullOrWhiteSpace(sCustomSelect) Then
            Return
        End If

        Dim iRtnValue As Integer = 0
        Dim sRtnErrMsg As String = String.Empty
        Dim oDataTable As New DataTable
        Dim bManagedTransaction As Boolean = False

        '   Execute select statement.
        Using oCommand As New System.Data.SqlClient.SqlCommand

            '   Set sql statement
            oCommand.CommandText = sCustomSelect

            '   Execute the query
            iRtnValue = c_oConnection.SqlProcessor.ReturnValues(oCommand, Me.IsSQLTransactionInUse, oDataTable, bManagedTransaction, sRtnErrMsg)
            If iRtnValue <> 0 Then
                Throw New System.ApplicationException(sRtnErrMsg)
            End If

            '   Write the sql statements to the output file
            For Each oRow As DataRow In oDataTable.Rows
                ' Columns after the first are ignored.
                oStreamWriter.WriteLine(oRow(0).ToString)
                If c_bAddSpaceBetweenStatements Then
                    oStreamWriter.WriteLine()
                End If
            Next

        End Using

    End Sub

    ''' <summary>
    ''' Example output for table Orders: IF OBJECT_ID('[dbo].[Orders]') IS NOT NULL, BEGIN, EXEC
    ''' SP_EXECUTESQL N'delete from [dbo].[Orders]', END. The guard lets the script run against a
    ''' database that lacks the table. The schema is always written as dbo.
    ''' </summary>
    Private Sub BuildDeleteTableData(ByRef oStreamWriter As System.IO.StreamWriter)
        If Not IncludeDeleteTableData Then
            Return
        End If

        oStreamWriter.WriteLine("IF OBJECT_ID('[dbo].[" & TableName & "]') IS NOT NULL")
        oStreamWriter.WriteLine("BEGIN")
        oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces) & "EXEC SP_EXECUTESQL N'delete from [dbo].[" & TableName & "]'")
        oStreamWriter.WriteLine("END")
        If c_bAddSpaceBetweenStatements Then
            oStreamWriter.WriteLine()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same guarded pattern as BuildDeleteTableData, so the drop is skipped where the
    ''' table is absent.
    ''' </summary>
    Private Sub BuildDropTableScript(ByRef oStreamWriter As System.IO.StreamWriter)

        If Not IncludeDropTable Then
            Return
        End If

        oStreamWriter.WriteLine("IF OBJECT_ID('[dbo].[" & TableName & "]') IS NOT NULL")
        oStreamWriter.WriteLine("BEGIN")
        oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces) & "EXEC SP_EXECUTESQL N'drop table [dbo].[" & TableName & "]'")
        oStreamWriter.WriteLine("END")
        If c_bAddSpaceBetweenStatements Then
            oStreamWriter.WriteLine()
        End If

    End Sub

    ''' <summary>
    ''' Reads the column definitions ordered by column_id and writes one EXEC SP_EXECUTESQL N'CREATE
    ''' TABLE ...' statement. Unlike the delete and drop sections, it has no OBJECT_ID guard.
    ''' </summary>
    Private Sub BuildCreateTableScript(ByRef oStreamWriter As System.IO.StreamWriter)

        Dim iRtnValue As Integer = 0
        Dim sRtnErrMsg As String = String.Empty
        Dim bManagedTransaction As Boolean = False

        If Not IncludeCreateTable Then
            Return
        End If

        Dim oDataTable As New DataTable
        Dim iColumnCount As Integer = 0

        '   Execute select statement.
        Using oCommand As New System.Data.SqlClient.SqlCommand

            '   Set sql statement
            oCommand.CommandText = GetColumnInfoSQL()
            oCommand.Parameters.Add("@tablename", SqlDbType.VarChar).Value = TableName

            '   Execute the query
            iRtnValue = c_oConnection.SqlProcessor.ReturnValues(oCommand, Me.IsSQLTransactionInUse, oDataTable, bManagedTransaction, sRtnErrMsg)
            If iRtnValue <> 0 Then
                Throw New System.ApplicationException(sRtnErrMsg)
            End If

        End Using

        '   Write the create table statement
        oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces) & "EXEC SP_EXECUTESQL N'CREATE TABLE [dbo].[" & TableName & "] (")
        ' iColumnCount counts the rows written so far, so that the last column can be told apart
        ' from the others.
        For Each oRow As DataRow In oDataTable.Rows
            iColumnCount = iColumnCount + 1
            ' Each column starts with 24 spaces, then its bracketed name and bracketed type name.
            oStreamWriter.Write(c_sEmptySpace.PadRight(c_iTabSpaces * 6) & "[" & oRow("column_name") & "] [" & oRow("type_name") & "] ")

            '   Build the length of the field
            If oRow("is_rowguidcol") = True Then
                oStreamWriter.Write("ROWGUIDCOL ")
            ElseIf oRow("is_identity") = True Then
                oStreamWriter.Write("IDENTITY(1,1) ")
            Else

                '   Build the length of the field based on the data type
                Select Case oRow("type_name").ToString
                    Case "varchar", "char", "varbinary", "binary"
                        ' max_length is used as is for these single-byte types, for example 50
                        ' gives (50). A value of -1 gives (max).
                        oStreamWriter.Write("(" & If(oRow("max_length") = -1, "max", oRow("max_length").ToString) & ") ")
                    Case "nvarchar", "nchar"
                        ' max_length counts bytes, two per character; -1 is max, here and above.
                        oStreamWriter.Write("(" & If(oRow("max_length") = -1, "max", oRow("max_length") \ 2) & ") ")
                    Case "decimal"
                        ' For example, precision 18 and scale 2 give (18,2).
                        oStreamWriter.Write("(" & oRow("precision").ToString & "," & oRow("scale").ToString & ") ")
                    Case Else

                End Select
            End If

            ' is_nullable decides the final word of each column definition.
            If oRow("is_nullable") = True Then
                oStreamWriter.Write("NULL")
            Else
                oStreamWriter.Write("NOT NULL")
            End If
            ' With three columns, a comma and line break follow the first and second columns only.
            ' The third is closed by the line below.
            If iColumnCount < oDataTable.Rows.Count Then
                oStreamWriter.Write("," & Environment.NewLine)
            End If

        Next
        ' Closes the column list and the N'...' literal passed to sp_executesql.
        oStreamWriter.WriteLine(")'")
        If c_bAddSpaceBetweenStatements Then
            oStreamWriter.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Reads all indexes of the table, then runs a second query per index to get its columns. It
    ''' writes one CREATE INDEX per index, guarded so that rerunning the script skips indexes that
    ''' already exist. An index that yields no column rows is skipped.
    ''' </summary>
    Private Sub BuildIndexScript(ByRef oStreamWriter As System.IO.StreamWriter)

        Dim sPadChar As String = String.Empty
        Dim iRtnValue As Integer = 0
        Dim sRtnErrMsg As String = String.Empty

        If Not IncludeIndexes Then
            Return
        End If

        Dim oTableIndexDataTable As New DataTable
        Dim oIndexColumnDataTable As New DataTable
        Dim bManagedTransaction As Boolean = False

        '   Get all of the indexes for the table.
        Using oCommand As New System.Data.SqlClient.SqlCommand

            '   Return the sql statement that returns the indexes of the table
            oCommand.CommandText = GetTableIndexSQL()
            ' Any failure of this query or the per-index queries below throws, which ends the
            ' whole script run.
            oCommand.Parameters.Add("@table_name", SqlDbType.VarChar, 255).Value = Me.TableName

            '   Execute the query
            iRtnValue = c_oConnection.SqlProcessor.ReturnValues(oCommand, Me.IsSQLTransactionInUse, oTableIndexDataTable, bManagedTransaction, sRtnErrMsg)

            '   Check for failure
            If iRtnValue <> 0 Then
                Throw New System.ApplicationException(sRtnErrMsg)
            End If

        End Using

        '   Check if no indexes for table
        If oTableIndexDataTable Is Nothing OrElse oTableIndexDataTable.Rows.Count < 1 Then
            Return
        End If

        '   Get the index columns and build index sql
        Dim oRow As DataRow
        Dim bFirstColumnInIndex As Boolean

        For Each oRow In oTableIndexDataTable.Rows
            Using oCommand2 As New System.Data.SqlClient.SqlCommand

                '   Return the sql statement that returns the columns of the
                '   index
                oCommand2.CommandText = GetIndexColumnInfoSQL()
                oCommand2.Parameters.Add("@table_name", SqlDbType.VarChar, 255).Value = Me.TableName
                ' index_id identifies the index within the table, so it selects just this index's
                ' columns.
                oCommand2.Parameters.Add("@index_id", SqlDbType.Int).Value = CType(oRow("index_id"), Integer)

                '   Execute the query
                iRtnValue = c_oConnection.SqlProcessor.ReturnValues(oCommand2, Me.IsSQLTransactionInUse, oIndexColumnDataTable, bManagedTransaction, sRtnErrMsg)

                '   Check for failure
                If iRtnValue <> 0 Then
                    Throw New System.ApplicationException(sRtnErrMsg)
                End If

            End Using

            '   Check if no index columns
            If oIndexColumnDataTable Is Nothing OrElse oIndexColumnDataTable.Rows.Count < 1 Then
                Continue For
            End If

            ' Checks sysindexes by index name and table object id before creating, which makes the
            ' statement safe to rerun.
            oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces * 2) & "IF NOT EXISTS (select null from sysindexes where name = '" & oRow("index_name") & "' and id = object_id ('[dbo].[" & TableName & "]'))")
            oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces * 3) & "Begin")
            oStreamWriter.Write(c_sEmptySpace.PadRight(c_iTabSpaces * 4) & "EXEC sp_executesql N'CREATE ")

            '   Add uniqueness constraint
            If CType(oRow("is_unique"), Boolean) = True Then
                oStreamWriter.Write("UNIQUE ")
            End If

            '   Add clustered constraint
            If oRow("type_desc").ToString.Trim.ToUpper = "CLUSTERED" Then
                oStreamWriter.Write("CLUSTERED ")
            ElseIf oRow("type_desc").ToString.Trim.ToUpper = "NONCLUSTERED" Then
                oStreamWriter.Write("NONCLUSTERED ")
            End If

            '   Add index name
            oStreamWriter.Write("INDEX " & oRow("index_name") & " on " & TableName & "(")

            '   List the columns names for the index
            bFirstColumnInIndex = True
            For Each oIndexRow As DataRow In oIndexColumnDataTable.Rows
                If Not bFirstColumnInIndex Then
                    oStreamWriter.Write(",")
                End If
                oStreamWriter.Write(oIndexRow("column_name"))
                bFirstColumnInIndex = False
            Next
            oStreamWriter.Write(")'" & Environment.NewLine)
            oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces * 3) & "End")
        Next


        ' A single blank line follows the whole index section, not each index.
        If c_bAddSpaceBetweenStatements Then
            oStreamWriter.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Optionally writes a DELETE by the where clause, then reads the column list, excluding
    ''' identity columns and one system type id. It selects the table data with the where and order
    ''' clauses, then for each row writes an optional comment break, an optional IF NOT EXISTS
    ''' wrapper and one EXEC sp_executesql INSERT statement.
    ''' </summary>
    Private Sub BuildInsertScript(ByRef oStreamWriter As System.IO.StreamWriter)

        Dim iRtnValue As Integer = 0
        Dim sRtnErrMsg As String = String.Empty

        If Not IncludeInserts Then
            Return
        End If

        Dim oColumnDataTable As New DataTable
        Dim oDataTable As New DataTable()
        Dim bFirstColumn As Boolean = False
        Dim bManagedTransaction1 As Boolean = False
        Dim oStringBuilder As New System.Text.StringBuilder
        Dim sColumnList As String = String.Empty
        Dim sPrevCommentBreak As String = String.Empty
        Dim oSQLParameters As New List(Of String)

        '   Build the delete script
        If c_bIncludeDeleteByWhere AndAlso Not String.IsNullOrWhiteSpace(c_sTableWhereClause) Then
            ' This DELETE runs directly, not through sp_executesql, and has no existence guard.
            oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces) & "DELETE FROM " & Me.TableName & " " & Me.TableWhereClause)
            If c_bAddSpaceBetweenStatements Then
                oStreamWriter.WriteLine()
            End If
        End If

        '   Get the table column list
        Using oCommand As New System.Data.SqlClient.SqlCommand
            oCommand.CommandText = GetTableColumnListSQL()
            oCommand.Parameters.Add("@name", SqlDbType.Char, 255).Value = Me.TableName
            iRtnValue = c_oConnection.SqlProcessor.ReturnValues(oCommand, Me.IsSQLTransactionInUse, oColumnDataTable, bManagedTransaction1, sRtnErrMsg)
            If iRtnValue <> 0 Then
                Throw New System.ApplicationException(sRtnErrMsg)
            End If
        End Using

        '   Build the string of columns
        bFirstColumn = True
        For Each oRow As DataRow In oColumnDataTable.Rows
            If Not bFirstColumn Then
                oStringBuilder.Append(",")
            End If
            oStringBuilder.Append(oRow("name").ToString)
            bFirstColumn = False
        Next
        sColumnList = oStringBuilder.ToString

        '   Get all of the data for the table
        bManagedTransaction1 = False
        Using oCommand As New System.Data.SqlClient.SqlCommand

            '   Return the sql statement that returns the data of the table
            oCommand.CommandText = GetTableDataSQL(sColumnList)

            '   Execute the query
            iRtnValue = c_oConnection.SqlProcessor.ReturnValues(oCommand, Me.IsSQLTransactionInUse, oDataTable, bManagedTransaction1, sRtnErrMsg)

            '   Check for failure
            If iRtnValue <> 0 Then
                Throw New System.ApplicationException(sRtnErrMsg)
            End If

        End Using

        '   Get all of the sql parameters for the comment break sql
        If Not String.IsNullOrEmpty(c_sCommentBreakBySQLValue) Then
            ' The comment-break SQL does not change per row, so its parameter names are parsed
            ' once here.
            oSQLParameters = GetSQLParameters(c_sCommentBreakBySQLValue)
        End If

        Dim sCommentBreak As String

        '   Loop through each of the rows and create the insert statements
        For Each oRow1 As DataRow In oDataTable.Rows
            ' The SQL-based comment break takes precedence, and CommentBreakByColumnValue is only
            ' consulted when it is empty.
            If Not String.IsNullOrEmpty(c_sCommentBreakBySQLValue) Then

                '   Build the comment break sql statement
                sCommentBreak = String.Empty
                Using oCommand As New SqlClient.SqlCommand
                    oCommand.CommandText = c_sCommentBreakBySQLValue
                    For Each sSQLParam As String In oSQLParameters
                        ' Dropping the leading @ turns @CustomerId into the column name
                        ' CustomerId. That column must be in the selected data, or the row lookup
                        ' throws.
                        Dim sFieldName As String = sSQLParam.Remove(0, 1)
                        ' Runs one catalog query per parameter per row to pick the parameter type.
                        Dim oDataType As System.Data.SqlDbType = GetSQLColumnType(sSQLParam)
                        oCommand.Parameters.Add(sSQLParam, oDataType)
                        If oDataType = SqlDbType.UniqueIdentifier Then
                            ' The Guid is rebuilt from the row value's string form.
                            oCommand.Parameters(sSQLParam).Value = New System.Guid(oRow1(sFieldName).ToString)
                        Else
                            oCommand.Parameters(sSQLParam).Value = oRow1(sFieldName)
                        End If
                    Next
                    Dim oScalar As Object = Nothing
                    Dim sValue As String = String.Empty

                    '   Execute the query
                    iRtnValue = c_oConnection.SqlProcessor.ReturnSingleValue(oCommand, Me.IsSQLTransactionInUse, oScalar, sRtnErrMsg)
                    If iRtnValue <> 0 Then
                        Throw New System.ApplicationException(sRtnErrMsg)
                    End If

                    ' A null result becomes an empty string. Because the previous-break tracker
                    ' starts empty, a leading run of empty values writes no comment; for example,
                    ' values "", "", "A" write one break, before the third row.
                    sValue = If(oScalar Is Nothing OrElse Information.IsDBNull(oScalar), String.Empty, oScalar.ToString)
                    ' String.Compare here is case-sensitive, so "abc" followed by "ABC" counts as
                    ' a change.
                    If String.Compare(sPrevCommentBreak, sValue) <> 0 Then
                        ' Each break is written as a blank line, then the indented value after --.
                        oStreamWriter.WriteLine("")
                        oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces) & "--" & sValue)
                        sPrevCommentBreak = sValue
                    End If

                End Using
            Else
                If Not String.IsNullOrEmpty(c_sCommentBreakByColumnValue) Then
                    ' A DBNull column value reads as an empty string, so it follows the same
                    ' empty-start rule as the SQL-based break.
                    If String.Compare(sPrevCommentBreak, oRow1(c_sCommentBreakByColumnValue).ToString) <> 0 Then
                        oStreamWriter.WriteLine("")
                        oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces) & "--" & oRow1(c_sCommentBreakByColumnValue).ToString)
                        sPrevCommentBreak = oRow1(c_sCommentBreakByColumnValue).ToString
                    End If
                End If
            End If

            Dim sInsertSQL As String

            '   Add insert if not exists portion
            If Not String.IsNullOrWhiteSpace(c_sInsertIfNotExistsSQL) Then

                '   Build the select sql 
                sInsertSQL = c_sEmptySpace.PadRight(c_iTabSpaces) & "IF NOT EXISTS ( " & c_sInsertIfNotExistsSQL & " )"
                Dim oSQLParams As New List(Of String)
                ' Every @name in the query must match a column of the selected data, since its
                ' value is read from the current row.
                oSQLParams = GetSQLParameters(c_sInsertIfNotExistsSQL)
                Dim oColumnData As DataColumn
                For Each oSQLParam As String In oSQLParams
                    Dim sColumnName As String = oSQLParam.Remove(0, 1)
                    Dim sValue As String = ""

                    'Get the column
                    oColumnData = oDataTable.Columns(sColumnName)

                    If oDataTable.Columns(sColumnName).DataType Is GetType(System.Guid) Then
                        sValue = "'" & oRow1(sColumnName).ToString & "'"
                    ElseIf oDataTable.Columns(sColumnName).DataType Is GetType(String) Then
                        ' The IF NOT EXISTS test runs directly, not through sp_executesql, so
                        ' quotes are doubled only once: O'Brien becomes N'O''Brien'. TrimEnd drops
                        ' trailing padding, the same as in the insert values.
                        sValue = oRow1(sColumnName).ToString.TrimEnd.Replace("'", "''")
                        sValue = "N'" & sValue & "'"
                    ElseIf oDataTable.Columns(sColumnName).DataType Is GetType(System.DateTime) Then
                        sValue = "'" & CDate(oRow1(sColumnName)).ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "'"
                    ElseIf oDataTable.Columns(sColumnName).DataType Is GetType(Boolean) Then
                        sValue = If(CType(oRow1(sColumnName), Boolean), "1", "0")
                    ElseIf oDataTable.Columns(sColumnName).DataType Is GetType(Byte()) Then
                        sValue = "0x" & BitConverter.ToString(CType(oRow1(sColumnName), Byte())).Replace("-", "")
                    Else
                        sValue = oRow1(sColumnName).ToString
                    End If
                    ' Replace swaps each occurrence of the parameter for the literal. For example,
                    ' select 1 from T where Id = @Id with Id 42 becomes IF NOT EXISTS ( select 1
                    ' from T where Id = 42 ).
                    sInsertSQL = sInsertSQL.Replace(oSQLParam, sValue)
                Next
                oStreamWriter.WriteLine(sInsertSQL)
                oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces) & "BEGIN")
            End If

            '   Build the insert statement
            oStreamWriter.Write(c_sEmptySpace.PadRight(c_iTabSpaces) & "EXEC sp_executesql N'INSERT INTO " & Me.TableName & "(")
            bFirstColumn = True
            For c1 As Integer = 0 To oDataTable.Columns.Count - 1
                If Not bFirstColumn Then
                    oStreamWriter.Write(",")
                End If
                oStreamWriter.Write(oDataTable.Columns(c1).ColumnName.ToString)
                bFirstColumn = False
            Next
            oStreamWriter.Write(") VALUES (")
            bFirstColumn = True
            For c1 As Integer = 0 To oDataTable.Columns.Count - 1
                If Not bFirstColumn Then
                    oStreamWriter.Write(",")
                End If
                ' DBNull is tested first for every type, so a null value is written as an unquoted
                ' NULL.
                If Information.IsDBNull(oRow1(c1)) Then
                    oStreamWriter.Write("NULL")
                Else
                    If oDataTable.Columns(c1).DataType Is GetType(System.Guid) Then
                        ' The doubled quotes become single quotes inside the dynamic SQL, so the
                        ' Guid arrives as a quoted string.
                        oStreamWriter.Write("''" & oRow1(c1).ToString & "''")
                    ElseIf oDataTable.Columns(c1).DataType Is GetType(String) Then
                        Dim sValue As String = String.Empty
                        ' The insert text sits inside an N'...' literal passed to sp_executesql,
                        ' so quotes are doubled twice. Each quote in the value becomes four, and
                        ' the wrapping '' becomes one quote inside the dynamic SQL. Example:
                        ' O'Brien is written as N''O''''Brien'', sp_executesql receives N'O''Brien',
                        ' and the row gets O'Brien. The N keeps characters outside the code page.
                        sValue = oRow1(c1).ToString.TrimEnd.Replace("'", "''''")
                        oStreamWriter.Write("N''" & sValue & "''")
                    ElseIf oDataTable.Columns(c1).DataType Is GetType(System.DateTime) Then
                        ' ISO 8601 reads the same in every language and keeps the milliseconds.
                        oStreamWriter.Write("''" & CDate(oRow1(c1)).ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "''")
                    ElseIf oDataTable.Columns(c1).DataType Is GetType(Boolean) Then
                        ' A Boolean is written as the bit literals 1 or 0.
                        oStreamWriter.Write(If(CType(oRow1(c1), Boolean), "1", "0"))
                    ElseIf oDataTable.Columns(c1).DataType Is GetType(Byte()) Then
                        ' Binary values are written as a 0x hexadecimal literal.
                        oStreamWriter.Write("0x" & BitConverter.ToString(CType(oRow1(c1), Byte())).Replace("-", ""))
                    Else
                        ' Other types, such as integers, are written as their ToString text
                        ' without quotes, for example 42.
                        oStreamWriter.Write(oRow1(c1).ToString)
                    End If
                End If
                bFirstColumn = False
            Next
            ' Closes the VALUES list and the outer N'...' literal.
            oStreamWriter.Write(")'" & Environment.NewLine)
            If Not String.IsNullOrWhiteSpace(c_sInsertIfNotExistsSQL) Then
                oStreamWriter.WriteLine(c_sEmptySpace.PadRight(c_iTabSpaces) & "END")
            End If
            ' Either flag adds one blank line after each insert.
            If Me.c_bAddSpaceBetweenInsert Or c_bAddSpaceBetweenStatements Then
                oStreamWriter.WriteLine()
            End If
        Next

    End Sub

    Private Function GetSQLParameters(sSQL As String) As List(Of String)
        Dim oParameters As New List(Of String)

        Dim strPattern As String = "(?<Parameter>@\w*)"
        Dim regex = New Regex(strPattern)
        For Each oMatch As Match In regex.Matches(sSQL)
            If oMatch.Success Then
                oParameters.Add(oMatch.Value.ToString)
            End If
        Next

        Return oParameters
    End Function

    ''' <summary>
    ''' Looks up the systypes name of the column named by the parameter (minus its @) and parses it
    ''' into SqlDbType, ignoring case. For example, int gives Int and uniqueidentifier gives
    ''' UniqueIdentifier. A type name with no SqlDbType member makes Enum.Parse throw, which
    ''' GenerateScript reports as an error.
    ''' </summary>
    Private Function GetSQLColumnType(sFieldName As String) As System.Data.SqlDbType
        Dim iRtnValue As Integer = 0
        Dim sRtnErrMsg As String = String.Empty
        Dim oScalar As Object = Nothing
        Dim bColumnTypeExists As Boolean = False
        Dim iColumnType As System.Data.SqlDbType

        'return the column type
        Using oCommand As New SqlClient.SqlCommand
            oCommand.CommandText = GetColumnTypeInfoSQL()

            oCommand.Parameters.Add("@tablename", SqlDbType.VarChar).Value = TableName
            oCommand.Parameters.Add("@columnname", SqlDbType.VarChar).Value = sFieldName.Remove(0, 1)

            '   Execute the query
            iRtnValue = c_oConnection.SqlProcessor.ReturnSingleValue(oCommand, Me.IsSQLTransactionInUse, oScalar, sRtnErrMsg)
            If iRtnValue <> 0 Then
                Throw New System.ApplicationException(sRtnErrMsg)
            End If

            iColumnType = [Enum].Parse(GetType(SqlDbType), oScalar.ToString, True)

        End Using

        Return If(Not Information.IsDBNull(oScalar) AndAlso oScalar IsNot Nothing, iColumnType, SqlDbType.VarChar)

    End Function

    ''' <summary>
    ''' Rebuilds TableScript from the whole output file, line by line. The final ReadLine returns
    ''' Nothing, and AppendLine adds only a line break for it, so the string ends with one extra
    ''' empty line.
    ''' </summary>
    Private Sub OutputScriptToString()
        Dim oStringBuilder As New System.Text.StringBuilder
        Using oFileStream As New System.IO.StreamReader(c_sScriptOutputPath)
            Dim sInputSciptLine As String = String.Empty
            c_sTableScript = String.Empty
            Do
                sInputSciptLine = oFileStream.ReadLine
                oStringBuilder.AppendLine(sInputSciptLine)
            Loop Until sInputSciptLine Is Nothing
            oFileStream.Close()
        End Using
        c_sTableScript = oStringBuilder.ToString
    End Sub

#Region "SQL Return Methods"

    Private Function GetTableRowSQL() As String
        Dim sRtnSQL As String = String.Empty

        sRtnSQL = "select * from " & c_sTableName

        Return sRtnSQL
    End Function

    ''' <summary>
    ''' Returns one row per column in column_id order. Joining systypes on xusertype to user_type_id
    ''' gives the name of the column's declared type.
    ''' </summary>
    Private Function GetColumnInfoSQL() As String
        Dim sRtnSQL As String = String.Empty

        '   Build sql to return column names.
        sRtnSQL = "SELECT  SYS.COLUMNS.name as column_name "
        sRtnSQL = sRtnSQL & "       ,SYS.SYSTYPES.name as type_name "
        sRtnSQL = sRtnSQL & "       ,SYS.COLUMNS.max_length "
        sRtnSQL = sRtnSQL & "       ,SYS.COLUMNS.precision "
        sRtnSQL = sRtnSQL & "       ,SYS.COLUMNS.scale "
        sRtnSQL = sRtnSQL & "       ,SYS.COLUMNS.is_nullable "
        sRtnSQL = sRtnSQL & "       ,SYS.COLUMNS.is_rowguidcol "
        sRtnSQL = sRtnSQL & "       ,SYS.COLUMNS.is_identity "
        sRtnSQL = sRtnSQL & "FROM    SYS.objects  "
        sRtnSQL = sRtnSQL & "        INNER JOIN SYS.columns ON SYS.COLUMNS.object_id = SYS.objects.object_id "
        sRtnSQL = sRtnSQL & "        INNER JOIN SYS.systypes ON SYS.SYSTYPES.xusertype = SYS.COLUMNS.user_type_id "
        sRtnSQL = sRtnSQL & "WHERE   SYS.objects.name = @tablename "
        sRtnSQL = sRtnSQL & "ORDER BY  "
        sRtnSQL = sRtnSQL & "        SYS.columns.column_id "

        Return sRtnSQL
    End Function

    ''' <summary>
    ''' Returns the type name of one column, selected by table and column name.
    ''' </summary>
    Private Function GetColumnTypeInfoSQL() As String
        Dim sRtnSQL As String = String.Empty

        '   Build sql to return the column type.
        sRtnSQL = "SELECT  SYS.SYSTYPES.name as type_name "
        sRtnSQL = sRtnSQL & "FROM    SYS.objects  "
        sRtnSQL = sRtnSQL & "        INNER JOIN SYS.columns ON SYS.COLUMNS.object_id = SYS.objects.object_id "
        sRtnSQL = sRtnSQL & "        INNER JOIN SYS.systypes ON SYS.SYSTYPES.xusertype = SYS.COLUMNS.user_type_id "
        sRtnSQL = sRtnSQL & "WHERE   SYS.objects.name = @tablename "
        sRtnSQL = sRtnSQL & "AND     SYS.COLUMNS.name = @columnname "

        Return sRtnSQL
    End Function

    ''' <summary>
    ''' Identity columns are excluded, and column_id ordering keeps the inserted columns in table
    ''' order.
    ''' </summary>
    Private Function GetTableColumnListSQL() As String
        Dim sRtnSQL As String = String.Empty

        ' Build the SQL to get the column list
        sRtnSQL = "select  sys.columns.name "
        sRtnSQL = sRtnSQL & "from    sys.objects  "
        sRtnSQL = sRtnSQL & "        INNER JOIN SYS.columns ON SYS.COLUMNS.object_id = SYS.objects.object_id "
        sRtnSQL = sRtnSQL & "where   sys.objects.name = @name "
        sRtnSQL = sRtnSQL & "and     sys.columns.is_identity = 0 "
        sRtnSQL = sRtnSQL & "and     sys.columns.system_type_id not in (189) "
        sRtnSQL = sRtnSQL & "order by sys.columns.column_id "

        Return sRtnSQL
    End Function

    ''' <summary>
    ''' For example, columns A,B with WHERE X = 1 and ORDER BY A give select A,B from Orders WHERE X
    ''' = 1 ORDER BY A. Each clause is added only when non-blank.
    ''' </summary>
    Private Function GetTableDataSQL(ByVal sColumnList As String) As String
        Dim sRtnSQL As String = String.Empty

        '   Build sql select statement
        sRtnSQL = "select " & sColumnList & " from " & Me.TableName

        '   Check for where clause
        If Not String.IsNullOrWhiteSpace(c_sTableWhereClause) Then
            sRtnSQL = sRtnSQL & " " & c_sTableWhereClause
        End If

        '   Check for order by (for insert statement generation)
        If Not String.IsNullOrWhiteSpace(c_sTableOrderByClause) Then
            sRtnSQL = sRtnSQL & " " & c_sTableOrderByClause
        End If

        Return sRtnSQL
    End Function

    ''' <summary>
    ''' Returns one row per sys.indexes entry of the table, ordered by index_id.
    ''' </summary>
    Private Function GetTableIndexSQL() As String
        Dim sRtnSQL As String = String.Empty

        sRtnSQL = "SELECT  sys.objects.name as table_name "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.name as index_name "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.index_id "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.is_unique "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.is_primary_key "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.type_desc "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.is_unique_constraint        "
        sRtnSQL = sRtnSQL & "FROM    SYS.objects  "
        sRtnSQL = sRtnSQL & "        inner join sys.indexes on sys.indexes.object_id = sys.objects.object_id "
        sRtnSQL = sRtnSQL & "WHERE   SYS.objects.name = @TABLE_NAME "
        sRtnSQL = sRtnSQL & "order by index_id "

        Return sRtnSQL
    End Function

    ''' <summary>
    ''' Joins index_columns to columns so that each row names one column of the chosen index.
    ''' index_column_id ordering keeps the key order.
    ''' </summary>
    Private Function GetIndexColumnInfoSQL() As String
        Dim sRtnSQL As String = String.Empty

        sRtnSQL = "SELECT  sys.objects.name as table_name "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.name as index_name "
        sRtnSQL = sRtnSQL & "       ,sys.columns.name as column_name "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.is_unique "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.is_primary_key "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.type_desc "
        sRtnSQL = sRtnSQL & "       ,sys.indexes.is_unique_constraint "
        sRtnSQL = sRtnSQL & "FROM    SYS.objects  "
        sRtnSQL = sRtnSQL & "        inner join sys.columns on sys.columns.object_id = sys.objects.object_id "
        sRtnSQL = sRtnSQL & "        inner join sys.indexes on sys.indexes.object_id = sys.objects.object_id "
        sRtnSQL = sRtnSQL & "        inner join sys.index_columns on sys.index_columns.object_id = sys.indexes.object_id and "
        sRtnSQL = sRtnSQL & "                                        sys.index_columns.index_id = sys.indexes.index_id and "
        sRtnSQL = sRtnSQL & "                                        sys.index_columns.column_id = sys.columns.column_id "
        sRtnSQL = sRtnSQL & "WHERE   SYS.objects.name = @table_name "
        sRtnSQL = sRtnSQL & "AND     SYS.indexes.index_id = @index_id "
        sRtnSQL = sRtnSQL & "order by sys.index_columns.index_id,index_column_id "

        Return sRtnSQL

    End Function

    ''' <summary>
    ''' Always yields exactly one row holding 1 or 0.
    ''' </summary>
    Private Function TableExistsSQL() As String
        Dim sRtnSQL As String = String.Empty

        sRtnSQL = "select case when exists (select 1 from sys.objects where name = @name)      "
        sRtnSQL = sRtnSQL & "            then 1 "
        sRtnSQL = sRtnSQL & "            else 0 "
        sRtnSQL = sRtnSQL & "        end as tableexists "

        Return sRtnSQL
    End Function

#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The class owns no disposable resources, so disposing only records that Dispose ran.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
