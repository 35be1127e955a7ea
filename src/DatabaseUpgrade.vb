' The files import this namespace without the root namespace, so it is declared from Global.
Namespace Global.Valtatia.DatabaseUpgrade

    ''' <summary>
    ''' A database schema: its user tables. Public fields keep the XML of SaveSchemaToFile plain.
    ''' </summary>
    Public Class Database
        Public Tables As New List(Of Table)
    End Class

    ''' <summary>
    ''' PrimaryKeys holds the names of the key columns. PrimaryKeyConstraint is the key's name on
    ''' the server, and stays Nothing for a table without a key or one not read from a server.
    ''' </summary>
    Public Class Table
        Public TableName As String
        Public Columns As New List(Of Column)
        Public PrimaryKeys As New List(Of String)
        Public PrimaryKeyConstraint As String
    End Class

    ''' <summary>
    ''' FieldTypeParam1 is the size, the precision or the scale, whichever the type takes, with -1
    ''' for a max type. FieldTypeParam2 is set only for a precision and scale pair. DefaultValue is
    ''' the SQL expression as the server gives it, for example ((0)).
    ''' </summary>
    Public Class Column
        Public FieldName As String
        Public FieldType As String
        Public FieldTypeParam1 As Integer?
        Public FieldTypeParam2 As Integer?
        Public IsNullable As Boolean
        Public DefaultValue As String
        Public DefaultValueConstraintName As String
        Public IsIdentity As Boolean

        ''' <summary>
        ''' The definition as the Schema Compare list shows it, for example
        ''' decimal(18,2) NOT NULL DEFAULT ((0)) or nvarchar(MAX) NULL.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim strResult As String = FieldType

            If FieldTypeParam1.HasValue And FieldTypeParam2.HasValue Then
                strResult &= "(" & FieldTypeParam1.Value & "," & FieldTypeParam2.Value & ")"
            ElseIf FieldTypeParam1.HasValue Then
                strResult &= "(" & If(FieldTypeParam1.Value = -1, "MAX", CStr(FieldTypeParam1.Value)) & ")"
            End If

            strResult &= If(IsNullable, " NULL", " NOT NULL")
            If DefaultValue IsNot Nothing Then strResult &= " DEFAULT " & DefaultValue
            If IsIdentity Then strResult &= " IDENTITY"

            Return strResult
        End Function
    End Class

End Namespace
