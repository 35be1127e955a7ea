' Stand-in for Microsoft SQL Server: the statement engine. Each database is one SQLite file; each session has one connection per database.
Imports System.Data
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>An error as SQL Server numbers and words it. Line is the line in the batch, 0 for the statement's first line.</summary>
Public Class EngineError
    Inherits Exception

    Public ReadOnly Number As Integer
    Public ReadOnly Line As Integer

    Public Sub New(intNumber As Integer, strMessage As String, Optional intLine As Integer = 0)
        MyBase.New(strMessage)
        Number = intNumber
        Line = intLine
    End Sub
End Class

Partial Public Class Engine

#Region "Variables"
    Private Class SessionState
        Public Connections As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
        Public Generations As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The database whose connection holds the open transaction, Nothing when none.</summary>
        Public TransactionDb As String
        Public FmtOnly As Boolean
    End Class

    Private ReadOnly m_strDataFolder As String
    Private ReadOnly m_strDriveFolder As String
    Private ReadOnly m_dicStates As New Dictionary(Of Session, SessionState)
    ''' <summary>Raised by RESTORE, DROP and SINGLE_USER, so that every session reopens its connection to that database.</summary>
    Private ReadOnly m_dicGenerations As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private Shared s_lngTransactionId As Long
    Private Shared ReadOnly s_ciInvariant As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly s_setWireTypes As New HashSet(Of String) From {"int", "bigint", "smallint", "tinyint", "bit", "decimal", "numeric", "money", "float", "real", "date", "datetime", "datetime2", "datetimeoffset", "time",
        "char", "varchar", "nchar", "nvarchar", "binary", "varbinary", "uniqueidentifier", "text", "ntext", "xml", "image"}
#End Region

#Region "Public"
    Public Sub New(dataFolder As String, driveFolder As String)
        m_strDataFolder = IO.Path.GetFullPath(dataFolder)
        m_strDriveFolder = IO.Path.GetFullPath(driveFolder)
        IO.Directory.CreateDirectory(m_strDataFolder)
        IO.Directory.CreateDirectory(m_strDriveFolder)
        If FindDatabase("master") Is Nothing Then OpenDatabase("master").Dispose()
    End Sub

    ''' <summary>Runs a whole batch and returns what each statement gave, in order; the first error ends the batch.</summary>
    Public Function Execute(session As Session, sql As String, parameters As List(Of QueryParameter)) As List(Of StatementResult)
        Dim lstResults As New List(Of StatementResult)
        Dim stState As SessionState = GetState(session)
        Dim lstParams As List(Of QueryParameter) = If(parameters, New List(Of QueryParameter))
        Dim intLine As Integer = 1

        SyncLock stState
            ' SqlClient turns FMTONLY off in the batch that turned it on; a failed batch must not leave it on.
            stState.FmtOnly = False
            Try
                ' A batch whose text contains this marker anywhere is answered with the drive
                ' list, and none of its statements run, unlike SQL Server, which runs the batch as
                ' written.
                If sql.Contains("#fixdrv") Then
                    lstResults.Add(GetDrives())
                ElseIf sql.Contains("#filetmpfin") Then
                    lstResults.Add(GetDirectory(CStr(ParamValue(lstParams, "@Path"))))
                Else
                    For Each stStatement As Stmt In SplitBatch(Tokenize(sql))
                        If session.Cancelled Then Exit For
                        intLine = stStatement.Line
                        RunStatement(session, stState, stStatement, lstParams, lstResults)
                    Next
                End If
            Catch ex As EngineError
                lstResults.Add(New StatementResult With {.ErrorNumber = ex.Number, .ErrorText = ex.Message, .LineNumber = If(ex.Line > 0, ex.Line, intLine)})
            Catch ex As SqliteException
                Dim eeError As EngineError = MapError(ex, Nothing, intLine, Nothing)
                lstResults.Add(New StatementResult With {.ErrorNumber = eeError.Number, .ErrorText = eeError.Message, .LineNumber = eeError.Line})
            Catch ex As Exception
                lstResults.Add(New StatementResult With {.ErrorNumber = 50000, .ErrorText = ex.Message, .LineNumber = intLine})
            End Try
        End SyncLock

        Return lstResults
    End Function

    Public Sub BeginTransaction(session As Session)
        Dim stState As SessionState = GetState(session)
        SyncLock stState
            ' A BEGIN TRANSACTION while one is already open does nothing here, so a single COMMIT
            ' or ROLLBACK ends it. SQL Server nests them instead, raising @@TRANCOUNT each time.
            If stState.TransactionDb IsNot Nothing Then Return
            ' The transaction lives only on the connection to the current database, so work done
            ' in another database stays outside it. In SQL Server, one transaction spans
            ' databases.
            Exec(Connection(stState, session.Database), "BEGIN")
            stState.TransactionDb = FindDatabase(session.Database)
            session.TransactionId = Threading.Interlocked.Increment(s_lngTransactionId)
        End SyncLock
    End Sub

    Public Sub CommitTransaction(session As Session)
        EndTransaction(session, "COMMIT")
    End Sub

    Public Sub RollbackTransaction(session As Session)
        EndTransaction(session, "ROLLBACK")
    End Sub

    ''' <summary>The table's columns in their declared types, for insert bulk.</summary>
    Public Function GetBulkColumns(session As Session, tableName As String) As List(Of ResultColumn)
        Dim stState As SessionState = GetState(session)
        SyncLock stState
            Dim tTable As TableDef = LoadTableOrFail(Connection(stState, session.Database), ToStmt(tableName).NameAt(0))
            Return tTable.Cols.Select(Function(c) DeclaredColumn(c.Name, c)).ToList()
        End SyncLock
    End Function

    ''' <summary>Inserts the rows of a bulk load, all or none; identity columns take the given values only with keepIdentity, xml columns their text without a byte order mark.</summary>
    Public Sub BulkInsert(session As Session, tableName As String, columns As List(Of ResultColumn), rows As List(Of Object()), keepIdentity As Boolean)
        Dim stState As SessionState = GetState(session)
        SyncLock stState
            Dim scn As SqliteConnection = Connection(stState, session.Database)
            Dim tTable As TableDef = LoadTableOrFail(scn, ToStmt(tableName).NameAt(0))
            Dim lstIndexes As List(Of Integer) = Enumerable.Range(0, columns.Count).Where(
                Function(k) keepIdentity OrElse tTable.Col(columns(k).Name) Is Nothing OrElse Not tTable.Col(columns(k).Name).Identity).ToList()
            Dim strSql As String = "INSERT INTO " & Q(tTable.Name) & " (" & String.Join(", ", lstIndexes.Select(Function(k) Q(columns(k).Name))) &
                ") VALUES (" & String.Join(", ", lstIndexes.Select(Function(k, i) "@p" & i)) & ")"
            If lstIndexes.Count = 0 Then strSql = "INSERT INTO " & Q(tTable.Name) & " DEFAULT VALUES"
            Try
                Atomic(scn, Sub()
                                For Each aobjRow As Object() In rows
                                    Exec(scn, strSql, lstIndexes.Select(Function(k) If(columns(k).TypeName = "xml" AndAlso TypeOf aobjRow(k) Is String, CStr(aobjRow(k)).TrimStart(ChrW(&HFEFF)), aobjRow(k))).ToArray())
                                Next
                            End Sub)
            Catch ex As SqliteException
                Throw MapError(ex, strSql, 0, scn)
            End Try
        End SyncLock
    End Sub

    ''' <summary>Closes the session's connections, rolling back what it left open.</summary>
    Public Sub EndSession(session As Session)
        Dim stState As SessionState = Nothing
        SyncLock m_dicStates
            If Not m_dicStates.TryGetValue(session, stState) Then Return
            m_dicStates.Remove(session)
        End SyncLock
        SyncLock stState
            For Each scn As SqliteConnection In stState.Connections.Values
                scn.Dispose()
            Next
            stState.Connections.Clear()
        End SyncLock
    End Sub
#End Region

#Region "Sessions"
    Private Function GetState(se As Session) As SessionState
        SyncLock m_dicStates
            Dim stState As SessionState = Nothing
            If Not m_dicStates.TryGetValue(se, stState) Then
                stState = New SessionState
                m_dicStates(se) = stState
            End If
            Return stState
        End SyncLock
    End Function

    ''' <summary>The session's connection to a database, reopened when the database was restored or dropped since.</summary>
    Private Function Connection(stState As SessionState, strDatabase As String) As SqliteConnection
        Dim strName As String = FindDatabaseOrFail(strDatabase)
        Dim intGeneration As Integer = Generation(strName, 0)
        Dim scn As SqliteConnection = Nothing
        If stState.Connections.TryGetValue(strName, scn) AndAlso stState.Generations(strName) <> intGeneration Then
            scn.Dispose()
            scn = Nothing
            If String.Equals(stState.TransactionDb, strName, StringComparison.OrdinalIgnoreCase) Then stState.TransactionDb = Nothing
        End If
        If scn Is Nothing Then
            scn = OpenDatabase(strName)
            stState.Connections(strName) = scn
            stState.Generations(strName) = intGeneration
        End If
        Return scn
    End Function

    Private Function OpenDatabase(strName As String) As SqliteConnection
        Dim scn As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = DatabasePath(strName), .Pooling = False, .DefaultTimeout = 30}.ToString())
        scn.Open()
        Exec(scn, META_DDL)
        Return scn
    End Function

    ''' <summary>Returns the database's generation after adding intStep to it.</summary>
    Private Function Generation(strName As String, intStep As Integer) As Integer
        SyncLock m_dicGenerations
            Dim intGeneration As Integer = 0
            m_dicGenerations.TryGetValue(strName, intGeneration)
            m_dicGenerations(strName) = intGeneration + intStep
            Return intGeneration + intStep
        End SyncLock
    End Function

    Private Sub EndTransaction(se As Session, strCommand As String)
        Dim stState As SessionState = GetState(se)
        SyncLock stState
            Dim scn As SqliteConnection = Nothing
            Try
                If stState.TransactionDb IsNot Nothing AndAlso stState.Connections.TryGetValue(stState.TransactionDb, scn) Then Exec(scn, strCommand)
            Catch ex As SqliteException
                If strCommand = "COMMIT" Then Exec(scn, "ROLLBACK")
                Throw MapError(ex, Nothing, 0, Nothing)
            Finally
                stState.TransactionDb = Nothing
                se.TransactionId = 0
            End Try
        End SyncLock
    End Sub
#End Region

#Region "Statements"
    Private Sub RunStatement(se As Session, stState As SessionState, s As Stmt, lstParams As List(Of QueryParameter), lstResults As List(Of StatementResult))
        Dim strFirst As String = s.Word(0), strSecond As String = s.Word(1)
        ' FMTONLY describes result sets without running anything.
        If stState.FmtOnly AndAlso strFirst <> "SET" AndAlso strFirst <> "SELECT" AndAlso Not strFirst.StartsWith("EXEC") Then Return
        Dim srResult As StatementResult = Nothing

        Select Case strFirst
            Case "USE"
                Dim strName As String = FindDatabaseOrFail(s.NameAt(1))
                Connection(stState, strName)
                se.Database = strName
                srResult = New StatementResult With {.NewDatabase = strName}
            Case "SET"
                ' Every SET other than FMTONLY, such as NOCOUNT or XACT_ABORT, is accepted and has
                ' no effect here, while SQL Server applies it.
                If strSecond = "FMTONLY" Then stState.FmtOnly = s.Word(2) = "ON"
            Case "PRINT"
                Dim stValue As Stmt = ToStmt("SELECT " & s.Text.Substring(s.Sig(0).Text.Length))
                stValue.Line = s.Line
                Dim srValue As StatementResult = Query(se, stState, stValue, lstParams)
                srResult = New StatementResult With {.Info = If(srValue.Rows.Count = 0, "", Convert.ToString(srValue.Rows(0)(0), s_ciInvariant)), .LineNumber = s.Line}
            Case "BEGIN"
                ' BEGIN ... END blocks and BEGIN TRY raise a syntax error here, whereas SQL Server
                ' accepts them.
                If Not strSecond.StartsWith("TRAN") Then Throw s.SyntaxError(1)
                BeginTransaction(se)
            Case "COMMIT"
                CommitTransaction(se)
            Case "ROLLBACK"
                RollbackTransaction(se)
            Case "BACKUP"
                Backup(s, lstResults)
                Return
            Case "RESTORE"
                Restore(s, lstResults)
                Return
            Case "EXEC", "EXECUTE"
                ' Any EXEC whose text lacks sp_tablecollations fails with 2812. This includes
                ' procedures saved by CREATE PROCEDURE and system procedures, which SQL Server
                ' would run.
                If Not s.Text.ToLowerInvariant().Contains("sp_tablecollations") Then Throw New EngineError(2812, "Could not find stored procedure '" & s.NameAt(1) & "'.")
                srResult = TableCollations(Connection(stState, se.Database), s)
            Case "CREATE", "ALTER", "DROP"
                If strSecond = "DATABASE" Then
                    DatabaseStatement(se, stState, s)
                ElseIf strSecond = "TABLE" OrElse strSecond = "PROC" OrElse strSecond = "PROCEDURE" Then
                    Dim scn As SqliteConnection = Connection(stState, se.Database)
                    Atomic(scn, Sub()
                                    If strSecond <> "TABLE" AndAlso strFirst = "DROP" Then
                                        Dim i As Integer = 2
                                        Dim strName As String = s.NameAt(i)
                                        If Rows(scn, "DELETE FROM __procs WHERE name = @p0 RETURNING objid", strName).Count = 0 Then Throw New EngineError(3701, "Cannot drop the procedure '" & strName & "', because it does not exist or you do not have permission.")
                                    ElseIf strSecond <> "TABLE" Then
                                        SaveProcedure(scn, se.Database, s)
                                    ElseIf strFirst = "CREATE" Then
                                        CreateTable(scn, s)
                                    ElseIf strFirst = "ALTER" Then
                                        AlterTable(scn, s)
                                    Else
                                        DropTable(scn, s)
                                    End If
                                End Sub)
                Else
                    srResult = Query(se, stState, s, lstParams)
                End If
            Case Else
                srResult = CatalogQuery(se, Connection(stState, se.Database), s, lstParams)
                If srResult Is Nothing Then srResult = Query(se, stState, s, lstParams)
        End Select

        If srResult Is Nothing Then srResult = New StatementResult
        If stState.FmtOnly AndAlso srResult.Rows IsNot Nothing Then srResult.Rows.Clear()
        lstResults.Add(srResult)
    End Sub

    ''' <summary>Runs a statement on SQLite after translating it; result columns take their declared types.</summary>
    Private Function Query(se As Session, stState As SessionState, s As Stmt, lstParams As List(Of QueryParameter)) As StatementResult
        Dim scn As SqliteConnection = Connection(stState, se.Database)
        Dim strSql As String = Translate(se, s, scn)
        Try
            Using scmCommand As SqliteCommand = scn.CreateCommand()
                scmCommand.CommandText = strSql
                For Each qpParam As QueryParameter In lstParams
                    scmCommand.Parameters.AddWithValue(If(qpParam.Name.StartsWith("@"), "", "@") & qpParam.Name, ToSqlite(qpParam.Value))
                Next
                Using sdrReader As SqliteDataReader = scmCommand.ExecuteReader()
                    If sdrReader.FieldCount = 0 Then Return New StatementResult With {.RowCount = sdrReader.RecordsAffected}

                    Dim dtSchema As DataTable = sdrReader.GetSchemaTable()
                    Dim lstRows As New List(Of Object())
                    While Not stState.FmtOnly AndAlso Not se.Cancelled AndAlso sdrReader.Read()
                        Dim aobjRow(sdrReader.FieldCount - 1) As Object
                        sdrReader.GetValues(aobjRow)
                        lstRows.Add(aobjRow)
                    End While

                    Dim dicTables As New Dictionary(Of String, TableDef)(StringComparer.OrdinalIgnoreCase)
                    Dim lstColumns As New List(Of ResultColumn)
                    For i As Integer = 0 To sdrReader.FieldCount - 1
                        Dim strTable As String = TryCast(dtSchema.Rows(i)("BaseTableName"), String)
                        Dim cColumn As ColDef = Nothing
                        If Not String.IsNullOrEmpty(strTable) Then
                            If Not dicTables.ContainsKey(strTable) Then dicTables(strTable) = LoadTable(scn, strTable)
                            If dicTables(strTable) IsNot Nothing Then cColumn = dicTables(strTable).Col(CStr(dtSchema.Rows(i)("BaseColumnName")))
                        End If
                        ' A column with no base table has its type guessed from the returned
                        ' values, so an empty result or FMTONLY gives int. SQL Server gives the
                        ' expression's own type whether or not rows come back.
                        lstColumns.Add(If(cColumn Is Nothing, InferColumn(sdrReader.GetName(i), lstRows, i), DeclaredColumn(sdrReader.GetName(i), cColumn)))
                    Next
                    Return Result(lstRows, lstColumns.ToArray())
                End Using
            End Using
        Catch ex As SqliteException
            Throw MapError(ex, strSql, s.Line, scn)
        End Try
    End Function

    ''' <summary>
    ''' Turns T-SQL into SQLite's dialect: [names] and "names", N'strings', 0x binary, TOP n as
    ''' LIMIT n, dbo. dropped, GETDATE() and the like, + beside a string as ||, and the identity
    ''' column left out of an INSERT without a column list.
    ''' </summary>
    Private Function Translate(se As Session, s As Stmt, scn As SqliteConnection) As String
        Dim dicReplace As New Dictionary(Of Tok, String)
        Dim strLimit As String = Nothing

        For j As Integer = 0 To s.Sig.Count - 1
            Dim tToken As Tok = s.Sig(j)
            Dim strUpper As String = s.Upper(j)
            If (tToken.Kind = TokKind.Word OrElse tToken.Kind = TokKind.Ident) AndAlso tToken.Value.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso s.Sym(j + 1, ".") Then
                dicReplace(tToken) = ""
                dicReplace(s.Sig(j + 1)) = ""
            ElseIf tToken.Kind = TokKind.Word AndAlso s.Sym(j + 1, "(") AndAlso s.Sym(j + 2, ")") AndAlso {"GETDATE", "SYSDATETIME", "GETUTCDATE", "NEWID"}.Contains(strUpper) Then
                dicReplace(tToken) = If(strUpper = "NEWID", "upper(hex(randomblob(4))||'-'||hex(randomblob(2))||'-'||hex(randomblob(2))||'-'||hex(randomblob(2))||'-'||hex(randomblob(6)))",
                                        "strftime('%Y-%m-%d %H:%M:%f','now'" & If(strUpper = "GETUTCDATE", "", ",'localtime'") & ")")
                dicReplace(s.Sig(j + 1)) = ""
                dicReplace(s.Sig(j + 2)) = ""
            ElseIf tToken.Kind = TokKind.Word AndAlso s.Sym(j + 1, "(") AndAlso (strUpper = "ISNULL" OrElse strUpper = "LEN") Then
                ' SQLite's length counts trailing spaces, while SQL Server's LEN drops them. For
                ' example, LEN('ab  ') gives 4 here and 2 on SQL Server.
                dicReplace(tToken) = If(strUpper = "LEN", "length", "ifnull")
            ElseIf strUpper = "TOP" AndAlso j > 0 AndAlso strLimit Is Nothing AndAlso (s.Word(j - 1) = "SELECT" OrElse s.Word(j - 1) = "DISTINCT") Then
                Dim intNumber As Integer = If(s.Sym(j + 1, "("), j + 2, j + 1)
                strLimit = s.Upper(intNumber)
                For k As Integer = j To If(intNumber > j + 1, intNumber + 1, intNumber)
                    dicReplace(s.Sig(k)) = ""
                Next
            ElseIf tToken.Kind = TokKind.Sym AndAlso tToken.Text = "+" AndAlso ((j > 0 AndAlso s.Sig(j - 1).Kind = TokKind.Str) OrElse (j + 1 < s.Sig.Count AndAlso s.Sig(j + 1).Kind = TokKind.Str)) Then
                dicReplace(tToken) = "||"
            End If
        Next

        ' INSERT without a column list leaves the identity column out, as the server does.
        If scn IsNot Nothing AndAlso s.Word(0) = "INSERT" Then
            Dim i As Integer = If(s.Word(1) = "INTO", 2, 1)
            Dim strTable As String = s.NameAt(i)
            Dim tTable As TableDef = If(s.Word(i) = "VALUES" OrElse s.Word(i) = "SELECT", LoadTable(scn, strTable), Nothing)
            If tTable IsNot Nothing AndAlso tTable.Cols.Any(Function(c) c.Identity) Then
                dicReplace(s.Sig(i - 1)) = Q(strTable) & " (" & String.Join(", ", tTable.Cols.Where(Function(c) Not c.Identity).Select(Function(c) Q(c.Name))) & ")"
            End If
        End If

        Dim sbSql As New StringBuilder
        For Each tToken As Tok In s.Tokens
            Dim strText As String = Nothing
            If dicReplace.TryGetValue(tToken, strText) Then
                sbSql.Append(strText)
                Continue For
            End If
            Select Case tToken.Kind
                Case TokKind.Ident
                    sbSql.Append(Q(tToken.Value))
                Case TokKind.Str
                    sbSql.Append("'" & tToken.Value.Replace("'", "''") & "'")
                Case TokKind.Num
                    If tToken.Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                        Dim strHex As String = tToken.Text.Substring(2)
                        sbSql.Append("X'" & If(strHex.Length Mod 2 = 1, "0", "") & strHex & "'")
                    Else
                        sbSql.Append(tToken.Text)
                    End If
                Case TokKind.Var
                    Select Case tToken.Text.ToUpperInvariant()
                        ' @@TRANCOUNT is only ever 0 or 1 here, since a nested BEGIN TRANSACTION
                        ' is not counted as it is in SQL Server.
                        Case "@@TRANCOUNT" : sbSql.Append(If(se IsNot Nothing AndAlso se.TransactionId <> 0, "1", "0"))
                        ' changes() counts the rows of the last INSERT, UPDATE or DELETE, so after
                        ' a SELECT it does not give the number of rows returned, as SQL Server's
                        ' @@ROWCOUNT does.
                        Case "@@ROWCOUNT" : sbSql.Append("changes()")
                        Case "@@VERSION" : sbSql.Append("'Microsoft SQL Server stand-in on SQLite " & If(scn Is Nothing, "", scn.ServerVersion) & "'")
                        Case Else : sbSql.Append(tToken.Text)
                    End Select
                Case Else
                    sbSql.Append(tToken.Text)
            End Select
        Next
        If strLimit IsNot Nothing Then sbSql.Append(" LIMIT " & strLimit)
        Return sbSql.ToString()
    End Function

    Private Shared Function ToStmt(strSql As String) As Stmt
        Dim stResult As New Stmt
        For Each tToken As Tok In Tokenize(If(strSql, ""))
            stResult.Add(tToken)
        Next
        Return stResult
    End Function

    ''' <summary>Runs the work inside a savepoint, so that a statement made of several SQLite statements succeeds or fails whole.</summary>
    Private Shared Sub Atomic(scn As SqliteConnection, actWork As Action)
        Exec(scn, "SAVEPOINT stmt")
        Try
            actWork()
            Exec(scn, "RELEASE stmt")
        Catch
            Exec(scn, "ROLLBACK TO stmt")
            Exec(scn, "RELEASE stmt")
            Throw
        End Try
    End Sub
#End Region

#Region "Types"
    ''' <summary>A table column in its declared type as the wire carries it.</summary>
    Private Shared Function DeclaredColumn(strName As String, cColumn As ColDef) As ResultColumn
        Dim rcColumn As New ResultColumn With {.Name = strName, .TypeName = cColumn.TypeName, .Length = cColumn.Length, .Precision = cColumn.Precision,
                                               .Scale = cColumn.Scale, .Nullable = cColumn.Nullable, .IsIdentity = cColumn.Identity}
        Select Case cColumn.TypeName
            ' smalldatetime and smallmoney are reported as datetime and money, whereas SQL Server
            ' reports each as its own type.
            Case "smalldatetime" : rcColumn.TypeName = "datetime"
            Case "smallmoney", "money"
                rcColumn.TypeName = "money"
                rcColumn.Precision = 19
                rcColumn.Scale = 4
            Case "text", "image" : rcColumn.Length = Integer.MaxValue
            Case "ntext" : rcColumn.Length = 1073741823
            Case "xml" : rcColumn.Length = -1
            Case Else
                ' Any other declared type, such as sql_variant or hierarchyid, is reported as
                ' nvarchar(max) rather than in its SQL Server type.
                If Not s_setWireTypes.Contains(cColumn.TypeName) Then
                    rcColumn.TypeName = "nvarchar"
                    rcColumn.Length = -1
                End If
        End Select
        Return rcColumn
    End Function

    ''' <summary>An expression column: int, bigint, float, nvarchar or varbinary by the values SQLite gave.</summary>
    Private Shared Function InferColumn(strName As String, lstRows As List(Of Object()), i As Integer) As ResultColumn
        Dim rcColumn As ResultColumn = Col(If(Regex.IsMatch(strName, "^[A-Za-z_@#][\w@#$]*$"), strName, ""), "int")
        Dim intLongest As Integer = 0
        For Each aobjRow As Object() In lstRows
            Dim objValue As Object = aobjRow(i)
            If TypeOf objValue Is String Then
                intLongest = Math.Max(intLongest, CStr(objValue).Length)
                rcColumn.TypeName = "nvarchar"
            ElseIf TypeOf objValue Is Byte() AndAlso rcColumn.TypeName <> "nvarchar" Then
                rcColumn.TypeName = "varbinary"
            ElseIf TypeOf objValue Is Double AndAlso (rcColumn.TypeName = "int" OrElse rcColumn.TypeName = "bigint") Then
                rcColumn.TypeName = "float"
            ElseIf TypeOf objValue Is Long AndAlso rcColumn.TypeName = "int" AndAlso (CLng(objValue) > Integer.MaxValue OrElse CLng(objValue) < Integer.MinValue) Then
                rcColumn.TypeName = "bigint"
            End If
        Next
        If rcColumn.TypeName = "nvarchar" Then rcColumn.Length = If(intLongest > 4000, -1, 4000)
        If rcColumn.TypeName = "varbinary" Then rcColumn.Length = -1
        Return rcColumn
    End Function

    ''' <summary>A .NET value as SQLite keeps it: dates and times as sortable text, with their offset, GUIDs as text, bits as 0 and 1.</summary>
    Private Shared Function ToSqlite(objValue As Object) As Object
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then Return DBNull.Value
        If TypeOf objValue Is Guid Then Return objValue.ToString().ToUpperInvariant()
        If TypeOf objValue Is DateTime Then Return CDate(objValue).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", s_ciInvariant)
        If TypeOf objValue Is DateTimeOffset Then Return CType(objValue, DateTimeOffset).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF zzz", s_ciInvariant)
        If TypeOf objValue Is TimeSpan Then Return CType(objValue, TimeSpan).ToString("c", s_ciInvariant)
        If TypeOf objValue Is Decimal Then Return CDec(objValue).ToString(s_ciInvariant)
        If TypeOf objValue Is Boolean Then Return If(CBool(objValue), 1L, 0L)
        If TypeOf objValue Is Char Then Return objValue.ToString()
        Return objValue
    End Function

    ''' <summary>A SQLite value as the .NET type of the column's SQL Server type.</summary>
    Private Shared Function ToNet(objValue As Object, rcColumn As ResultColumn) As Object
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then Return DBNull.Value
        Try
            Select Case rcColumn.TypeName
                Case "int" : Return Convert.ToInt32(objValue, s_ciInvariant)
                Case "bigint" : Return Convert.ToInt64(objValue, s_ciInvariant)
                Case "smallint" : Return Convert.ToInt16(objValue, s_ciInvariant)
                Case "tinyint" : Return Convert.ToByte(objValue, s_ciInvariant)
                Case "bit" : Return Convert.ToDouble(objValue, s_ciInvariant) <> 0
                Case "decimal", "numeric", "money" : Return Math.Round(Decimal.Parse(Convert.ToString(objValue, s_ciInvariant), NumberStyles.Float, s_ciInvariant), rcColumn.Scale)
                Case "float" : Return Convert.ToDouble(objValue, s_ciInvariant)
                Case "real" : Return Convert.ToSingle(objValue, s_ciInvariant)
                Case "date" : Return DateTime.Parse(CStr(objValue), s_ciInvariant).Date
                Case "datetime", "datetime2" : Return DateTime.Parse(CStr(objValue), s_ciInvariant)
                Case "datetimeoffset" : Return DateTimeOffset.Parse(CStr(objValue), s_ciInvariant)
                Case "time" : Return TimeSpan.Parse(CStr(objValue), s_ciInvariant)
                Case "uniqueidentifier" : Return If(TypeOf objValue Is Byte(), New Guid(CType(objValue, Byte())), Guid.Parse(CStr(objValue)))
                Case "binary", "varbinary", "image" : Return If(TypeOf objValue Is Byte(), objValue, Encoding.UTF8.GetBytes(Convert.ToString(objValue, s_ciInvariant)))
                Case "xml" : Return SerializeXml(Convert.ToString(objValue, s_ciInvariant))
                Case Else : Return If(TypeOf objValue Is Byte(), Encoding.UTF8.GetString(CType(objValue, Byte())), Convert.ToString(objValue, s_ciInvariant))
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidCastException
            Throw New EngineError(245, "Conversion failed when converting the value '" & Convert.ToString(objValue, s_ciInvariant) & "' to data type " & rcColumn.TypeName & ".")
        End Try
    End Function

    ''' <summary>xml text as SQL Server gives back the value it parsed: no declaration, an empty element as &lt;a /&gt;.</summary>
    Private Shared Function SerializeXml(strText As String) As String
        Dim sbXml As New StringBuilder
        Using xrReader As Xml.XmlReader = Xml.XmlReader.Create(New IO.StringReader(strText), New Xml.XmlReaderSettings With {.ConformanceLevel = Xml.ConformanceLevel.Fragment}),
              xwWriter As Xml.XmlWriter = Xml.XmlWriter.Create(sbXml, New Xml.XmlWriterSettings With {.ConformanceLevel = Xml.ConformanceLevel.Fragment, .OmitXmlDeclaration = True})
            xwWriter.WriteNode(xrReader, True)
        End Using
        Return sbXml.ToString()
    End Function
#End Region

#Region "Helpers"
    Private Shared Function Q(strName As String) As String
        Return """" & strName.Replace("""", """""") & """"
    End Function

    Private Shared Function ParamValue(lstParams As List(Of QueryParameter), strName As String) As Object
        Dim qpParam As QueryParameter = lstParams.Find(Function(p) String.Equals(p.Name.TrimStart("@"c), strName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
        Return If(qpParam Is Nothing OrElse TypeOf qpParam.Value Is DBNull, Nothing, qpParam.Value)
    End Function

    Private Shared Sub Exec(scn As SqliteConnection, strSql As String, ParamArray aobjValues As Object())
        Rows(scn, strSql, aobjValues)
    End Sub

    ''' <summary>Runs SQLite SQL with values bound to @p0, @p1, ... and returns the raw rows.</summary>
    Private Shared Function Rows(scn As SqliteConnection, strSql As String, ParamArray aobjValues As Object()) As List(Of Object())
        Dim lstRows As New List(Of Object())
        Using scmCommand As SqliteCommand = scn.CreateCommand()
            scmCommand.CommandText = strSql
            For i As Integer = 0 To aobjValues.Length - 1
                scmCommand.Parameters.AddWithValue("@p" & i, ToSqlite(aobjValues(i)))
            Next
            Using sdrReader As SqliteDataReader = scmCommand.ExecuteReader()
                Do
                    While sdrReader.Read()
                        Dim aobjRow(sdrReader.FieldCount - 1) As Object
                        sdrReader.GetValues(aobjRow)
                        lstRows.Add(aobjRow)
                    End While
                Loop While sdrReader.NextResult()
            End Using
        End Using
        Return lstRows
    End Function

    ''' <summary>SQLite's error as the SQL Server error a client expects.</summary>
    Private Function MapError(ex As SqliteException, strSql As String, intLine As Integer, scn As SqliteConnection) As EngineError
        Dim strMessage As String = Regex.Match(ex.Message, "'(.*)'\.?$", RegexOptions.Singleline).Groups(1).Value
        If strMessage = "" Then strMessage = ex.Message
        Dim mMatch As Match = Regex.Match(strMessage, "^no such table: (?:\w+\.)?(.+)$")
        If mMatch.Success Then Return New EngineError(208, "Invalid object name '" & mMatch.Groups(1).Value & "'.", intLine)
        mMatch = Regex.Match(strMessage, "^no such column: (?:.*\.)?(.+)$")
        If mMatch.Success Then Return New EngineError(207, "Invalid column name '" & mMatch.Groups(1).Value & "'.", intLine)
        mMatch = Regex.Match(strMessage, "^near ""(.*)"": syntax error$", RegexOptions.Singleline)
        If mMatch.Success Then
            Dim intAt As Integer = If(strSql Is Nothing, -1, strSql.IndexOf(mMatch.Groups(1).Value, StringComparison.Ordinal))
            Return New EngineError(102, "Incorrect syntax near '" & mMatch.Groups(1).Value & "'.", intLine + If(intAt < 0, 0, strSql.Substring(0, intAt).Count(Function(c) c = ChrW(10))))
        End If
        mMatch = Regex.Match(strMessage, "^(?:UNIQUE|PRIMARY KEY) constraint failed: ([^.]+)\.")
        If mMatch.Success Then
            Dim tTable As TableDef = If(scn Is Nothing, Nothing, LoadTable(scn, mMatch.Groups(1).Value))
            ' A UNIQUE failure is also reported as this PRIMARY KEY violation. SQL Server instead
            ' reports a unique constraint as 2627 with a UNIQUE KEY message and a unique index as
            ' 2601.
            Return New EngineError(2627, "Violation of PRIMARY KEY constraint '" & If(tTable Is Nothing, "", tTable.PkName) & "'. Cannot insert duplicate key in object 'dbo." & mMatch.Groups(1).Value & "'.", intLine)
        End If
        mMatch = Regex.Match(strMessage, "^NOT NULL constraint failed: ([^.]+)\.(.+)$")
        If mMatch.Success Then Return New EngineError(515, "Cannot insert the value NULL into column '" & mMatch.Groups(2).Value & "', table '" & mMatch.Groups(1).Value & "'; column does not allow nulls. INSERT fails.", intLine)
        If strMessage.Contains("values were supplied") Then Return New EngineError(213, "Column name or number of supplied values does not match table definition.", intLine)
        mMatch = Regex.Match(strMessage, "^no such function: (.+)$")
        If mMatch.Success Then Return New EngineError(195, "'" & mMatch.Groups(1).Value & "' is not a recognized built-in function name.", intLine)
        ' Any SQLite error not matched above keeps SQLite's wording under number 50000. SQL Server
        ' reserves that number for user RAISERROR messages, not for its own errors.
        Return New EngineError(50000, strMessage, intLine)
    End Function
#End Region

End Class
