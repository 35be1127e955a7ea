' Stand-in for Microsoft SQL Server: tables, their declared types and constraints, procedures and the catalog views.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Partial Public Class Engine

#Region "Declarations"
    ''' <summary>A column as declared on SQL Server. DefaultText is in the server's stored form, for example ((0)).</summary>
    Private Class ColDef
        Public Name As String
        Public TypeName As String
        Public Length As Integer
        Public Precision As Integer
        Public Scale As Integer
        Public Nullable As Boolean = True
        Public Identity As Boolean
        Public Seed As Long = 1
        Public Increment As Long = 1
        Public DefaultText As String
        Public DefaultName As String
    End Class

    ''' <summary>A table as declared, kept as JSON in the database's __meta table so that transactions undo DDL.</summary>
    Private Class TableDef
        Public Name As String
        Public PkName As String
        Public PkCols As New List(Of String)
        Public Cols As New List(Of ColDef)

        Public Function Col(strName As String) As ColDef
            Return Cols.Find(Function(c) String.Equals(c.Name, strName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Private Shared ReadOnly s_joOptions As New JsonSerializerOptions With {.IncludeFields = True}
    Private Const META_DDL As String = "CREATE TABLE IF NOT EXISTS __meta (name TEXT PRIMARY KEY COLLATE NOCASE, def TEXT); CREATE TABLE IF NOT EXISTS __procs (objid INTEGER PRIMARY KEY, name TEXT COLLATE NOCASE, body BLOB, encrypted INT)"
#End Region

#Region "Metadata"
    Private Function LoadTable(scn As SqliteConnection, strName As String) As TableDef
        Dim lstRows As List(Of Object()) = Rows(scn, "SELECT def FROM __meta WHERE name = @p0", strName)
        If lstRows.Count = 0 Then Return Nothing
        Return JsonSerializer.Deserialize(Of TableDef)(CStr(lstRows(0)(0)), s_joOptions)
    End Function

    Private Function LoadTableOrFail(scn As SqliteConnection, strName As String) As TableDef
        Dim tTable As TableDef = LoadTable(scn, strName)
        If tTable Is Nothing Then Throw New EngineError(208, "Invalid object name '" & strName & "'.")
        Return tTable
    End Function

    ''' <summary>
    ''' Writes the SQLite table from the definition. An existing table is rebuilt (new table, rows
    ''' copied, old one dropped), the usual way to change a SQLite table's columns or key.
    ''' </summary>
    Private Sub SaveTable(scn As SqliteConnection, tTable As TableDef, blnNew As Boolean)
        Dim lstDefs As New List(Of String)
        For Each cColumn As ColDef In tTable.Cols
            Dim strDef As String = Q(cColumn.Name) & " " & Affinity(cColumn.TypeName)
            If Not cColumn.Nullable AndAlso Not cColumn.Identity Then strDef &= " NOT NULL"
            If cColumn.DefaultText IsNot Nothing Then strDef &= " DEFAULT (" & Translate(Nothing, ToStmt(cColumn.DefaultText), Nothing) & ")"
            ' SQLite's NOCASE folds only the ASCII letters A-Z. Here, text compares
            ' case-insensitively for those letters alone, unlike SQL Server's case-insensitive
            ' collations, which also fold non-ASCII letters.
            If Affinity(cColumn.TypeName) = "TEXT" AndAlso cColumn.TypeName <> "xml" Then strDef &= " COLLATE NOCASE"
            lstDefs.Add(strDef)
        Next
        If tTable.PkCols.Count > 0 Then lstDefs.Add("PRIMARY KEY (" & String.Join(", ", tTable.PkCols.Select(AddressOf Q)) & ")")

        If blnNew Then
            Exec(scn, "CREATE TABLE " & Q(tTable.Name) & " (" & String.Join(", ", lstDefs) & ")")
        Else
            Dim lstOld As List(Of String) = Rows(scn, "SELECT name FROM pragma_table_info(@p0)", tTable.Name).Select(Function(r) CStr(r(0))).ToList()
            Dim strCommon As String = String.Join(", ", tTable.Cols.Where(Function(c) lstOld.Contains(c.Name, StringComparer.OrdinalIgnoreCase)).Select(Function(c) Q(c.Name)))
            Exec(scn, "CREATE TABLE __rebuild (" & String.Join(", ", lstDefs) & ")")
            ' Columns new to the table are left out of this copy, so SQLite fills the existing
            ' rows with the column's DEFAULT. SQL Server leaves a nullable added column NULL in
            ' existing rows unless WITH VALUES is given, which ParseColumn rejects as a syntax
            ' error.
            Exec(scn, "INSERT INTO __rebuild (" & strCommon & ") SELECT " & strCommon & " FROM " & Q(tTable.Name))
            Exec(scn, "DROP TABLE " & Q(tTable.Name))
            Exec(scn, "ALTER TABLE __rebuild RENAME TO " & Q(tTable.Name))
        End If

        ' A new identity column numbers the rows it finds; later rows get the next value from a trigger.
        For Each cColumn As ColDef In tTable.Cols.Where(Function(c) c.Identity)
            Exec(scn, "UPDATE " & Q(tTable.Name) & " SET " & Q(cColumn.Name) & " = " & cColumn.Seed & " + (rowid - 1) * " & cColumn.Increment & " WHERE " & Q(cColumn.Name) & " IS NULL")
            ' A row without a value gets the largest value present plus the increment, so values
            ' freed by deleting the highest rows are handed out again. SQL Server's identity keeps
            ' counting from its last value: with rows 1 to 3, delete 3 and insert, and this gives
            ' 3 where SQL Server gives 4.
            Exec(scn, "CREATE TRIGGER " & Q("__identity_" & tTable.Name) & " AFTER INSERT ON " & Q(tTable.Name) & " WHEN NEW." & Q(cColumn.Name) & " IS NULL BEGIN UPDATE " & Q(tTable.Name) &
                 " SET " & Q(cColumn.Name) & " = (SELECT IFNULL(MAX(" & Q(cColumn.Name) & ") + " & cColumn.Increment & ", " & cColumn.Seed & ") FROM " & Q(tTable.Name) & ") WHERE rowid = NEW.rowid; END")
        Next

        Exec(scn, "INSERT INTO __meta (name, def) VALUES (@p0, @p1) ON CONFLICT(name) DO UPDATE SET def = excluded.def", tTable.Name, JsonSerializer.Serialize(tTable, s_joOptions))
    End Sub

    Private Shared Function Affinity(strType As String) As String
        Select Case strType
            Case "int", "bigint", "smallint", "tinyint", "bit" : Return "INT"
            Case "float", "real" : Return "REAL"
            ' With NUMERIC affinity, SQLite may keep a non-integral value as an 8-byte float, so
            ' decimal and money can lose the exact scale SQL Server keeps.
            Case "decimal", "numeric", "money", "smallmoney" : Return "NUMERIC"
            Case "binary", "varbinary", "image", "timestamp" : Return "BLOB"
            Case Else : Return "TEXT"
        End Select
    End Function

    ''' <summary>Writes a default as SQL Server stores it: a number as ((0)), anything else as (expression).</summary>
    Private Shared Function CanonicalDefault(strExpression As String) As String
        Dim strInner As String = strExpression.Trim()
        While strInner.StartsWith("(") AndAlso strInner.EndsWith(")") AndAlso ClosingParen(strInner) = strInner.Length - 1
            strInner = strInner.Substring(1, strInner.Length - 2).Trim()
        End While
        If Regex.IsMatch(strInner, "^[-+]?\d+(\.\d+)?$") Then Return "((" & strInner & "))"
        If Regex.IsMatch(strInner, "^\w+\(\)$") Then strInner = strInner.ToLowerInvariant()
        Return "(" & strInner & ")"
    End Function

    Private Shared Function ClosingParen(strText As String) As Integer
        Dim intDepth As Integer = 0
        For i As Integer = 0 To strText.Length - 1
            If strText(i) = "("c Then intDepth += 1
            If strText(i) = ")"c Then intDepth -= 1
            If intDepth = 0 Then Return i
        Next
        Return -1
    End Function

    ''' <summary>A generated constraint name in the server's pattern, e.g. PK__Orders__1A2B3C4D5E6F7081.</summary>
    Private Shared Function ConstraintName(strPrefix As String, strTable As String, strColumn As String) As String
        Dim strHex As String = Guid.NewGuid().ToString("N").ToUpperInvariant()
        Dim strTablePart As String = Left(strTable, If(strColumn Is Nothing, 8, 9))
        If strColumn Is Nothing Then Return strPrefix & "__" & strTablePart & "__" & strHex.Substring(0, 16)
        Return strPrefix & "__" & strTablePart & "__" & Left(strColumn, 5) & "__" & strHex.Substring(0, 8)
    End Function
#End Region

#Region "Tables"
    ''' <summary>Reads a column definition: name, type with its size or precision, then NULL, NOT NULL, IDENTITY, DEFAULT, CONSTRAINT and PRIMARY KEY.</summary>
    Private Function ParseColumn(s As Stmt, ByRef i As Integer, tTable As TableDef, blnAlter As Boolean) As ColDef
        Dim cColumn As New ColDef With {.Name = s.NameAt(i)}
        If i >= s.Sig.Count Then Throw s.SyntaxError(i)
        cColumn.TypeName = s.Sig(i).Value.ToLowerInvariant()
        i += 1
        Dim intFirst As Integer = -2, intSecond As Integer = -2
        If s.Sym(i, "(") Then
            i += 1
            intFirst = If(s.Upper(i) = "MAX", -1, CInt(Val(s.Upper(i))))
            i += 1
            If s.Sym(i, ",") Then
                intSecond = CInt(Val(s.Upper(i + 1)))
                i += 2
            End If
            s.Expect(i, ")")
        End If
        Select Case cColumn.TypeName
            Case "decimal", "numeric"
                cColumn.Precision = If(intFirst = -2, 18, intFirst)
                cColumn.Scale = If(intSecond = -2, 0, intSecond)
            Case "datetime2", "time", "datetimeoffset"
                cColumn.Scale = If(intFirst = -2, 7, intFirst)
            Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary"
                cColumn.Length = If(intFirst = -2, 1, intFirst)
        End Select

        Dim strConstraint As String = Nothing
        While i < s.Sig.Count AndAlso Not s.Sym(i, ",") AndAlso Not s.Sym(i, ")")
            Select Case s.Upper(i)
                Case "NOT"
                    If s.Upper(i + 1) <> "NULL" Then Throw s.SyntaxError(i + 1)
                    cColumn.Nullable = False
                    i += 2
                Case "NULL"
                    cColumn.Nullable = True
                    i += 1
                Case "IDENTITY"
                    If blnAlter Then Throw New EngineError(156, "Incorrect syntax near the keyword 'IDENTITY'.", s.Sig(i).Line)
                    cColumn.Identity = True
                    cColumn.Nullable = False
                    i += 1
                    If s.Sym(i, "(") Then
                        cColumn.Seed = CLng(Val(s.Upper(i + 1)))
                        cColumn.Increment = CLng(Val(s.Upper(i + 3)))
                        i += 5
                    End If
                Case "DEFAULT"
                    i += 1
                    cColumn.DefaultText = CanonicalDefault(s.ReadExpression(i))
                    cColumn.DefaultName = If(strConstraint, ConstraintName("DF", tTable.Name, cColumn.Name))
                Case "CONSTRAINT"
                    i += 1
                    strConstraint = s.NameAt(i)
                Case "PRIMARY"
                    i += 2
                    tTable.PkCols = New List(Of String) From {cColumn.Name}
                    tTable.PkName = If(strConstraint, ConstraintName("PK", tTable.Name, Nothing))
                    cColumn.Nullable = False
                Case "COLLATE"
                    i += 2
                Case "CLUSTERED", "NONCLUSTERED", "UNIQUE", "ROWGUIDCOL", "SPARSE"
                    i += 1
                Case Else
                    Throw s.SyntaxError(i)
            End Select
        End While
        Return cColumn
    End Function

    ''' <summary>Reads [CONSTRAINT name] PRIMARY KEY [CLUSTERED] (columns) or, with blnDefault, [CONSTRAINT name] DEFAULT expr FOR column.</summary>
    Private Sub ParseConstraint(s As Stmt, ByRef i As Integer, tTable As TableDef, blnCreate As Boolean)
        Dim strName As String = Nothing
        If s.Word(i) = "CONSTRAINT" Then
            i += 1
            strName = s.NameAt(i)
        End If
        If s.Word(i) = "DEFAULT" Then
            i += 1
            Dim strDefault As String = CanonicalDefault(s.ReadExpression(i))
            If s.Word(i) <> "FOR" Then Throw s.SyntaxError(i)
            i += 1
            Dim cColumn As ColDef = tTable.Col(s.NameAt(i))
            If cColumn Is Nothing Then Throw New EngineError(1752, "Column '" & s.Sig(i - 1).Value & "' in table '" & tTable.Name & "' is invalid for creating a default constraint.")
            If cColumn.DefaultText IsNot Nothing Then Throw New EngineError(1781, "Column already has a DEFAULT bound to it.")
            cColumn.DefaultText = strDefault
            cColumn.DefaultName = If(strName, ConstraintName("DF", tTable.Name, cColumn.Name))
            Return
        End If
        If s.Word(i) <> "PRIMARY" OrElse s.Word(i + 1) <> "KEY" Then Throw s.SyntaxError(i)
        If tTable.PkCols.Count > 0 Then Throw New EngineError(1779, "Table '" & tTable.Name & "' already has a primary key defined on it.")
        i += 2
        If s.Word(i) = "CLUSTERED" OrElse s.Word(i) = "NONCLUSTERED" Then i += 1
        s.Expect(i, "(")
        Do
            Dim strColumn As String = s.NameAt(i)
            Dim cColumn As ColDef = tTable.Col(strColumn)
            If cColumn Is Nothing Then Throw New EngineError(1911, "Column name '" & strColumn & "' does not exist in the target table or view.")
            If cColumn.Nullable AndAlso Not blnCreate Then Throw New EngineError(8111, "Cannot define PRIMARY KEY constraint on nullable column in table '" & tTable.Name & "'.")
            cColumn.Nullable = False
            tTable.PkCols.Add(cColumn.Name)
            If s.Word(i) = "ASC" OrElse s.Word(i) = "DESC" Then i += 1
            If Not s.Sym(i, ",") Then Exit Do
            i += 1
        Loop
        s.Expect(i, ")")
        tTable.PkName = If(strName, ConstraintName("PK", tTable.Name, Nothing))
    End Sub

    Private Sub CreateTable(scn As SqliteConnection, s As Stmt)
        Dim i As Integer = 2
        Dim tTable As New TableDef With {.Name = s.NameAt(i)}
        ' Only __meta is checked, so a table may take a procedure's name. SQL Server keeps a
        ' schema's tables and procedures in one namespace and raises 2714.
        If LoadTable(scn, tTable.Name) IsNot Nothing Then Throw New EngineError(2714, "There is already an object named '" & tTable.Name & "' in the database.")
        s.Expect(i, "(")
        Do
            If s.Word(i) = "CONSTRAINT" OrElse s.Word(i) = "PRIMARY" Then
                ParseConstraint(s, i, tTable, True)
            Else
                tTable.Cols.Add(ParseColumn(s, i, tTable, False))
            End If
            If Not s.Sym(i, ",") Then Exit Do
            i += 1
        Loop
        s.Expect(i, ")")
        SaveTable(scn, tTable, True)
    End Sub

    Private Sub AlterTable(scn As SqliteConnection, s As Stmt)
        Dim i As Integer = 2
        Dim strTable As String = s.NameAt(i)
        Dim tTable As TableDef = LoadTable(scn, strTable)
        If tTable Is Nothing Then Throw New EngineError(4902, "Cannot find the object """ & strTable & """ because it does not exist or you do not have permissions.")

        Select Case s.Word(i)
            Case "ADD"
                i += 1
                Do
                    If s.Word(i) = "CONSTRAINT" OrElse s.Word(i) = "PRIMARY" OrElse s.Word(i) = "DEFAULT" Then
                        ParseConstraint(s, i, tTable, False)
                    Else
                        Dim cColumn As ColDef = ParseColumn(s, i, tTable, False)
                        If tTable.Col(cColumn.Name) IsNot Nothing Then Throw New EngineError(2705, "Column names in each table must be unique. Column name '" & cColumn.Name & "' in table '" & tTable.Name & "' is specified more than once.")
                        If Not cColumn.Nullable AndAlso cColumn.DefaultText Is Nothing AndAlso Not cColumn.Identity AndAlso Rows(scn, "SELECT 1 FROM " & Q(tTable.Name) & " LIMIT 1").Count > 0 Then
                            Throw New EngineError(4901, "ALTER TABLE only allows columns to be added that can contain nulls, or have a DEFAULT definition specified, or the column being added is an identity or timestamp column, or alternatively if none of the previous conditions are satisfied the table must be empty to allow addition of this column. Column '" &
                                                  cColumn.Name & "' cannot be added to non-empty table '" & tTable.Name & "' because it does not satisfy these conditions.")
                        End If
                        tTable.Cols.Add(cColumn)
                    End If
                    If Not s.Sym(i, ",") Then Exit Do
                    i += 1
                Loop
            Case "ALTER"
                i += 2
                Dim cNew As ColDef = ParseColumn(s, i, tTable, True)
                Dim cColumn As ColDef = tTable.Col(cNew.Name)
                If cColumn Is Nothing Then Throw New EngineError(4924, "ALTER TABLE ALTER COLUMN failed because column '" & cNew.Name & "' does not exist in table '" & tTable.Name & "'.")
                ' Only type, sizes and nullability are taken over. A DEFAULT written here is
                ' parsed and then dropped, whereas SQL Server rejects DEFAULT in ALTER COLUMN as a
                ' syntax error.
                cColumn.TypeName = cNew.TypeName
                cColumn.Length = cNew.Length
                cColumn.Precision = cNew.Precision
                cColumn.Scale = cNew.Scale
                cColumn.Nullable = cNew.Nullable
            Case "DROP"
                ' Only DROP CONSTRAINT is read. DROP COLUMN, which SQL Server accepts, ends here
                ' as a syntax error.
                If s.Word(i + 1) <> "CONSTRAINT" Then Throw s.SyntaxError(i + 1)
                i += 2
                Dim strName As String = s.NameAt(i)
                Dim cColumn As ColDef = tTable.Cols.Find(Function(c) String.Equals(c.DefaultName, strName, StringComparison.OrdinalIgnoreCase))
                If cColumn IsNot Nothing Then
                    cColumn.DefaultText = Nothing
                    cColumn.DefaultName = Nothing
                ElseIf String.Equals(tTable.PkName, strName, StringComparison.OrdinalIgnoreCase) Then
                    tTable.PkCols.Clear()
                    tTable.PkName = Nothing
                Else
                    Throw New EngineError(3728, "'" & strName & "' is not a constraint.")
                End If
            Case Else
                Throw s.SyntaxError(i)
        End Select
        If i < s.Sig.Count Then Throw s.SyntaxError(i)
        SaveTable(scn, tTable, False)
    End Sub

    Private Sub DropTable(scn As SqliteConnection, s As Stmt)
        Dim i As Integer = 2
        Dim strTable As String = s.NameAt(i)
        If LoadTable(scn, strTable) Is Nothing Then Throw New EngineError(3701, "Cannot drop the table '" & strTable & "', because it does not exist or you do not have permission.")
        Exec(scn, "DROP TABLE " & Q(strTable))
        Exec(scn, "DELETE FROM __meta WHERE name = @p0", strTable)
    End Sub
#End Region

#Region "Procedures"
    ''' <summary>
    ''' Stores the definition in its CREATE form (ALTER becomes CREATE), as UTF-16. WITH ENCRYPTION
    ''' XORs it with a keystream of the database and object id, so the same object always gets the
    ''' same keystream. ALTER keeps the object id.
    ''' </summary>
    Private Sub SaveProcedure(scn As SqliteConnection, strDatabase As String, s As Stmt)
        Dim i As Integer = 2
        Dim strName As String = s.NameAt(i)
        Dim intAs As Integer = s.Find("AS", i)
        Dim blnEncrypted As Boolean = s.Find("ENCRYPTION", i) >= 0 AndAlso (intAs < 0 OrElse s.Find("ENCRYPTION", i) < intAs)
        Dim strDefinition As String = "CREATE" & s.Text.Substring(s.Sig(0).Text.Length)

        Dim lstExisting As List(Of Object()) = Rows(scn, "SELECT objid FROM __procs WHERE name = @p0", strName)
        Dim lngId As Long
        If s.Word(0) = "CREATE" Then
            If lstExisting.Count > 0 Then Throw New EngineError(2714, "There is already an object named '" & strName & "' in the database.")
            lngId = CLng(Rows(scn, "SELECT IFNULL(MAX(objid), 1013578649) + 16 FROM __procs")(0)(0))
        Else
            If lstExisting.Count = 0 Then Throw New EngineError(208, "Invalid object name '" & strName & "'.")
            lngId = CLng(lstExisting(0)(0))
        End If

        Dim abytBody As Byte() = Encoding.Unicode.GetBytes(strDefinition)
        If blnEncrypted Then
            For intBlock As Integer = 0 To (abytBody.Length - 1) \ 32
                ' The keystream is this stub's own derivation (SHA-256 of the lower-cased database
                ' name, the object id and the 32-byte block index), not the one SQL Server uses.
                ' Bodies encrypted here and on a real server therefore do not decrypt alike.
                Dim abytKey As Byte() = SHA256.HashData(Encoding.UTF8.GetBytes(strDatabase.ToLowerInvariant() & "|" & lngId & "|" & intBlock))
                For j As Integer = 0 To Math.Min(31, abytBody.Length - 1 - intBlock * 32)
                    abytBody(intBlock * 32 + j) = abytBody(intBlock * 32 + j) Xor abytKey(j)
                Next
            Next
        End If
        Exec(scn, "INSERT OR REPLACE INTO __procs (objid, name, body, encrypted) VALUES (@p0, @p1, @p2, @p3)", lngId, strName, abytBody, If(blnEncrypted, 1, 0))
    End Sub
#End Region

#Region "Catalog"
    ''' <summary>Answers the catalog queries the program sends; Nothing for any other statement.</summary>
    Private Function CatalogQuery(se As Session, scn As SqliteConnection, s As Stmt, lstParams As List(Of QueryParameter)) As StatementResult
        ' Statements are recognised by substrings of the lower-cased text. Each branch returns
        ' fixed columns and ignores the query's own select list, WHERE and ORDER BY, which SQL
        ' Server would evaluate.
        Dim strText As String = Regex.Replace(s.Text.ToLowerInvariant(), "\s+", " ")
        Dim lstRows As New List(Of Object())

        If strText.Contains("from sysobjects") Then
            ' Only tables created here are listed, in __meta row order. SQL Server's sysobjects
            ' also holds procedures, constraints and system objects.
            Return Result(Rows(scn, "SELECT name FROM __meta ORDER BY rowid"), Col("name", "nvarchar", 128, False))

        ElseIf strText.Contains("sys.columns") AndAlso strText.Contains("information_schema.columns") Then
            Dim tTable As TableDef = LoadTable(scn, CStr(ParamValue(lstParams, "@TableName")))
            For Each cColumn As ColDef In If(tTable Is Nothing, New List(Of ColDef), tTable.Cols)
                Dim abytPrecision As Byte() = TypePrecision(cColumn)
                Dim objSize As Object = DBNull.Value
                Select Case cColumn.TypeName
                    Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary" : objSize = cColumn.Length
                    Case "text", "image" : objSize = Integer.MaxValue
                    Case "ntext" : objSize = 1073741823
                    Case "xml" : objSize = -1
                End Select
                lstRows.Add({cColumn.Name, abytPrecision(0), abytPrecision(1), objSize, cColumn.Nullable, cColumn.Identity, cColumn.TypeName,
                             If(CObj(cColumn.DefaultText), DBNull.Value), If(CObj(cColumn.DefaultName), DBNull.Value),
                             If(tTable.PkCols.Contains(cColumn.Name, StringComparer.OrdinalIgnoreCase), 1, 0)})
            Next
            Return Result(lstRows, Col("name", "nvarchar", 128, False), Col("precision", "tinyint", 0, False), Col("scale", "tinyint", 0, False), Col("size", "int"),
                          Col("is_nullable", "bit"), Col("is_identity", "bit"), Col("datatype", "nvarchar", 128), Col("default", "nvarchar", 4000),
                          Col("default_constraint", "nvarchar", 128), Col("is_primary", "int", 0, False))

        ElseIf strText.Contains("information_schema.table_constraints") Then
            Dim tTable As TableDef = LoadTable(scn, CStr(ParamValue(lstParams, "@TableName")))
            If tTable IsNot Nothing AndAlso tTable.PkName IsNot Nothing Then lstRows.Add({tTable.PkName})
            Return Result(lstRows, Col("CONSTRAINT_NAME", "nvarchar", 128, False))

        ElseIf strText.Contains("sysdatabases") OrElse strText.Contains("sys.databases") Then
            ' Only databases that have a file are named. SQL Server also lists tempdb, model and
            ' msdb.
            Return Result(DatabaseNames().Select(Function(n) New Object() {n}).ToList(), Col("name", "nvarchar", 128, False))

        ElseIf strText.Contains("sys.sql_modules") Then
            ' Lists only encrypted procedures, whatever the query asks. SQL Server's
            ' sys.sql_modules has a row for every module, with a NULL definition for encrypted
            ' ones.
            Return Result(Rows(scn, "SELECT objid, 'dbo', name FROM __procs WHERE encrypted = 1 ORDER BY objid"), Col("object_id", "int", 0, False), Col("", "nvarchar", 128), Col("name", "nvarchar", 128, False))

        ElseIf strText.Contains("sys.sysobjvalues") Then
            ' SQL Server exposes sys.sysobjvalues only over the dedicated administrator connection
            ' and otherwise gives this error 208. Here the gate is se.IsAdmin instead.
            If Not se.IsAdmin Then Throw New EngineError(208, "Invalid object name 'sys.sysobjvalues'.")
            Return Result(Rows(scn, "SELECT body FROM __procs WHERE objid = @p0", ParamValue(lstParams, "@id")), Col("imageval", "varbinary", -1))

        ElseIf strText.Contains("openrowset") Then
            Dim strPath As String = s.StringAfter("BULK")
            Dim strFile As String = DriveFile(strPath)
            If Not IO.File.Exists(strFile) Then Throw New EngineError(4860, "Cannot bulk load. The file """ & strPath & """ does not exist or you don't have file access rights.")
            lstRows.Add({IO.File.ReadAllBytes(strFile)})
            ' The file comes back as one varbinary column with an empty name, whatever options
            ' follow BULK. SQL Server's SINGLE_BLOB names that column BulkColumn.
            Return Result(lstRows, Col("", "varbinary", -1))
        End If
        Return Nothing
    End Function

    ''' <summary>sp_tablecollations_100, which SqlBulkCopy calls: one row per column, no collation named.</summary>
    Private Function TableCollations(scn As SqliteConnection, s As Stmt) As StatementResult
        Dim stName As Stmt = ToStmt(s.StringAfter(s.Word(0)))
        Dim tTable As TableDef = LoadTableOrFail(scn, stName.NameAt(0))
        Dim lstRows As List(Of Object()) = tTable.Cols.Select(Function(c, i) New Object() {i + 1, c.Name, DBNull.Value, DBNull.Value}).ToList()
        Return Result(lstRows, Col("colid", "int", 0, False), Col("name", "nvarchar", 128, False), Col("tds_collation_100", "binary", 5), Col("collation_name", "nvarchar", 128))
    End Function

    ''' <summary>sys.columns' precision and scale of the types that fix them.</summary>
    Private Shared ReadOnly s_dicPrecision As Dictionary(Of String, Byte()) = "int 10 0,bigint 19 0,smallint 5 0,tinyint 3 0,bit 1 0,float 53 0,real 24 0,money 19 4,smallmoney 10 4,datetime 23 3,smalldatetime 16 0,date 10 0".
        Split(","c).Select(Function(t) t.Split(" "c)).ToDictionary(Function(a) a(0), Function(a) New Byte() {Byte.Parse(a(1)), Byte.Parse(a(2))})

    Private Shared Function TypePrecision(cColumn As ColDef) As Byte()
        Dim abytFixed As Byte() = Nothing
        Select Case cColumn.TypeName
            Case "decimal", "numeric"
                Return {CByte(cColumn.Precision), CByte(cColumn.Scale)}
            Case "datetime2", "time", "datetimeoffset"
                Dim intWidth As Integer = If(cColumn.TypeName = "time", 8, If(cColumn.TypeName = "datetime2", 19, 26))
                Return {CByte(intWidth + If(cColumn.Scale = 0, 0, cColumn.Scale + 1)), CByte(cColumn.Scale)}
        End Select
        Return If(s_dicPrecision.TryGetValue(cColumn.TypeName, abytFixed), abytFixed, New Byte() {0, 0})
    End Function

    Private Shared Function Col(strName As String, strType As String, Optional intLength As Integer = 0, Optional blnNullable As Boolean = True) As ResultColumn
        Return New ResultColumn With {.Name = strName, .TypeName = strType, .Length = intLength, .Nullable = blnNullable}
    End Function

    ''' <summary>A result set of the given columns, its raw rows converted to each column's .NET type.</summary>
    Private Shared Function Result(lstRows As List(Of Object()), ParamArray acColumns As ResultColumn()) As StatementResult
        For Each aobjRow As Object() In lstRows
            For i As Integer = 0 To acColumns.Length - 1
                aobjRow(i) = ToNet(aobjRow(i), acColumns(i))
            Next
        Next
        Return New StatementResult With {.Columns = acColumns.ToList(), .Rows = lstRows, .RowCount = lstRows.Count}
    End Function
#End Region

End Class
