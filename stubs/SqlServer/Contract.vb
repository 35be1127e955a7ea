' Stand-in for Microsoft SQL Server: what the TDS front end (Tds.vb) and the statement engine (Engine.vb) hand each other.

''' <summary>One client connection's state.</summary>
Public Class Session
    Public Database As String = "master"
    Public Login As String
    Public IsAdmin As Boolean
    ''' <summary>The open transaction's id, 0 when none.</summary>
    Public TransactionId As Long
    Public Cancelled As Boolean
End Class

''' <summary>A column of a result set, in its declared SQL Server type.</summary>
Public Class ResultColumn
    Public Name As String
    ''' <summary>int, bigint, smallint, tinyint, bit, decimal, numeric, money, float, real, date, datetime, datetime2, time, char, varchar, nchar, nvarchar, binary, varbinary, uniqueidentifier, text, ntext, xml, image</summary>
    Public TypeName As String
    ''' <summary>Characters or bytes for string and binary types, -1 for max.</summary>
    Public Length As Integer
    Public Precision As Integer
    Public Scale As Integer
    Public Nullable As Boolean = True
    Public IsIdentity As Boolean
End Class

''' <summary>What one statement gives back, in order: a result set, a row count, a message, an error, a database change.</summary>
Public Class StatementResult
    Public Columns As List(Of ResultColumn)
    ''' <summary>Values as .NET objects (Integer, Long, Decimal, Double, String, Byte(), DateTime, TimeSpan, Guid, Boolean) or DBNull.</summary>
    Public Rows As List(Of Object())
    ''' <summary>Rows affected, -1 when none applies.</summary>
    Public RowCount As Integer = -1
    ''' <summary>Informational message text (PRINT, STATS progress).</summary>
    Public Info As String
    Public ErrorNumber As Integer
    Public ErrorText As String
    Public LineNumber As Integer = 1
    ''' <summary>Set when the statement changed the session's database.</summary>
    Public NewDatabase As String
End Class

''' <summary>A parameter of an sp_executesql call.</summary>
Public Class QueryParameter
    Public Name As String
    Public Value As Object
End Class
