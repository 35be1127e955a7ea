' Reads SQL Server catalog data (user table names, per-column definitions, primary key constraint
' names) and builds T-SQL DDL text for adding and altering columns, creating tables and adding or
' dropping primary key and default constraints. The readers come in pairs: one enlists its command
' in a caller's open transaction, the other runs directly on the connection, and each command uses
' the same timeout. The generators only return statement strings and execute nothing. Every
' identifier goes through QuoteName and is then wrapped in brackets. A column's type suffix is
' built from its two optional type parameters, and GetColumnTypeParams tells which parameters a
' type name takes.
Imports System.Data.SqlClient
Imports Valtatia.DatabaseUpgrade

Module modDatabase

#Region "Variables"

    ''' <summary>
    ''' Seconds, since CommandTimeout is measured in seconds; every command in this module is given
    ''' this value instead of the provider default.
    ''' </summary>
    Private Const BUILD_COMMAND_TIMEOUT As Integer = 60

#End Region

#Region "Methods"

    ''' <summary>
    ''' Escapes a name for use inside [ ]: each "]" is doubled, so a]b becomes a]]b and reads back
    ''' as the literal name a]b; the caller adds the outer brackets. Nothing is returned unchanged.
    ''' </summary>
    Private Function QuoteName(ByVal strName As String) As String
        If strName Is Nothing Then Return strName
        Return strName.Replace("]", "]]")
    End Function

    Friend Function GetListOfTables(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Generic.List(Of String)

        Dim listTables As New Generic.List(Of String)
        ' xtype 'U' selects user tables; only bare names are returned, so tables of every schema
        ' are listed and a name used in two schemas appears twice.
        Dim strQuery As String = "SELECT name FROM sysobjects WHERE xtype='U'"

        ' SqlClient requires a command on a connection with a pending transaction to be enlisted
        ' in it, otherwise ExecuteReader throws; this overload is for that case.
        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
            Using srReader As SqlDataReader = scCommand.ExecuteReader()
                ' With no user tables the loop is skipped and an empty list is returned, never
                ' Nothing.
                If srReader.HasRows Then
                    While srReader.Read()
                        ' The reader value is an Object and is converted implicitly to String when
                        ' added.
                        listTables.Add(srReader(0))
                    End While
                End If
            End Using
        End Using

        Return listTables

    End Function

    ''' <summary>
    ''' Same query as the overload above, for a connection that has no open transaction.
    ''' </summary>
    Friend Function GetListOfTables(ByVal scConnection As SqlConnection) As Generic.List(Of String)

        Dim listTables As New Generic.List(Of String)
        Dim strQuery As String = "SELECT name FROM sysobjects WHERE xtype='U'"

        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection)
            scCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
            Using srReader As SqlDataReader = scCommand.ExecuteReader()
                If srReader.HasRows Then
                    While srReader.Read()
                        listTables.Add(srReader(0))
                    End While
                End If
            End Using
        End Using

        Return listTables

    End Function

    ''' <summary>
    ''' Returns one DataTable row per column of the table, with name, precision, scale, size,
    ''' nullability, identity flag, type name, default text, default constraint name and is_primary
    ''' (1 when the column belongs to the table's primary key, else 0). An unknown name makes
    ''' OBJECT_ID return NULL, so the result is an empty table.
    ''' </summary>
    Friend Function GetTableColumns(ByVal scConnection As SqlConnection, ByVal strTableName As String) As DataTable

        Dim dataColumns As DataTable
        ' size comes from CHARACTER_MAXIMUM_LENGTH, which is NULL for non-character types and -1
        ' for MAX types; the generators below turn a -1 first parameter back into (MAX).
        Dim strQuery As String = "SELECT c.[name], c.[precision], c.[scale], isc.[CHARACTER_MAXIMUM_LENGTH] AS size, c.[is_nullable], c.[is_identity], isc.[DATA_TYPE] AS datatype,
isc.[COLUMN_DEFAULT] AS [default], dc.[name] AS [default_constraint], CASE WHEN kcu.[ORDINAL_POSITION] IS NULL THEN 0 ELSE 1 END AS 'is_primary'
FROM sys.columns c
INNER JOIN INFORMATION_SCHEMA.COLUMNS isc ON isc.[TABLE_NAME] = @TableName AND isc.[COLUMN_NAME] = c.[name]
LEFT JOIN sys.indexes i ON i.[object_id] = c.[object_id] AND i.[index_id] = c.[column_id]
LEFT JOIN sys.default_constraints dc ON dc.[object_id] = c.[default_object_id]
LEFT JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc ON tc.[TABLE_NAME] = isc.[TABLE_NAME] AND tc.[TABLE_SCHEMA] = isc.[TABLE_SCHEMA] AND tc.[TABLE_CATALOG] = isc.[TABLE_CATALOG] AND tc.[CONSTRAINT_TYPE] = 'PRIMARY KEY'
LEFT JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE kcu ON kcu.[COLUMN_NAME] = c.[name] AND kcu.[TABLE_NAME] = tc.[TABLE_NAME] AND kcu.[TABLE_SCHEMA] = tc.[TABLE_SCHEMA] AND kcu.[TABLE_CATALOG] = tc.[TABLE_CATALOG] AND kcu.[CONSTRAINT_NAME] = tc.[CONSTRAINT_NAME]
WHERE c.[object_id] = OBJECT_ID(@TableName);"

        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection)
            scCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
            ' The name is sent as a parameter, so no quoting is needed here; OBJECT_ID resolves it
            ' against the caller's default schema.
            scCommand.Parameters.AddWithValue("@TableName", strTableName)
            Using sdAdapter As New SqlClient.SqlDataAdapter(scCommand)
                dataColumns = New DataTable
                ' Fill opens the connection itself if it is closed and closes it again afterwards,
                ' and leaves it open if it was already open.
                sdAdapter.Fill(dataColumns)
            End Using
        End Using

        Return dataColumns

    End Function

    ''' <summary>
    ''' Transaction-enlisted version of the column query; both overloads must be changed together to
    ''' keep the same result columns.
    ''' </summary>
    Friend Function GetTableColumns(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal strTableName As String) As DataTable

        Dim dataColumns As DataTable
        Dim strQuery As String = "SELECT c.[name], c.[precision], c.[scale], isc.[CHARACTER_MAXIMUM_LENGTH] AS size, c.[is_nullable], c.[is_identity], isc.[DATA_TYPE] AS datatype,
isc.[COLUMN_DEFAULT] AS [default], dc.[name] AS [default_constraint], CASE WHEN kcu.[ORDINAL_POSITION] IS NULL THEN 0 ELSE 1 END AS 'is_primary'
FROM sys.columns c
INNER JOIN INFORMATION_SCHEMA.COLUMNS isc ON isc.[TABLE_NAME] = @TableName AND isc.[COLUMN_NAME] = c.[name]
LEFT JOIN sys.indexes i ON i.[object_id] = c.[object_id] AND i.[index_id] = c.[column_id]
LEFT JOIN sys.default_constraints dc ON dc.[object_id] = c.[default_object_id]
LEFT JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc ON tc.[TABLE_NAME] = isc.[TABLE_NAME] AND tc.[TABLE_SCHEMA] = isc.[TABLE_SCHEMA] AND tc.[TABLE_CATALOG] = isc.[TABLE_CATALOG] AND tc.[CONSTRAINT_TYPE] = 'PRIMARY KEY'
LEFT JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE kcu ON kcu.[COLUMN_NAME] = c.[name] AND kcu.[TABLE_NAME] = tc.[TABLE_NAME] AND kcu.[TABLE_SCHEMA] = tc.[TABLE_SCHEMA] AND kcu.[TABLE_CATALOG] = tc.[TABLE_CATALOG] AND kcu.[CONSTRAINT_NAME] = tc.[CONSTRAINT_NAME]
WHERE c.[object_id] = OBJECT_ID(@TableName);"

        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
            scCommand.Parameters.AddWithValue("@TableName", strTableName)
            Using sdAdapter As New SqlClient.SqlDataAdapter(scCommand)
                dataColumns = New DataTable
                sdAdapter.Fill(dataColumns)
            End Using
        End Using

        Return dataColumns
    End Function

    ''' <summary>
    ''' Returns the name of the primary key constraint of the dbo table with this name, or Nothing
    ''' when the table has no primary key or does not exist.
    ''' </summary>
    Friend Function GetTablePrimaryKeyConstraint(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strTableName As String) As String

        Dim strConstraintName As String = Nothing
        Dim strQuery As String = "SELECT [CONSTRAINT_NAME]
FROM information_schema.table_constraints
WHERE [CONSTRAINT_TYPE] = 'PRIMARY KEY' AND [TABLE_SCHEMA] = 'dbo' AND [TABLE_NAME] = @TableName;"

        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
            scCommand.Parameters.AddWithValue("@TableName", strTableName)
            Using scReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
                ' A table has at most one primary key, so only the first row is read.
                If scReader.Read Then
                    strConstraintName = scReader.Item(0)
                End If
            End Using
        End Using

        Return strConstraintName
    End Function

    Friend Function GetTablePrimaryKeyConstraint(ByVal scConnection As SqlConnection, ByVal strTableName As String) As String

        ' Stays Nothing unless a row is found, which callers can test for.
        Dim strConstraintName As String = Nothing
        Dim strQuery As String = "SELECT [CONSTRAINT_NAME]
FROM information_schema.table_constraints
WHERE [CONSTRAINT_TYPE] = 'PRIMARY KEY' AND [TABLE_SCHEMA] = 'dbo' AND [TABLE_NAME] = @TableName;"

        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection)
            scCommand.CommandTimeout = BUILD_COMMAND_TIMEOUT
            scCommand.Parameters.AddWithValue("@TableName", strTableName)
            Using scReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
                If scReader.Read Then
                    strConstraintName = scReader.Item(0)
                End If
            End Using
        End Using

        Return strConstraintName
    End Function

    ''' <summary>
    ''' Which parameters a type takes in a column declaration: Size as in nvarchar(50), Precision
    ''' and Scale as in decimal(18,2), Scale alone as in datetime2(7).
    ''' </summary>
    Friend Enum TypeParams
        None = 0
        Size = 1
        Precision = 2
        Scale = 3
        PrecisionScale = 4
    End Enum

    ''' <summary>
    ''' Matching is case-insensitive, so "NVARCHAR" gives Size and "Decimal" gives PrecisionScale; a
    ''' name not listed gives None, and Nothing throws a NullReferenceException at ToLower.
    ''' </summary>
    Friend Function GetColumnTypeParams(ByVal strDataType As String) As TypeParams

        Select Case strDataType.ToLower

            Case "bigint"
                Return TypeParams.None
            Case "binary"
                Return TypeParams.Size
            Case "bit"
                Return TypeParams.None
            Case "char"
                Return TypeParams.Size
            Case "date"
                Return TypeParams.None
            Case "datetime"
                Return TypeParams.None
            Case "datetime2"
                Return TypeParams.Scale
            Case "datetimeoffset"
                Return TypeParams.Scale
            Case "decimal"
                Return TypeParams.PrecisionScale
            Case "float"
                Return TypeParams.None
            Case "geography"
                Return TypeParams.None
            Case "geometry"
                Return TypeParams.None
            Case "hierarchyid"
                Return TypeParams.None
            Case "image"
                Return TypeParams.None
            Case "int"
                Return TypeParams.None
            Case "money"
                Return TypeParams.None
            Case "nchar"
                Return TypeParams.Size
            Case "ntext"
                Return TypeParams.None
            Case "numeric"
                Return TypeParams.PrecisionScale
            Case "nvarchar"
                Return TypeParams.Size
            Case "real"
                Return TypeParams.None
            Case "smalldatetime"
                Return TypeParams.None
            Case "smallint"
                Return TypeParams.None
            Case "smallmoney"
                Return TypeParams.None
            Case "sql_variant"
                Return TypeParams.None
            Case "text"
                Return TypeParams.None
            Case "time"
                Return TypeParams.Scale
            Case "timestamp"
                Return TypeParams.None
            Case "tinyint"
                Return TypeParams.None
            Case "uniqueidentifier"
                Return TypeParams.None
            Case "varbinary"
                Return TypeParams.Size
            Case "varchar"
                Return TypeParams.Size
            Case "xml"
                Return TypeParams.None
            Case Else
                Return TypeParams.None

        End Select

    End Function

    ''' <summary>
    ''' Builds ALTER TABLE ... ADD for one column. Example: FieldName Notes, FieldType nvarchar,
    ''' FieldTypeParam1 -1, no FieldTypeParam2, nullable gives ALTER TABLE [T] ADD [Notes]
    ''' [NVARCHAR](MAX) NULL.
    ''' </summary>
    Friend Function GenerateAddColumn(ByVal strTableName As String, ByVal cColumn As Column) As String

        Dim strQuery As String = "ALTER TABLE [" + QuoteName(strTableName) + "] ADD [" + QuoteName(cColumn.FieldName) + "] [" + QuoteName(cColumn.FieldType.ToUpper) + "]"

        ' Both parameters give "(p1,p2)", e.g. decimal 18 and 2 give [DECIMAL](18,2); only the
        ' first gives a size or (MAX); a second parameter without a first adds nothing.
        If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
            strQuery += "(" + CStr(cColumn.FieldTypeParam1.Value) + "," + CStr(cColumn.FieldTypeParam2.Value) + ")"
        ElseIf cColumn.FieldTypeParam1.HasValue And Not cColumn.FieldTypeParam2.HasValue Then
            If cColumn.FieldTypeParam1.Value = -1 Then
                strQuery += "(MAX)"
            Else
                strQuery += "(" + CStr(cColumn.FieldTypeParam1.Value) + ")"
            End If
        End If

        ' A non-nullable column is added as NOT NULL only when it has a default; without one it is
        ' added as NULL, since SQL Server rejects adding a NOT NULL column without a default to a
        ' table that has rows.
        If cColumn.IsNullable Then
            strQuery += " NULL"
        ElseIf Not cColumn.DefaultValue Is Nothing Then
            strQuery += " NOT NULL"
        Else
            strQuery += " NULL"
        End If

        ' DefaultValue is inserted verbatim inside the parentheses, so it must already be a valid
        ' T-SQL expression such as 0, 'abc' or getdate().
        If Not cColumn.DefaultValue Is Nothing Then strQuery += " DEFAULT (" + cColumn.DefaultValue + ")"

        ' Seed 1 and increment 1; the first row gets 1.
        If cColumn.IsIdentity Then strQuery += " IDENTITY(1,1)"

        Return strQuery

    End Function

    ''' <summary>
    ''' Builds ALTER TABLE ... ALTER COLUMN with the same type suffix rules as GenerateAddColumn,
    ''' e.g. varchar with FieldTypeParam1 100, not nullable gives ALTER TABLE [T] ALTER COLUMN [C]
    ''' [VARCHAR](100) NOT NULL.
    ''' </summary>
    Friend Function GenerateAlterColumn(ByVal strTableName As String, ByVal cColumn As Column) As String

        Dim strQuery As String = "ALTER TABLE [" + QuoteName(strTableName) + "] ALTER COLUMN [" + QuoteName(cColumn.FieldName) + "] [" + QuoteName(cColumn.FieldType.ToUpper) + "]"

        If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
            strQuery += "(" + CStr(cColumn.FieldTypeParam1.Value) + "," + CStr(cColumn.FieldTypeParam2.Value) + ")"
        ElseIf cColumn.FieldTypeParam1.HasValue And Not cColumn.FieldTypeParam2.HasValue Then
            If cColumn.FieldTypeParam1.Value = -1 Then
                strQuery += "(MAX)"
            Else
                strQuery += "(" + CStr(cColumn.FieldTypeParam1.Value) + ")"
            End If
        End If

        ' Defaults are not part of this statement. They are changed through the separate drop
        ' and add default constraint statements. ALTER COLUMN takes no IDENTITY, so a column keeps
        ' its own.
        If cColumn.IsNullable Then strQuery += " NULL" Else strQuery += " NOT NULL"

        Return strQuery

    End Function

    ''' <summary>
    ''' Builds one CREATE TABLE statement: each column definition is rendered in Columns order, key
    ''' columns are collected on the way, and a table-level primary key clause is appended last.
    ''' </summary>
    Friend Function GenerateAddTable(ByVal tTable As Table) As String

        Dim strQuery As String
        Dim listColumns As New Generic.List(Of String)
        Dim listPrimaries As New Generic.List(Of String)

        For Each cColumn In tTable.Columns

            strQuery = "[" + QuoteName(cColumn.FieldName) + "] [" + QuoteName(cColumn.FieldType.ToUpper) + "]"
            If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
                strQuery += "(" + CStr(cColumn.FieldTypeParam1.Value) + "," + CStr(cColumn.FieldTypeParam2.Value) + ")"
            ElseIf cColumn.FieldTypeParam1.HasValue And Not cColumn.FieldTypeParam2.HasValue Then
                If cColumn.FieldTypeParam1.Value = -1 Then
                    strQuery += "(MAX)"
                Else
                    strQuery += "(" + CStr(cColumn.FieldTypeParam1.Value) + ")"
                End If
            End If

            ' Unlike GenerateAddColumn, NOT NULL is kept even without a default, because a newly
            ' created table has no rows.
            If cColumn.IsNullable Then
                strQuery += " NULL"
            Else
                strQuery += " NOT NULL"
            End If

            If Not cColumn.DefaultValue Is Nothing Then strQuery += " DEFAULT (" + cColumn.DefaultValue + ")"

            If cColumn.IsIdentity Then strQuery += " IDENTITY(1,1)"

            ' Key columns follow the order of Columns, not of PrimaryKeys, so that order decides
            ' the order of the key.
            If tTable.PrimaryKeys.Contains(cColumn.FieldName) Then listPrimaries.Add("[" + QuoteName(cColumn.FieldName) + "] ASC")
            listColumns.Add(strQuery)

        Next

        ' Example: key columns Id and Code give PRIMARY KEY CLUSTERED ([Id] ASC, [Code] ASC); with
        ' no key columns the clause is left out. The constraint is unnamed, so the server names it
        ' and GetTablePrimaryKeyConstraint can read that name back.
        If listPrimaries.Count > 0 Then listColumns.Add("PRIMARY KEY CLUSTERED (" + String.Join(", ", listPrimaries.ToArray) + ")")
        strQuery = "CREATE TABLE [" + QuoteName(tTable.TableName) + "] (" + String.Join(", ", listColumns.ToArray) + ")"

        Return strQuery

    End Function

    ''' <summary>
    ''' Drops by the name held in PrimaryKeyConstraint, since constraints are dropped by name.
    ''' </summary>
    Friend Function GenerateDropPrimaryKeyConstraint(ByVal tTable As Table) As String
        Return "ALTER TABLE [" + QuoteName(tTable.TableName) + "] DROP CONSTRAINT [" + QuoteName(tTable.PrimaryKeyConstraint) + "]"
    End Function

    ''' <summary>
    ''' Rebuilds the key clause with the same column order rule as GenerateAddTable; without
    ''' CLUSTERED, SQL Server makes the key clustered only when the table has no clustered index
    ''' yet.
    ''' </summary>
    Friend Function GenerateCreatePrimaryKeyConstraint(ByVal tTable As Table) As String

        Dim listPrimaries As New Generic.List(Of String)

        For Each cColumn In tTable.Columns
            If tTable.PrimaryKeys.Contains(cColumn.FieldName) Then listPrimaries.Add("[" + QuoteName(cColumn.FieldName) + "] ASC")
        Next

        Return "ALTER TABLE [" + QuoteName(tTable.TableName) + "] ADD PRIMARY KEY (" + String.Join(", ", listPrimaries.ToArray) + ")"

    End Function

    ''' <summary>
    ''' Defaults are dropped by constraint name; GetTableColumns reports such names in its
    ''' default_constraint column.
    ''' </summary>
    Friend Function GenerateDropDefaultConstraint(ByVal strTableName As String, ByVal cColumn As Column) As String
        Return "ALTER TABLE [" + QuoteName(strTableName) + "] DROP CONSTRAINT [" + QuoteName(cColumn.DefaultValueConstraintName) + "]"
    End Function

    ''' <summary>
    ''' Adds an unnamed default constraint, so the server names it; DefaultValue is inserted
    ''' verbatim as in GenerateAddColumn.
    ''' </summary>
    Friend Function GenerateAddDefaultConstraint(ByVal strTableName As String, ByVal cColumn As Column) As String
        Return "ALTER TABLE [" + QuoteName(strTableName) + "] ADD DEFAULT (" + cColumn.DefaultValue + ") FOR [" + QuoteName(cColumn.FieldName) + "]"
    End Function

#End Region

End Module
