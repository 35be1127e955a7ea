Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports SQL_Server_Toolkit

Namespace Global.Valtatia.DatabaseUpgrade

    ''' <summary>
    ''' Reads a live schema, compares two schemas into upgrade scripts, and keeps a schema in an
    ''' XML file. All SQL comes from modDatabase.
    ''' </summary>
    Public Class Schema

#Region "Methods"

        ''' <summary>
        ''' stTransaction may be Nothing when no transaction is open on the connection.
        ''' </summary>
        Public Shared Function GetDatabaseSchema(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Database

            Dim dDatabase As New Database

            For Each strTableName As String In GetListOfTables(scConnection, stTransaction)
                Dim tTable As New Table With {.TableName = strTableName,
                                              .PrimaryKeyConstraint = GetTablePrimaryKeyConstraint(scConnection, stTransaction, strTableName)}

                For Each drColumn As DataRow In GetTableColumns(scConnection, stTransaction, strTableName).Rows
                    Dim cColumn As New Column With {.FieldName = drColumn("name"),
                                                    .FieldType = drColumn("datatype"),
                                                    .IsNullable = CBool(drColumn("is_nullable")),
                                                    .IsIdentity = CBool(drColumn("is_identity"))}

                    If Not IsDBNull(drColumn("default")) Then cColumn.DefaultValue = drColumn("default")
                    If Not IsDBNull(drColumn("default_constraint")) Then cColumn.DefaultValueConstraintName = drColumn("default_constraint")

                    ' Only the parameters the type takes are kept, so int has none and decimal two.
                    Select Case GetColumnTypeParams(cColumn.FieldType)
                        Case TypeParams.Size
                            cColumn.FieldTypeParam1 = CInt(drColumn("size"))
                        Case TypeParams.Precision
                            cColumn.FieldTypeParam1 = CInt(drColumn("precision"))
                        Case TypeParams.Scale
                            cColumn.FieldTypeParam1 = CInt(drColumn("scale"))
                        Case TypeParams.PrecisionScale
                            cColumn.FieldTypeParam1 = CInt(drColumn("precision"))
                            cColumn.FieldTypeParam2 = CInt(drColumn("scale"))
                    End Select

                    If CInt(drColumn("is_primary")) = 1 Then tTable.PrimaryKeys.Add(cColumn.FieldName)
                    tTable.Columns.Add(cColumn)
                Next

                dDatabase.Tables.Add(tTable)
            Next

            Return dDatabase

        End Function

        ''' <summary>
        ''' Returns the statements that bring dLive to dWanted, adding one line to lstLogs for each
        ''' change. Names match ignoring case. Tables and columns only in dLive are left alone.
        ''' </summary>
        Public Shared Function GenerateUpgradeScripts(ByVal dLive As Database, ByVal dWanted As Database, ByVal lstLogs As List(Of String)) As List(Of String)

            Dim lstScripts As New List(Of String)

            For Each tWanted As Table In dWanted.Tables
                Dim tLive As Table = dLive.Tables.Find(Function(t) t.TableName.Equals(tWanted.TableName, StringComparison.OrdinalIgnoreCase))

                If tLive Is Nothing Then
                    lstScripts.Add(GenerateAddTable(tWanted))
                    lstLogs.Add("Created table " & tWanted.TableName)
                    Continue For
                End If

                ' A changed key is dropped before its columns are altered and created after them.
                Dim blnKeyChanged As Boolean = tWanted.PrimaryKeys.Count <> tLive.PrimaryKeys.Count OrElse
                    tWanted.PrimaryKeys.Except(tLive.PrimaryKeys, StringComparer.OrdinalIgnoreCase).Any()
                If blnKeyChanged AndAlso tLive.PrimaryKeyConstraint IsNot Nothing Then lstScripts.Add(GenerateDropPrimaryKeyConstraint(tLive))

                For Each cWanted As Column In tWanted.Columns
                    Dim strName As String = tLive.TableName & "." & cWanted.FieldName
                    Dim cLive As Column = tLive.Columns.Find(Function(c) c.FieldName.Equals(cWanted.FieldName, StringComparison.OrdinalIgnoreCase))

                    If cLive Is Nothing Then
                        lstScripts.Add(GenerateAddColumn(tLive.TableName, cWanted))
                        lstLogs.Add("Added column " & strName)
                        Continue For
                    End If

                    ' The live default constraint goes before the column is altered, the new
                    ' default after.
                    Dim blnDefaultChanged As Boolean = Not String.Equals(cWanted.DefaultValue, cLive.DefaultValue)
                    If blnDefaultChanged AndAlso cLive.DefaultValue IsNot Nothing Then lstScripts.Add(GenerateDropDefaultConstraint(tLive.TableName, cLive))

                    If Not cWanted.FieldType.Equals(cLive.FieldType, StringComparison.OrdinalIgnoreCase) OrElse
                        Not Nullable.Equals(cWanted.FieldTypeParam1, cLive.FieldTypeParam1) OrElse
                        Not Nullable.Equals(cWanted.FieldTypeParam2, cLive.FieldTypeParam2) OrElse
                        (cWanted.IsNullable AndAlso Not cLive.IsNullable) Then
                        lstScripts.Add(GenerateAlterColumn(tLive.TableName, cWanted))
                        lstLogs.Add("Changed column " & strName & " from " & cLive.ToString & " to " & cWanted.ToString)
                    End If

                    If blnDefaultChanged Then
                        If cWanted.DefaultValue IsNot Nothing Then lstScripts.Add(GenerateAddDefaultConstraint(tLive.TableName, cWanted))
                        lstLogs.Add("Changed default of " & strName & " to " & If(cWanted.DefaultValue, "none"))
                    End If
                Next

                If blnKeyChanged Then
                    If tWanted.PrimaryKeys.Count > 0 Then lstScripts.Add(GenerateCreatePrimaryKeyConstraint(tWanted))
                    lstLogs.Add("Changed primary key of " & tLive.TableName & " to (" & String.Join(", ", tWanted.PrimaryKeys) & ")")
                End If
            Next

            Return lstScripts

        End Function

        ''' <summary>
        ''' Compares against the schema read from the connection. stTransaction may be Nothing.
        ''' </summary>
        Public Shared Function GenerateUpgradeScripts(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal dWanted As Database) As List(Of String)
            Return GenerateUpgradeScripts(GetDatabaseSchema(scConnection, stTransaction), dWanted, New List(Of String))
        End Function

        Public Shared Sub SaveSchemaToFile(ByVal dDatabase As Database, ByVal strFileName As String)
            Using swFile As New IO.StreamWriter(strFileName)
                Dim xsSchema As New XmlSerializer(GetType(Database))
                xsSchema.Serialize(swFile, dDatabase)
            End Using
        End Sub

        Public Shared Function LoadSchemaFromFile(ByVal strFileName As String) As Database
            Using srFile As New IO.StreamReader(strFileName)
                Dim xsSchema As New XmlSerializer(GetType(Database))
                Return CType(xsSchema.Deserialize(srFile), Database)
            End Using
        End Function

#End Region

    End Class

End Namespace
