' Converts a database schema and its table rows to and from a compact binary layout on a stream
' supplied by the caller. The schema comes first: a table count, then for each table its name, a
' one-byte column count and one record per column. Each record starts with a six-bit flag field
' and carries optional parts only when their flags are set. Row data is a row count followed, for
' each row, by a null bitmap with one bit per column and then the values of the non-null columns
' only. Values carry no type tags, so a table's data can only be read back with the same Table
' whose column types and order were used to write it. The bit-field fields are shared by reads and
' writes, so each row's or column's bits must be finished before the next field is started.
Imports Valtatia.DatabaseUpgrade
Imports System.IO
Imports System.Text

''' <summary>
''' Every call reads or writes at the stream's current position, so the caller must make calls in
''' the same order the data was written, for example schema first and then each table's rows.
''' </summary>
Public Class SqlBinaryWriter
    Implements IDisposable

#Region "Constructor"

    Public Sub New(ByVal sStream As Stream)
      ' The stream is kept as given and used directly for every read and write; nothing here
      ' seeks, buffers or closes it.
      m_sStream = sStream
    End Sub

#End Region

#Region "Public Interface"

    ''' <summary>
    ''' Reads the table count, tables and columns in the order StoreDatabase wrote them, and leaves
    ''' the stream just past the schema.
    ''' </summary>
    Public Function LoadDatabase() As Database
      Return ReadSchemaDatabase()
    End Function

    Public Sub StoreDatabase( _
        ByVal dDatabase As Database)
      WriteSchemaDatabase(dDatabase)
    End Sub

    ''' <summary>
    ''' Existing rows are cleared first, and values are placed by column index, so dtTable's columns
    ''' must be in the same order as tTable's.
    ''' </summary>
    Public Sub LoadTable(ByVal tTable As Table, _
        ByVal dtTable As DataTable)
      ' Initialise.
      dtTable.Rows.Clear()

      Dim intNumRows As Integer = ReadInteger()

      Dim intRow As Integer
      Dim drNewRow As DataRow
      Dim intColumn As Integer
      For intRow = 0 To intNumRows - 1
        drNewRow = dtTable.NewRow()
        ' One bitmap per row covers every column, taking (count + 7) \ 8 bytes; for example 10
        ' columns need 2 bytes, read before any of that row's values.
        LoadBitField(tTable.Columns.Count)
        For intColumn = 0 To tTable.Columns.Count - 1
          If ReadBitField() Then
            drNewRow(intColumn) = DBNull.Value
          Else
            drNewRow(intColumn) = ReadValue(tTable.Columns(intColumn))
          End If
        Next
        dtTable.Rows.Add(drNewRow)
      Next
    End Sub

    ''' <summary>
    ''' Reads only the row-count prefix, so a caller can follow it with that many LoadTableRow calls
    ''' instead of filling a DataTable all at once.
    ''' </summary>
    Public Function LoadTableRowCount() As Integer
      Return ReadInteger()
    End Function

    ''' <summary>
    ''' Reads one row in the same layout as LoadTable, returning DBNull.Value for columns whose null
    ''' bit is set.
    ''' </summary>
    Public Function LoadTableRow(ByVal tTable As Table) As Object()
      Dim aobjData(tTable.Columns.Count - 1) As Object

      LoadBitField(tTable.Columns.Count)
      Dim intColumn As Integer
      For intColumn = 0 To tTable.Columns.Count - 1
        If ReadBitField() Then
          aobjData(intColumn) = DBNull.Value
        Else
          aobjData(intColumn) = ReadValue(tTable.Columns(intColumn))
        End If
      Next

      LoadTableRow = aobjData
    End Function

    Public Sub StoreTable(ByVal tTable As Table, _
        ByVal dtTable As DataTable)
      ' The count is written first so the reader knows how many row records follow.
      WriteInteger(dtTable.Rows.Count)

      Dim intColumn As Integer
      For Each drRow As DataRow In dtTable.Rows
        ResetBitField()
        For intColumn = 0 To tTable.Columns.Count - 1
          If drRow.IsNull(intColumn) Then
            WriteBitField(True)
          Else
            WriteBitField(False)
          End If
        Next
        ' The bitmap is written before any value because null columns contribute no bytes, and the
        ' reader depends on these bits to know which values follow.
        SaveBitField()
        For intColumn = 0 To dtTable.Columns.Count - 1
          If Not drRow.IsNull(intColumn) Then
            WriteValue(tTable.Columns(intColumn), drRow(intColumn))
          End If
        Next
      Next
    End Sub

    ''' <summary>
    ''' Streams rows straight from a data reader, whose column order must match tTable. intNumRows
    ''' is written before the rows are read, so the reader must return exactly that many rows.
    ''' </summary>
    Public Sub StoreTable(ByVal tTable As Table, _
        ByVal intNumRows As Integer, _
        ByVal drReader As SqlClient.SqlDataReader)
      ' Store the number of rows
      WriteInteger(intNumRows)

      Dim intColumn As Integer
      Dim intRow As Integer
      For intRow = 0 To intNumRows - 1
        If drReader.Read() Then
          ' The bit field stores if each value is null
          ResetBitField()
          For intColumn = 0 To tTable.Columns.Count - 1
            If drReader.IsDBNull(intColumn) Then
              WriteBitField(True)
            Else
              WriteBitField(False)
            End If
          Next
          SaveBitField()

          ' Store the data
          For intColumn = 0 To tTable.Columns.Count - 1
            If Not drReader.IsDBNull(intColumn) Then
              WriteValue(tTable.Columns(intColumn), drReader(intColumn))
            End If
          Next
        Else
          ' By this point the count and earlier rows are already on the stream, so the output is
          ' incomplete when this is thrown.
          Throw New Exception("Rows deleted while saving.")
        End If
      Next

      ' Check that there are no extra rows
      If drReader.Read() Then
        Throw New Exception("Rows added while saving.")
      End If
    End Sub

#End Region

#Region "Support Routines"

    ''' <summary>
    ''' The lower-cased SQL type name chooses the encoding; each case must consume exactly the bytes
    ''' the matching case in WriteValue produced, or every later value in the stream is misread.
    ''' </summary>
    Private Function ReadValue(ByVal cColumn As Column) As Object
        ' These should be lower case
        Select Case cColumn.FieldType.ToLower()
            Case "bigint"
            Return ReadLong()
            Case "binary"
            Return ReadBlob()
            Case "bit"
            Return ReadBoolean()
            Case "char"
            Return ReadString()
            Case "date"
            Return ReadDate()
            Case "datetime"
            Return ReadDateTime()
            Case "datetime2"
            Return ReadDateTime()
            Case "datetimeoffset"
            ' The clock time comes first, then the offset as milliseconds, matching the write
            ' order in WriteValue.
            Return New DateTimeOffset(ReadDateTime(), ReadTime())
            Case "decimal"
            Return ReadDecimal()
            Case "float"
            Return ReadDouble()
            Case "image"
            Return ReadBlob()
            Case "int"
            Return ReadInteger()
            Case "money"
            Return ReadDecimal()
            Case "nchar"
            Return ReadString()
            Case "ntext"
            Return ReadString()
            Case "numeric"
            Return ReadDecimal()
            Case "nvarchar"
            Return ReadString()
            Case "real"
            Return ReadDecimal()
            Case "smalldatetime"
            Return ReadDateTime()
            Case "smallint"
            Return ReadShort()
            Case "smallmoney"
            Return ReadDecimal()
            Case "text"
            Return ReadString()
            Case "time"
            Return ReadTime()
            Case "tinyint"
            Return ReadByte()
            Case "uniqueidentifier"
            Return ReadGuid()
            Case "varbinary"
            Return ReadBlob()
            Case "varchar"
            Return ReadString()
            Case "xml"
            Return ReadString()
            Case Else
            ' An unknown type throws before anything is read, so the stream stays positioned at
            ' the value.
            Throw New ApplicationException("Data type not understood: " & cColumn.FieldType)
        End Select
    End Function

    ''' <summary>
    ''' Converts the value to the type the encoding expects and writes it; "real" is stored as a
    ''' 16-byte Decimal, the same as ReadValue reads it back.
    ''' </summary>
    Private Sub WriteValue(ByVal cColumn As Column, _
        ByVal objValue As Object)
        Select Case cColumn.FieldType.ToLower()
            Case "bigint"
            WriteLong(CLng(objValue))
            Case "binary"
            WriteBlob(CType(objValue, Byte()))
            Case "bit"
            WriteBoolean(CBool(objValue))
            Case "char"
            WriteString(CStr(objValue))
            Case "date"
            WriteDate(CDate(objValue))
            Case "datetime"
            WriteDateTime(CDate(objValue))
            Case "datetime2"
            WriteDateTime(CDate(objValue))
            Case "datetimeoffset"
            ' The DateTime part is the clock time without the offset, and the offset is written
            ' separately just after it.
            WriteDateTime(CType(objValue, System.DateTimeOffset).DateTime)
            WriteTime(CType(objValue, System.DateTimeOffset).Offset)
            Case "decimal"
            WriteDecimal(CDec(objValue))
            Case "float"
            WriteDouble(CDbl(objValue))
            Case "image"
            WriteBlob(CType(objValue, Byte()))
            Case "int"
            WriteInteger(CInt(objValue))
            Case "money"
            WriteDecimal(CDec(objValue))
            Case "nchar"
            WriteString(CStr(objValue))
            Case "ntext"
            WriteString(CStr(objValue))
            Case "numeric"
            WriteDecimal(CDec(objValue))
            Case "nvarchar"
            WriteString(CStr(objValue))
            Case "real"
            WriteDecimal(CDec(objValue))
            Case "smalldatetime"
            WriteDateTime(CDate(objValue))
            Case "smallint"
            WriteShort(CShort(objValue))
            Case "smallmoney"
            WriteDecimal(CDec(objValue))
            Case "text"
            WriteString(CStr(objValue))
            Case "time"
            WriteTime(CType(objValue, System.TimeSpan))
            Case "tinyint"
            WriteByte(CByte(objValue))
            Case "uniqueidentifier"
            WriteGuid(CType(objValue, System.Guid))
            Case "varbinary"
            WriteBlob(CType(objValue, Byte()))
            Case "varchar"
            WriteString(CStr(objValue))
            Case "xml"
            WriteString(CStr(objValue))
            Case Else
            Throw New ApplicationException("Data type not understood: " & cColumn.FieldType)
        End Select
    End Sub

#End Region

#Region "Schema Handling"

    ''' <summary>
    ''' Each table's columns and primary keys are rebuilt from the stream in the stored order.
    ''' </summary>
    Private Function ReadSchemaDatabase() As Database
        Dim dDatabase As New Database()

        ' Read the number of tables.
        Dim intTables As Integer = ReadInteger()

        Dim intTable As Integer
        For intTable = 0 To intTables - 1
            ' Read the table.
            dDatabase.Tables.Add(ReadSchemaTable())
        Next

        Return dDatabase
    End Function

    Private Sub WriteSchemaDatabase( _
        ByVal dDatabase As Database)
        ' Store the number of tables.
        WriteInteger(dDatabase.Tables.Count)

        Dim intTable As Integer
        For intTable = 0 To dDatabase.Tables.Count - 1
            ' Store the table.
            WriteSchemaTable(dDatabase.Tables(intTable))
        Next
    End Sub

    ''' <summary>
    ''' The column count is a single byte, so a stored table has at most 255 columns.
    ''' </summary>
    Private Function ReadSchemaTable() As Table
        Dim tTable As New Table()
        tTable.TableName = ReadString()

        ' Get the number of colums (max 255)
        Dim bytFields As Byte = ReadByte()

        Dim intField As Integer
        For intField = 0 To bytFields - 1
            tTable.Columns.Add(ReadSchemaColumn(tTable))
        Next

        Return tTable
    End Function

    Private Sub WriteSchemaTable(ByVal tTable As Table)
        WriteString(tTable.TableName)

        ' CByte throws OverflowException when a table has more than 255 columns, before any column
        ' record is written.
        WriteByte(CByte(tTable.Columns.Count))

        Dim intField As Integer
        For intField = 0 To tTable.Columns.Count - 1
            WriteSchemaColumn(tTable, tTable.Columns(intField))
        Next
    End Sub

    ''' <summary>
    ''' On the stream, the flag byte comes first, then the name and type, then only the optional
    ''' values whose flags are set. For example, a nullable primary-key column with FieldTypeParam1
    ''' = 50 has bits 0, 2 and 5 set (1 + 4 + 32 = 37), followed by two strings and an Int32 of 50.
    ''' </summary>
    Private Function ReadSchemaColumn(ByVal tTable As Table) As Column
        Dim cColumn As New Column()

        Dim blnPrimaryKey As Boolean

        ' Load a bit map of all the options
        ' 1   FieldTypeParam1 Exists
        ' 1   FieldTypeParam2 Exists
        ' 1   IsNullable
        ' 1   DefaultValue Exists
        ' 1   IsIdentity
        ' 1   PrimaryKey

        LoadBitField(6)

        ' Fixed parameters
        cColumn.FieldName = ReadString()
        cColumn.FieldType = ReadString()

        ' Bit field parameters and flags
        If ReadBitField() Then
            cColumn.FieldTypeParam1 = ReadInteger()
        End If
        If ReadBitField() Then
            cColumn.FieldTypeParam2 = ReadInteger()
        End If
        ' The flags must be read in exactly the order WriteSchemaColumn wrote them, because each
        ' ReadBitField call moves to the next bit.
        cColumn.IsNullable = ReadBitField()
        If ReadBitField() Then
            cColumn.DefaultValue = ReadString()
        End If
        cColumn.IsIdentity = ReadBitField()
        blnPrimaryKey = ReadBitField()
        ' Key columns are added in column order, so a table's primary-key list is rebuilt in the
        ' order its columns appear.
        If blnPrimaryKey Then
            ' Add this column to the primary key for the table.
            tTable.PrimaryKeys.Add(cColumn.FieldName)
        End If

        Return cColumn
    End Function

    Private Sub WriteSchemaColumn( _
        ByVal tTable As Table, _
        ByVal cColumn As Column)

        ' Save a bit map of all the options
        ' 1   FieldTypeParam1 Exists
        ' 1   FieldTypeParam2 Exists
        ' 1   IsNullable
        ' 1   DefaultValue Exists
        ' 1   IsIdentity
        ' 1   PrimaryKey

        ResetBitField()

        ' Bit field parameters and flags
        WriteBitField(cColumn.FieldTypeParam1 IsNot Nothing)
        WriteBitField(cColumn.FieldTypeParam2 IsNot Nothing)
        WriteBitField(cColumn.IsNullable)
        WriteBitField(cColumn.DefaultValue IsNot Nothing)
        WriteBitField(cColumn.IsIdentity)
        ' Membership is tested by field name, so the key flag depends on PrimaryKeys holding the
        ' exact FieldName strings.
        WriteBitField(tTable.PrimaryKeys.Contains(cColumn.FieldName))

        SaveBitField()

        ' Fixed parameters
        WriteString(cColumn.FieldName)
        WriteString(cColumn.FieldType)

        ' Bit field parameters and flags
        If cColumn.FieldTypeParam1 IsNot Nothing Then
            WriteInteger(CInt(cColumn.FieldTypeParam1))
        End If
        If cColumn.FieldTypeParam2 IsNot Nothing Then
            WriteInteger(CInt(cColumn.FieldTypeParam2))
        End If
        If cColumn.DefaultValue IsNot Nothing Then
            WriteString(cColumn.DefaultValue)
        End If

    End Sub

#End Region

#Region "Bit Field Handling"

    ''' <summary>
    ''' The number of bytes the current bit field uses; while writing, it grows as bits start new
    ''' bytes.
    ''' </summary>
    Private m_intBitFieldSize As Integer
    ''' <summary>
    ''' The current bit within the current byte, running 1, 2, 4 … 128 with the least significant
    ''' bit first.
    ''' </summary>
    Private m_intBitFieldMask As Integer
    ''' <summary>
    ''' The index of the byte holding the current bit.
    ''' </summary>
    Private m_intBitFieldIndex As Integer
    ''' <summary>
    ''' One buffer serves both reading and writing, so a bit field must be fully written or read
    ''' before another one is started.
    ''' </summary>
    Private m_abytBitFieldData() As Byte

    ''' <summary>
    ''' Int((n + 7) / 8) rounds up to whole bytes; for example 6 bits gives Int(1.625) = 1 byte, and
    ''' 0 bits reads nothing.
    ''' </summary>
    Private Sub LoadBitField(ByVal intBitCount As Integer)
        ' Load a bit field of intBitCount bits in length.
        m_intBitFieldSize = CInt(Int((intBitCount + 7) / 8))
        m_abytBitFieldData = ReadBytes(m_intBitFieldSize)
        m_intBitFieldMask = 1
        m_intBitFieldIndex = 0
    End Sub

    ''' <summary>
    ''' A fresh 128-byte buffer, all zeros, allows up to 1024 bits, and only the bytes actually used
    ''' are saved.
    ''' </summary>
    Private Sub ResetBitField()
        ' Start a new bit field.
        ReDim m_abytBitFieldData(127)
        m_intBitFieldSize = 0
        m_intBitFieldMask = 1
        m_intBitFieldIndex = 0
    End Sub

    ''' <summary>
    ''' When no bits were written the size is 0, nothing is written, and LoadBitField(0) reads
    ''' nothing back, so the two stay in step.
    ''' </summary>
    Private Sub SaveBitField()
        ' Save the locally stored bit field.
        Dim abytData(m_intBitFieldSize - 1) As Byte

        If m_intBitFieldSize > 0 Then
            System.Array.Copy(m_abytBitFieldData, 0, abytData, 0, m_intBitFieldSize)

            ' Save the data to the disk.
            WriteBytes(abytData)
        End If
    End Sub

    ''' <summary>
    ''' Moves the mask to the next bit and steps to the next byte after bit 128, matching the order
    ''' WriteBitField used.
    ''' </summary>
    Private Function ReadBitField() As Boolean
        ' Read the next bit in the bit field.
        ReadBitField = ((m_abytBitFieldData(m_intBitFieldIndex) And m_intBitFieldMask) <> 0)
        m_intBitFieldMask <<= 1
        If m_intBitFieldMask > 128 Then
            m_intBitFieldMask = 1
            m_intBitFieldIndex += 1
        End If
    End Function

    ''' <summary>
    ''' The size grows when the first bit of a byte is written; for example 9 bits give a size of 2.
    ''' </summary>
    Private Sub WriteBitField(ByVal blnValue As Boolean)
        ' Write a bit to the bit field.
        If m_intBitFieldMask = 1 Then
            m_intBitFieldSize += 1
        End If

        ' Only true bits are set, which relies on ResetBitField having zeroed the buffer.
        If blnValue Then
            m_abytBitFieldData(m_intBitFieldIndex) = CByte(m_abytBitFieldData(m_intBitFieldIndex) Or m_intBitFieldMask)
        End If
        m_intBitFieldMask <<= 1
        If m_intBitFieldMask > 128 Then
            m_intBitFieldMask = 1
            m_intBitFieldIndex += 1
        End If
    End Sub

#End Region

#Region "Data Handling"

    ''' <summary>
    ''' Any non-zero byte reads as True; WriteBoolean stores 255 or 0.
    ''' </summary>
    Private Function ReadBoolean() As Boolean
        Return (ReadBytes(1)(0) <> 0)
    End Function

    Private Sub WriteBoolean(ByVal blnValue As Boolean)
        WriteBytes(New Byte() {CByte(If(blnValue, 255, 0))})
    End Sub

    Private Function ReadByte() As Byte
        Return ReadBytes(1)(0)
    End Function

    Private Sub WriteByte(ByVal bytValue As Byte)
        WriteBytes(New Byte() {bytValue})
    End Sub

    ''' <summary>
    ''' Uses two bytes, the UTF-16 code unit as BitConverter lays it out.
    ''' </summary>
    Private Function ReadChar() As Char
        Return BitConverter.ToChar(ReadBytes(2), 0)
    End Function

    Private Sub WriteChar(ByVal chrValue As Char)
        WriteBytes(BitConverter.GetBytes(chrValue))
    End Sub

    Private Function ReadShort() As Int16
        Return BitConverter.ToInt16(ReadBytes(2), 0)
    End Function

    Private Sub WriteShort(ByVal shtValue As Int16)
        WriteBytes(BitConverter.GetBytes(shtValue))
    End Sub

    ''' <summary>
    ''' BitConverter follows the platform's byte order, so the stream holds integers in the writing
    ''' machine's byte order.
    ''' </summary>
    Private Function ReadInteger() As Int32
        Return BitConverter.ToInt32(ReadBytes(4), 0)
    End Function

    Private Sub WriteInteger(ByVal intValue As Int32)
        WriteBytes(BitConverter.GetBytes(intValue))
    End Sub

    Private Function ReadLong() As Int64
        Return BitConverter.ToInt64(ReadBytes(8), 0)
    End Function

    Private Sub WriteLong(ByVal lngValue As Int64)
        WriteBytes(BitConverter.GetBytes(lngValue))
    End Sub

    Private Function ReadSingle() As Single
        Return BitConverter.ToSingle(ReadBytes(4), 0)
    End Function

    Private Sub WriteSingle(ByVal sngValue As Single)
        WriteBytes(BitConverter.GetBytes(sngValue))
    End Sub

    Private Function ReadDouble() As Double
        Return BitConverter.ToDouble(ReadBytes(8), 0)
    End Function

    Private Sub WriteDouble(ByVal dblValue As Double)
        WriteBytes(BitConverter.GetBytes(dblValue))
    End Sub

    ''' <summary>
    ''' The value is stored as the four Int32s from Decimal.GetBits (low, middle and high parts of
    ''' the integer, then sign and scale), 16 bytes in all. The Decimal constructor rejects an
    ''' invalid sign and scale word.
    ''' </summary>
    Private Function ReadDecimal() As Decimal
        Dim intBits(3) As Integer
        Dim intIndex As Integer
        For intIndex = 0 To intBits.Length - 1
            intBits(intIndex) = BitConverter.ToInt32(ReadBytes(4), 0)
        Next

        Return New Decimal(intBits)
    End Function

    Private Sub WriteDecimal(ByVal decValue As Decimal)
        Dim intBits() As Integer = Decimal.GetBits(decValue)
        Dim intBit As Integer
        For Each intBit In intBits
            WriteBytes(BitConverter.GetBytes(intBit))
        Next
    End Sub

    ''' <summary>
    ''' The prefix is a count of UTF-8 bytes, not characters; for example "é" has a prefix of 2. A
    ''' negative prefix is rejected by ReadBytes.
    ''' </summary>
    Private Function ReadString() As String
        Dim intLength As Integer = BitConverter.ToInt32(ReadBytes(4), 0)
        Dim abytString() As Byte = ReadBytes(intLength)

        Return Encoding.UTF8.GetString(abytString)
    End Function

    Private Sub WriteString(ByVal strValue As String)
        Dim abytString() As Byte = System.Text.Encoding.UTF8.GetBytes(strValue)

        WriteBytes(BitConverter.GetBytes(abytString.Length))
        WriteBytes(abytString)
    End Sub

    ''' <summary>
    ''' The 16 bytes are in Guid.ToByteArray order, so the value round-trips exactly through
    ''' WriteGuid.
    ''' </summary>
    Private Function ReadGuid() As Guid
        Return New Guid(ReadBytes(16))
    End Function

    Private Sub WriteGuid(ByVal gValue As Guid)
        WriteBytes(gValue.ToByteArray)
    End Sub

    ''' <summary>
    ''' An Int32 length followed by the raw bytes; a zero length gives an empty array.
    ''' </summary>
    Private Function ReadBlob() As Byte()
        Dim intLen As Integer = BitConverter.ToInt32(ReadBytes(4), 0)
        Return ReadBytes(intLen)
    End Function

    Private Sub WriteBlob(ByVal abytData() As Byte)
        WriteBytes(BitConverter.GetBytes(abytData.Length))
        WriteBytes(abytData)
    End Sub

    ''' <summary>
    ''' The start point for the date and date-time encodings; values before it are stored as 0 and
    ''' so come back as this date.
    ''' </summary>
    Private m_dtZeroDay As New Date(1753, 1, 1)

    Private Function ReadDate() As Date
        Dim uintData As UInt32

        ' This counts the number of days since zero day.
        uintData = BitConverter.ToUInt32(ReadBytes(4), 0)
        ' The stored number is a count of whole days from the zero day.
        Return m_dtZeroDay + TimeSpan.FromDays(uintData)
    End Function

    Private Sub WriteDate(ByVal dtValue As Date)
        Dim uintData As UInt32

        ' This saves the date as the number of days after zero day.
        If dtValue.Date < m_dtZeroDay Then
            uintData = 0
        Else
            ' Both operands are midnights, so TotalDays is a whole number and CUInt loses nothing.
            uintData = CUInt((dtValue.Date - m_dtZeroDay).TotalDays)
        End If
        WriteBytes(BitConverter.GetBytes(uintData))
    End Sub

    Private Function ReadDateTime() As Date
        Dim ulngData As UInt64

        ' This counts the number of milliseconds since zero day.
        ulngData = BitConverter.ToUInt64(ReadBytes(8), 0)
        ' The stored number is a count of milliseconds from the zero day.
        Return m_dtZeroDay + TimeSpan.FromMilliseconds(ulngData)
    End Function

    Private Sub WriteDateTime(ByVal dtValue As Date)
        Dim ulngData As UInt64

        ' This saves the date-time as the number of milliseconds after zero day.
        If dtValue < m_dtZeroDay Then
            ulngData = 0
        Else
            ' CULng rounds to the nearest millisecond, so datetime2 precision below one
            ' millisecond is lost. For example 1753-01-01 00:00:01.5 is stored as 1500.
            ulngData = CULng((dtValue - m_dtZeroDay).TotalMilliseconds)
        End If
        WriteBytes(BitConverter.GetBytes(ulngData))
    End Sub

    Private Function ReadTime() As TimeSpan
        Dim intData As Integer

        ' This counts the number of millseconds since midnight.
        intData = BitConverter.ToInt32(ReadBytes(4), 0)
        Return TimeSpan.FromMilliseconds(intData)
    End Function

    Private Sub WriteTime(ByVal tsValue As TimeSpan)
        Dim intData As Integer

        ' This saves the time as the number of milliseconds after midnight.
        intData = CInt(tsValue.TotalMilliseconds)
        WriteBytes(BitConverter.GetBytes(intData))
    End Sub

    Private Sub WriteBytes(ByVal abytData() As Byte)
        ' Each encoded field is written straight to the stream as it is produced.
        m_sStream.Write(abytData, 0, abytData.Length)
    End Sub

    ''' <summary>
    ''' Lengths above this go through ReadLargeBytes; at or below it a single array of the exact
    ''' size is allocated.
    ''' </summary>
    Private Const m_intReadChunkSize As Integer = 81920

    Private Function ReadBytes(ByVal intLength As Integer) As Byte()
        ' A negative length, for example from a corrupt prefix, is rejected before any allocation.
        If intLength < 0 Then
            Throw New InvalidDataException("Invalid length in stream: " & intLength)
        End If
        If intLength > m_intReadChunkSize Then
            Return ReadLargeBytes(intLength)
        End If

        ' For a length of 0 this declares an empty array, which is returned without touching the
        ' stream.
        Dim abytData(intLength - 1) As Byte
        Dim intOffset As Integer
        Dim intRead As Integer

        ' Stream.Read may return fewer bytes than asked, so reading repeats until the length is
        ' filled. A zero read means the stream ended before it was.
        If intLength > 0 Then
            Dim intRemaining As Integer = intLength
            Do
                intRead = m_sStream.Read(abytData, intOffset, intRemaining)
                If intRead = 0 Then
                    Throw New EndOfStreamException()
                End If
                intOffset += intRead
                intRemaining -= intRead
            Loop Until intRemaining = 0
        End If

        Return abytData
    End Function

    Private Function ReadLargeBytes(ByVal intLength As Integer) As Byte()
        ' Read in chunks so that the buffer only grows as data actually arrives.
        Dim abytChunk(m_intReadChunkSize - 1) As Byte
        Using msData As New MemoryStream()
            Dim intRemaining As Integer = intLength
            Do While intRemaining > 0
                ' Math.Min keeps the last chunk from reading past the requested length into the
                ' next field's bytes.
                Dim intRead As Integer = m_sStream.Read(abytChunk, 0, Math.Min(intRemaining, abytChunk.Length))
                If intRead = 0 Then
                    Throw New EndOfStreamException()
                End If
                msData.Write(abytChunk, 0, intRead)
                intRemaining -= intRead
            Loop
            ' ToArray copies the collected bytes into an array of exactly the requested length.
            Return msData.ToArray()
        End Using
    End Function

#End Region

#Region " IDisposable Support "

    ''' <summary>
    ''' Only the disposed flag is set; the stream is not closed and stays with the caller.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not m_blnDisposed Then
        End If

        m_blnDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region

    ''' <summary>
    ''' The stream's position moves with every read and write, so the order of calls decides what
    ''' each one reads or overwrites.
    ''' </summary>
    Private m_sStream As IO.Stream

    ''' <summary>
    ''' Set by Dispose; nothing else here reads it.
    ''' </summary>
    Private m_blnDisposed As Boolean

End Class
