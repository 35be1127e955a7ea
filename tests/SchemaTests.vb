<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SchemaTests

    Private Shared Function Col(strName As String, strType As String, Optional intParam1 As Integer? = Nothing, Optional strDefault As String = Nothing) As Column
        Return New Column With {.FieldName = strName, .FieldType = strType, .FieldTypeParam1 = intParam1, .IsNullable = True,
                                .DefaultValue = strDefault, .DefaultValueConstraintName = If(strDefault Is Nothing, Nothing, "DF_" & strName)}
    End Function

    ''' <summary>
    ''' The first column is the table's primary key.
    ''' </summary>
    Private Shared Function Db(strTable As String, ParamArray acColumns() As Column) As Database
        Dim tTable As New Table With {.TableName = strTable, .PrimaryKeyConstraint = "PK_" & strTable}
        tTable.Columns.AddRange(acColumns)
        tTable.PrimaryKeys.Add(acColumns(0).FieldName)
        Dim dDatabase As New Database
        dDatabase.Tables.Add(tTable)
        Return dDatabase
    End Function

    Private Shared Function Upgrade(dLive As Database, dWanted As Database) As List(Of String)
        Dim lstLogs As New List(Of String)
        Dim lstScripts As List(Of String) = Schema.GenerateUpgradeScripts(dLive, dWanted, lstLogs)
        Assert.NotEmpty(lstLogs)
        Return lstScripts
    End Function

    <Fact>
    Public Sub SameSchemaGivesNoScripts()
        Dim lstLogs As New List(Of String)
        Assert.Empty(Schema.GenerateUpgradeScripts(Db("A", Col("Id", "int")), Db("A", Col("Id", "int")), lstLogs))
        Assert.Empty(lstLogs)
    End Sub

    <Fact>
    Public Sub MissingTableAndColumnAreCreated()
        Dim dWanted As Database = Db("A", Col("Id", "int"), Col("Name", "nvarchar", 50))
        dWanted.Tables.Add(Db("B", Col("Id", "int")).Tables(0))

        Assert.Equal({"ALTER TABLE [A] ADD [Name] [NVARCHAR](50) NULL", "CREATE TABLE [B] ([Id] [INT] NULL, PRIMARY KEY CLUSTERED ([Id] ASC))"},
                     Upgrade(Db("A", Col("Id", "int")), dWanted))
    End Sub

    <Fact>
    Public Sub ChangedColumnTypeIsAltered()
        Assert.Equal({"ALTER TABLE [A] ALTER COLUMN [Name] [NVARCHAR](MAX) NULL"},
                     Upgrade(Db("A", Col("Id", "int"), Col("Name", "nvarchar", 50)), Db("A", Col("Id", "int"), Col("Name", "nvarchar", -1))))
    End Sub

    <Fact>
    Public Sub NotNullWantedOverNullableLiveIsNotAltered()
        Dim dWanted As Database = Db("A", Col("Id", "int"), Col("Name", "nvarchar", 80))
        dWanted.Tables(0).Columns(1).IsNullable = False
        Dim lstLogs As New List(Of String)
        Assert.Empty(Schema.GenerateUpgradeScripts(Db("A", Col("Id", "int"), Col("Name", "nvarchar", 80)), dWanted, lstLogs))
        Assert.Empty(lstLogs)
    End Sub

    <Fact>
    Public Sub ChangedDefaultIsDroppedAndAdded()
        Assert.Equal({"ALTER TABLE [A] DROP CONSTRAINT [DF_Flag]", "ALTER TABLE [A] ADD DEFAULT (((1))) FOR [Flag]"},
                     Upgrade(Db("A", Col("Id", "int"), Col("Flag", "bit", , "((0))")), Db("A", Col("Id", "int"), Col("Flag", "bit", , "((1))"))))
    End Sub

    <Fact>
    Public Sub ChangedPrimaryKeyIsDroppedAndCreated()
        Dim dWanted As Database = Db("A", Col("Id", "int"), Col("Line", "int"))
        dWanted.Tables(0).PrimaryKeys.Add("Line")

        Assert.Equal({"ALTER TABLE [A] DROP CONSTRAINT [PK_A]", "ALTER TABLE [A] ADD PRIMARY KEY ([Id] ASC, [Line] ASC)"},
                     Upgrade(Db("A", Col("Id", "int"), Col("Line", "int")), dWanted))
    End Sub

    <Fact>
    Public Sub XmlRoundTripKeepsSchema()
        Dim dSaved As Database = Db("A", Col("Id", "int"), Col("Price", "decimal", 18, "((0))"), Col("Name", "nvarchar", -1))
        dSaved.Tables(0).Columns(0).IsIdentity = True
        dSaved.Tables(0).Columns(1).FieldTypeParam2 = 2
        Dim strFile As String = Path.GetTempFileName()

        Try
            Schema.SaveSchemaToFile(dSaved, strFile)
            Dim tLoaded As Table = Schema.LoadSchemaFromFile(strFile).Tables.Single()

            Assert.Equal("PK_A", tLoaded.PrimaryKeyConstraint)
            Assert.Equal({"Id"}, tLoaded.PrimaryKeys)
            Assert.Equal(dSaved.Tables(0).Columns.Select(Function(c) c.FieldName & " " & c.ToString & " " & c.DefaultValueConstraintName),
                         tLoaded.Columns.Select(Function(c) c.FieldName & " " & c.ToString & " " & c.DefaultValueConstraintName))
            Assert.Null(tLoaded.Columns(0).FieldTypeParam1)
            Assert.Equal("A", tLoaded.TableName)
        Finally
            File.Delete(strFile)
        End Try
    End Sub

    <Fact>
    Public Sub BinaryRoundTripKeepsSchemaAndRows()
        Dim dSaved As Database = Db("A", Col("Id", "int"), Col("Name", "nvarchar", 20, "('x')"), Col("Price", "decimal", 18), Col("Stamp", "datetime"),
                                    Col("Key", "uniqueidentifier"), Col("Data", "varbinary", -1), Col("Moment", "datetimeoffset", 7))
        Dim dtRows As New DataTable
        For Each oType In {GetType(Integer), GetType(String), GetType(Decimal), GetType(Date), GetType(Guid), GetType(Byte()), GetType(DateTimeOffset)}
            dtRows.Columns.Add().DataType = oType
        Next
        Dim aobjRow() As Object = {7, "Zoë", 12.5D, New Date(2020, 2, 3, 4, 5, 6), Guid.NewGuid(), New Byte() {1, 2, 3}, New DateTimeOffset(2020, 2, 3, 4, 5, 6, TimeSpan.FromHours(2))}
        dtRows.Rows.Add(aobjRow)
        dtRows.Rows.Add(8, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)

        Using msData As New MemoryStream
            Using bwWriter As New SqlBinaryWriter(msData)
                bwWriter.StoreDatabase(dSaved)
                bwWriter.StoreTable(dSaved.Tables(0), dtRows)
            End Using
            msData.Position = 0

            Using bwReader As New SqlBinaryWriter(msData)
                Dim tLoaded As Table = bwReader.LoadDatabase().Tables.Single()
                Assert.Equal(dSaved.Tables(0).Columns.Select(Function(c) c.FieldName & " " & c.ToString),
                             tLoaded.Columns.Select(Function(c) c.FieldName & " " & c.ToString))
                Assert.Equal({"Id"}, tLoaded.PrimaryKeys)

                Assert.Equal(2, bwReader.LoadTableRowCount())
                Assert.Equal(aobjRow, bwReader.LoadTableRow(tLoaded))
                Assert.Equal(New Object() {8, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value}, bwReader.LoadTableRow(tLoaded))
            End Using
            Assert.Equal(msData.Length, msData.Position)
        End Using
    End Sub

End Class
