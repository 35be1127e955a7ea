' Stand-in for Microsoft SQL Server: the TDS 7.4 front end (no encryption), one thread per client connection on 127.0.0.1.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>Accepts connections on a port of 127.0.0.1 and serves each on its own thread.</summary>
Public Class TdsServer
    Public ReadOnly Engine As Engine
    Public ReadOnly ServerName As String, Login As String, Password As String

    Public Sub New(enEngine As Engine, strServerName As String, strLogin As String, strPassword As String)
        Engine = enEngine
        ServerName = strServerName
        Login = strLogin
        Password = strPassword
    End Sub

    ''' <summary>Starts listening; sessions that come in on an admin port are dedicated admin connections.</summary>
    Public Sub Listen(intPort As Integer, blnAdmin As Boolean)
        Dim tlListener As New TcpListener(IPAddress.Loopback, intPort)
        tlListener.Start()
        Dim thrAccept As New Thread(Sub()
                                        Do
                                            ' Every connection that reaches the admin port is
                                            ' accepted and served, while SQL Server allows only
                                            ' one dedicated admin connection at a time.
                                            Dim tcConnection As New TdsConnection(Me, tlListener.AcceptTcpClient(), blnAdmin)
                                            Dim thrConnection As New Thread(AddressOf tcConnection.Run) With {.IsBackground = True}
                                            thrConnection.Start()
                                        Loop
                                    End Sub) With {.IsBackground = True}
        thrAccept.Start()
    End Sub
End Class

''' <summary>A column's or parameter's TYPE_INFO: the TDS type token, its length (-1 for a PLP max type), precision and scale.</summary>
Friend Class TdsType
    Public Token As Byte
    Public Size As Integer
    Public Precision As Integer
    Public Scale As Integer
    ''' <summary>char(n), nchar(n), binary(n): values are padded to Length.</summary>
    Public PadTo As Integer

    ' The fixed-length types, their nullable types and sizes: SqlClient reads a NOT NULL column's values in the fixed type.
    Private Shared ReadOnly s_abFixed As Byte() = {&H30, &H34, &H38, &H7F, &H32, &H3B, &H3E, &H3C, &H3D, &H7A, &H3A}
    Private Shared ReadOnly s_abNullable As Byte() = {&H26, &H26, &H26, &H26, &H68, &H6D, &H6D, &H6E, &H6F, &H6E, &H6F}
    Private Shared ReadOnly s_aintSizes As Integer() = {1, 2, 4, 8, 1, 4, 8, 8, 8, 4, 4}

    Public Function IsFixed() As Boolean
        Return Array.IndexOf(s_abFixed, Token) >= 0
    End Function

    ''' <summary>The token, a fixed-length type given as its nullable type.</summary>
    Private Function BaseToken() As Byte
        Return If(IsFixed, s_abNullable(Array.IndexOf(s_abFixed, Token)), Token)
    End Function

    Public Function IsShortLength() As Boolean
        Return Array.IndexOf(New Byte() {&HA7, &HAF, &HE7, &HEF, &HA5, &HAD}, Token) >= 0
    End Function

    Public Function IsText() As Boolean
        Return Token = &H23 OrElse Token = &H63 OrElse Token = &H22
    End Function

    Public Function IsPlp() As Boolean
        Return Token = &HF1 OrElse (IsShortLength AndAlso Size < 0)
    End Function

    ''' <summary>The wire type of a result column in its declared SQL Server type.</summary>
    Public Shared Function FromColumn(rcColumn As ResultColumn) As TdsType
        Dim ttType As TdsType = FromDeclared(rcColumn)
        For intFixed As Integer = 0 To s_abFixed.Length - 1
            If Not rcColumn.Nullable AndAlso ttType.Token = s_abNullable(intFixed) AndAlso ttType.Size = s_aintSizes(intFixed) Then ttType.Token = s_abFixed(intFixed) : Exit For
        Next
        Return ttType
    End Function

    Private Shared Function FromDeclared(rcColumn As ResultColumn) As TdsType
        Dim intLength As Integer = rcColumn.Length
        Dim intBytes As Integer = If(intLength < 0 OrElse intLength > 8000, -1, If(intLength = 0, 8000, intLength))
        Dim intChars As Integer = If(intLength < 0 OrElse intLength > 4000, -1, If(intLength = 0, 4000, intLength))
        Dim strType As String = LCase(rcColumn.TypeName)
        Select Case strType
            Case "int" : Return New TdsType With {.Token = &H26, .Size = 4}
            Case "bigint" : Return New TdsType With {.Token = &H26, .Size = 8}
            Case "smallint" : Return New TdsType With {.Token = &H26, .Size = 2}
            Case "tinyint" : Return New TdsType With {.Token = &H26, .Size = 1}
            Case "bit" : Return New TdsType With {.Token = &H68, .Size = 1}
            Case "decimal", "numeric"
                Dim intPrecision As Integer = If(rcColumn.Precision > 0, rcColumn.Precision, 18)
                Return New TdsType With {.Token = If(strType = "decimal", &H6A, &H6C), .Precision = intPrecision, .Scale = rcColumn.Scale,
                                         .Size = 17}
            Case "money" : Return New TdsType With {.Token = &H6E, .Size = 8}
            Case "float" : Return New TdsType With {.Token = &H6D, .Size = 8}
            Case "real" : Return New TdsType With {.Token = &H6D, .Size = 4}
            Case "date" : Return New TdsType With {.Token = &H28, .Size = 3}
            Case "datetime" : Return New TdsType With {.Token = &H6F, .Size = 8}
            Case "datetime2", "time", "datetimeoffset" : Return New TdsType With {.Token = If(strType = "time", &H29, If(strType = "datetime2", &H2A, &H2B)), .Scale = If(rcColumn.Scale > 0 OrElse rcColumn.Precision > 0, rcColumn.Scale, 7)}
            Case "char" : Return New TdsType With {.Token = &HAF, .Size = Math.Max(intBytes, 1), .PadTo = intLength}
            Case "varchar" : Return New TdsType With {.Token = &HA7, .Size = intBytes}
            Case "nchar" : Return New TdsType With {.Token = &HEF, .Size = Math.Max(intChars, 1) * 2, .PadTo = intLength}
            Case "binary" : Return New TdsType With {.Token = &HAD, .Size = Math.Max(intBytes, 1), .PadTo = intLength}
            Case "varbinary" : Return New TdsType With {.Token = &HA5, .Size = intBytes}
            Case "uniqueidentifier" : Return New TdsType With {.Token = &H24, .Size = 16}
            Case "text" : Return New TdsType With {.Token = &H23, .Size = Integer.MaxValue}
            Case "ntext" : Return New TdsType With {.Token = &H63, .Size = Integer.MaxValue}
            Case "image" : Return New TdsType With {.Token = &H22, .Size = Integer.MaxValue}
            Case "xml" : Return New TdsType With {.Token = &HF1, .Size = -1}
            ' Any type not named above, smalldatetime, smallmoney and sql_variant included, goes
            ' out as nvarchar here. SQL Server sends each of these in its own wire type.
            Case Else : Return New TdsType With {.Token = &HE7, .Size = If(intChars < 0, -1, intChars * 2)}
        End Select
    End Function

    ''' <summary>Reads a TYPE_INFO; in a bulk load's COLMETADATA (blnColumn) text, ntext and image carry a table name.</summary>
    Public Shared Function Read(brIn As BinaryReader, blnColumn As Boolean) As TdsType
        Dim ttType As New TdsType With {.Token = brIn.ReadByte()}
        With ttType
            Select Case .Token
                Case &H30, &H32, &H34, &H38, &H7F, &H3A, &H3B, &H3C, &H3D, &H3E, &H7A : .Size = s_aintSizes(Array.IndexOf(s_abFixed, .Token))
                Case &H6A, &H6C : .Size = brIn.ReadByte() : .Precision = brIn.ReadByte() : .Scale = brIn.ReadByte()
                Case &H28 : .Size = 3
                Case &H29, &H2A, &H2B : .Scale = brIn.ReadByte()
                Case &HF1
                    If brIn.ReadByte() = 1 Then
                        brIn.ReadBytes(brIn.ReadByte() * 2) : brIn.ReadBytes(brIn.ReadByte() * 2) : brIn.ReadBytes(brIn.ReadUInt16() * 2)
                    End If
                    .Size = -1
                Case &H23, &H63, &H22
                    .Size = brIn.ReadInt32()
                    If .Token <> &H22 Then brIn.ReadBytes(5)
                    If blnColumn Then brIn.ReadBytes(brIn.ReadUInt16() * 2)
                Case Else
                    If .IsShortLength Then
                        .Size = brIn.ReadUInt16()
                        If .Size = &HFFFF Then .Size = -1
                        If .Token = &HA7 OrElse .Token = &HAF OrElse .Token = &HE7 OrElse .Token = &HEF Then brIn.ReadBytes(5)
                    Else
                        .Size = brIn.ReadByte()
                    End If
            End Select
        End With
        Return ttType
    End Function

    Public Sub Write(tcOut As TdsConnection)
        tcOut.B(Token)
        If IsFixed Then Return
        Select Case Token
            Case &H6A, &H6C : tcOut.B(Size) : tcOut.B(Precision) : tcOut.B(Scale)
            Case &H28
            Case &H29, &H2A, &H2B : tcOut.B(Scale)
            Case &HF1 : tcOut.B(0)
            Case &H23, &H63, &H22
                tcOut.I32(Size)
                If Token <> &H22 Then tcOut.Raw(TdsConnection.Collation)
                tcOut.B(1) : tcOut.U16(0)
            Case Else
                If IsShortLength Then
                    tcOut.U16(If(Size < 0, &HFFFF, Size))
                    If Token <> &HA5 AndAlso Token <> &HAD Then tcOut.Raw(TdsConnection.Collation)
                Else
                    tcOut.B(Size)
                End If
        End Select
    End Sub

    ''' <summary>A value in its framing: length byte, length word, PLP chunks or text pointer, then its bytes.</summary>
    Public Sub WriteValue(tcOut As TdsConnection, objValue As Object)
        Dim abValue As Byte() = If(objValue Is Nothing OrElse TypeOf objValue Is DBNull, Nothing, Encode(objValue))
        If IsFixed Then
            tcOut.Raw(If(abValue, New Byte(Size - 1) {}))
        ElseIf IsPlp Then
            tcOut.I64(If(abValue Is Nothing, -1L, abValue.Length))
            If abValue IsNot Nothing AndAlso abValue.Length > 0 Then tcOut.I32(abValue.Length) : tcOut.Raw(abValue)
            If abValue IsNot Nothing Then tcOut.I32(0)
        ElseIf IsShortLength Then
            tcOut.U16(If(abValue Is Nothing, &HFFFF, abValue.Length))
            If abValue IsNot Nothing Then tcOut.Raw(abValue)
        ElseIf IsText Then
            If abValue Is Nothing Then
                tcOut.B(0)
            Else
                tcOut.B(16) : tcOut.Raw(New Byte(23) {}) : tcOut.I32(abValue.Length) : tcOut.Raw(abValue)
            End If
        Else
            tcOut.B(If(abValue Is Nothing, 0, abValue.Length))
            If abValue IsNot Nothing Then tcOut.Raw(abValue)
        End If
    End Sub

    ''' <summary>Reads a value in its framing; a text value in a row (blnRow) comes after a text pointer, in an RPC after its length only.</summary>
    Public Function ReadValue(brIn As BinaryReader, blnRow As Boolean) As Object
        Dim abValue As Byte() = Nothing
        If IsFixed Then
            abValue = brIn.ReadBytes(Size)
        ElseIf IsPlp Then
            If brIn.ReadUInt64() <> ULong.MaxValue Then
                Dim msValue As New MemoryStream
                Dim intChunk As Integer = brIn.ReadInt32()
                While intChunk > 0
                    msValue.Write(brIn.ReadBytes(intChunk), 0, intChunk)
                    intChunk = brIn.ReadInt32()
                End While
                abValue = msValue.ToArray()
            End If
        ElseIf IsShortLength Then
            Dim intLength As Integer = brIn.ReadUInt16()
            If intLength <> &HFFFF Then abValue = brIn.ReadBytes(intLength)
        ElseIf IsText AndAlso blnRow Then
            Dim intPointer As Integer = brIn.ReadByte()
            If intPointer > 0 Then brIn.ReadBytes(intPointer + 8) : abValue = brIn.ReadBytes(brIn.ReadInt32())
        ElseIf IsText Then
            Dim intLength As Integer = brIn.ReadInt32()
            If intLength >= 0 Then abValue = brIn.ReadBytes(intLength)
        Else
            Dim intLength As Integer = brIn.ReadByte()
            If intLength > 0 Then abValue = brIn.ReadBytes(intLength)
        End If
        Return If(abValue Is Nothing, DBNull.Value, Decode(abValue))
    End Function

    Private Function Encode(objValue As Object) As Byte()
        Select Case BaseToken
            Case &H26
                Select Case Size
                    Case 1 : Return New Byte() {CByte(objValue)}
                    Case 2 : Return BitConverter.GetBytes(CShort(objValue))
                    Case 4 : Return BitConverter.GetBytes(CInt(objValue))
                    Case Else : Return BitConverter.GetBytes(CLng(objValue))
                End Select
            Case &H68 : Return New Byte() {If(CBool(objValue), 1, 0)}
            Case &H6A, &H6C
                Dim aintBits As Integer() = Decimal.GetBits(CDec(objValue))
                Dim abRaw(12) As Byte
                For intPart As Integer = 0 To 2
                    BitConverter.GetBytes(aintBits(intPart)).CopyTo(abRaw, intPart * 4)
                Next
                Dim biValue As New BigInteger(abRaw)
                Dim intScale As Integer = (aintBits(3) >> 16) And &HFF
                biValue = If(intScale <= Scale, biValue * BigInteger.Pow(10, Scale - intScale), biValue / BigInteger.Pow(10, intScale - Scale))
                Dim abValue(16) As Byte, abMagnitude As Byte() = biValue.ToByteArray()
                abValue(0) = If(aintBits(3) < 0, 0, 1)
                Array.Copy(abMagnitude, 0, abValue, 1, Math.Min(abMagnitude.Length, 16))
                Return abValue
            Case &H6E
                Dim abValue As Byte() = BitConverter.GetBytes(CLng(Decimal.Round(CDec(objValue) * 10000D)))
                Return abValue.Skip(4).Concat(abValue.Take(4)).ToArray()
            Case &H6D : Return If(Size = 4, BitConverter.GetBytes(CSng(objValue)), BitConverter.GetBytes(CDbl(objValue)))
            Case &H6F
                Dim dtValue As DateTime = CDate(objValue)
                Dim intDays As Integer = CInt((dtValue.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim intTicks As Integer = CInt(Math.Round(dtValue.TimeOfDay.Ticks * 0.00003))
                If intTicks >= 25920000 Then intDays += 1 : intTicks -= 25920000
                Return BitConverter.GetBytes(intDays).Concat(BitConverter.GetBytes(intTicks)).ToArray()
            Case &H28 : Return DateBytes(CDate(objValue))
            Case &H29 : Return TimeBytes(If(TypeOf objValue Is DateTime, CDate(objValue).TimeOfDay, CType(objValue, TimeSpan)))
            Case &H2A : Return TimeBytes(CDate(objValue).TimeOfDay).Concat(DateBytes(CDate(objValue))).ToArray()
            Case &H2B
                Dim dtoValue As DateTimeOffset = CType(objValue, DateTimeOffset)
                Return TimeBytes(dtoValue.UtcDateTime.TimeOfDay).Concat(DateBytes(dtoValue.UtcDateTime)).Concat(BitConverter.GetBytes(CShort(dtoValue.Offset.TotalMinutes))).ToArray()
            Case &H24 : Return If(TypeOf objValue Is Guid, CType(objValue, Guid), New Guid(objValue.ToString())).ToByteArray()
            Case &HA7, &HAF, &H23 : Return TdsConnection.Ansi.GetBytes(CStr(objValue).PadRight(PadTo))
            Case &HE7, &HEF, &H63, &HF1 : Return Encoding.Unicode.GetBytes(CStr(objValue).PadRight(PadTo))
            Case Else
                Dim abValue As Byte() = If(TypeOf objValue Is Byte(), CType(objValue, Byte()), Encoding.UTF8.GetBytes(objValue.ToString()))
                If abValue.Length < PadTo Then ReDim Preserve abValue(PadTo - 1)
                Return abValue
        End Select
    End Function

    Private Function Decode(abValue As Byte()) As Object
        Select Case BaseToken
            Case &H26
                Select Case abValue.Length
                    Case 1 : Return CInt(abValue(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(abValue, 0))
                    Case 4 : Return BitConverter.ToInt32(abValue, 0)
                    Case Else : Return BitConverter.ToInt64(abValue, 0)
                End Select
            Case &H68 : Return abValue(0) <> 0
            Case &H6A, &H6C
                Dim abMagnitude(Math.Max(abValue.Length, 13) - 1) As Byte
                Array.Copy(abValue, 1, abMagnitude, 0, abValue.Length - 1)
                Dim abParts As Byte() = New BigInteger(abMagnitude).ToByteArray()
                ReDim Preserve abParts(11)
                Return New Decimal(BitConverter.ToInt32(abParts, 0), BitConverter.ToInt32(abParts, 4), BitConverter.ToInt32(abParts, 8), abValue(0) = 0, CByte(Scale))
            Case &H6E
                If abValue.Length = 4 Then Return BitConverter.ToInt32(abValue, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(abValue, 0)) << 32) Or BitConverter.ToUInt32(abValue, 4)) / 10000D
            Case &H6D : Return If(abValue.Length = 4, CDbl(BitConverter.ToSingle(abValue, 0)), BitConverter.ToDouble(abValue, 0))
            Case &H6F
                If abValue.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(abValue, 0)).AddMinutes(BitConverter.ToUInt16(abValue, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(abValue, 0)).AddTicks(CLng(Math.Round(BitConverter.ToInt32(abValue, 4) / 0.3)) * 10000L)
            Case &H28 : Return New DateTime(LittleEndian(abValue, 0, 3) * TimeSpan.TicksPerDay)
            Case &H29 : Return New TimeSpan(LittleEndian(abValue, 0, abValue.Length) * CLng(10 ^ (7 - Scale)))
            Case &H2A, &H2B
                ' datetimeoffset: the UTC time and date as datetime2, then the offset in minutes.
                Dim intDate As Integer = abValue.Length - If(BaseToken = &H2A, 3, 5)
                Dim dtValue As New DateTime(LittleEndian(abValue, intDate, 3) * TimeSpan.TicksPerDay + LittleEndian(abValue, 0, intDate) * CLng(10 ^ (7 - Scale)))
                If BaseToken = &H2A Then Return dtValue
                Return New DateTimeOffset(dtValue, TimeSpan.Zero).ToOffset(TimeSpan.FromMinutes(BitConverter.ToInt16(abValue, abValue.Length - 2)))
            Case &H24 : Return New Guid(abValue)
            Case &HA7, &HAF, &H23 : Return TdsConnection.Ansi.GetString(abValue)
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(abValue)
            Case &HF1 : Return Encoding.Unicode.GetString(abValue).TrimStart(ChrW(&HFEFF))
            Case Else : Return abValue
        End Select
    End Function

    Private Shared Function DateBytes(dtValue As DateTime) As Byte()
        Return BitConverter.GetBytes(CInt(dtValue.Date.Ticks \ TimeSpan.TicksPerDay)).Take(3).ToArray()
    End Function

    Private Function TimeBytes(tsValue As TimeSpan) As Byte()
        Return BitConverter.GetBytes(tsValue.Ticks \ CLng(10 ^ (7 - Scale))).Take(If(Scale < 3, 3, If(Scale < 5, 4, 5))).ToArray()
    End Function

    Private Shared Function LittleEndian(abValue As Byte(), intStart As Integer, intCount As Integer) As Long
        Dim lngValue As Long = 0
        For intByte As Integer = intStart + intCount - 1 To intStart Step -1
            lngValue = lngValue * 256 + abValue(intByte)
        Next
        Return lngValue
    End Function
End Class

''' <summary>One client connection: a reader thread queues the client's messages, this thread answers them in order.</summary>
Public Class TdsConnection
    ''' <summary>
    ''' The same collation bytes go out for every character column and in the login's ENVCHANGE, and
    ''' varchar data is always read and written in code page 1252. SQL Server sends each column's
    ''' own collation and uses that collation's code page.
    ''' </summary>
    Friend Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Friend Shared ReadOnly Ansi As Encoding = GetAnsi()
    Private Const DONE_MORE As Integer = 1, DONE_ERROR As Integer = 2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20
    Private Shared s_intLastSpid As Integer = 50

    Private Class Message
        Public Type As Byte, Status As Byte, Data As Byte()
    End Class

    Private ReadOnly m_tsServer As TdsServer
    Private ReadOnly m_tcClient As TcpClient
    Private ReadOnly m_nsStream As NetworkStream
    Private ReadOnly m_seSession As New Session
    Private ReadOnly m_bcMessages As New BlockingCollection(Of Message)
    Private ReadOnly m_msOut As New MemoryStream
    Private ReadOnly m_bwOut As New BinaryWriter(m_msOut)
    Private ReadOnly m_intSpid As Integer = Interlocked.Increment(s_intLastSpid)
    Private m_intPacketSize As Integer = 4096
    Private m_strLoginDatabase As String, m_strDatabase As String
    Private m_strBulkTable As String, m_lstBulkColumns As List(Of ResultColumn), m_blnKeepIdentity As Boolean

    Public Sub New(tsServer As TdsServer, tcClient As TcpClient, blnAdmin As Boolean)
        m_tsServer = tsServer
        m_tcClient = tcClient
        m_nsStream = tcClient.GetStream()
        m_seSession.IsAdmin = blnAdmin
    End Sub

    Private Shared Function GetAnsi() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(1252)
    End Function

#Region "Messages"
    Public Sub Run()
        Dim thrReader As New Thread(AddressOf ReadMessages) With {.IsBackground = True}
        thrReader.Start()
        Try
            For Each mMessage As Message In m_bcMessages.GetConsumingEnumerable()
                Dim brIn As New BinaryReader(New MemoryStream(mMessage.Data))
                Try
                    If (mMessage.Status And &H18) <> 0 Then ResetSession((mMessage.Status And 8) <> 0)
                    ' Packet types not listed here, such as an SSPI message, get no reply at all,
                    ' because Flush sends nothing when no output was written.
                    Select Case mMessage.Type
                        Case &H12 : Prelogin()
                        Case &H10 : If Not Login(mMessage.Data) Then Exit For
                        Case 1 : SkipHeaders(brIn) : Batch(Encoding.Unicode.GetString(brIn.ReadBytes(mMessage.Data.Length)))
                        Case 3 : SkipHeaders(brIn) : Rpc(brIn)
                        Case &HE : TransactionRequest(brIn, SkipHeaders(brIn))
                        Case 7 : BulkLoad(brIn)
                        Case 6 : m_seSession.Cancelled = False : WriteDone(&HFD, DONE_ATTN, 0)
                    End Select
                Catch ex As Exception When TypeOf ex IsNot IOException
                    If TypeOf ex IsNot EngineError Then Console.Error.WriteLine(ex)
                    m_msOut.SetLength(0)
                    WriteError(ex)
                    WriteDone(&HFD, DONE_ERROR, 0)
                End Try
                Flush()
            Next
        Catch ex As Exception
        Finally
            m_tcClient.Close()
            m_tsServer.Engine.EndSession(m_seSession)
        End Try
    End Sub

    ''' <summary>Joins each message's packets (up to the one with the end-of-message bit) and queues it; an attention cancels at once.</summary>
    Private Sub ReadMessages()
        Try
            Do
                Dim msData As New MemoryStream, abHeader(7) As Byte, mMessage As Message = Nothing
                Do
                    ReadExact(abHeader)
                    If mMessage Is Nothing Then mMessage = New Message With {.Type = abHeader(0), .Status = abHeader(1)}
                    Dim abBody(abHeader(2) * 256 + abHeader(3) - 9) As Byte
                    ReadExact(abBody)
                    msData.Write(abBody, 0, abBody.Length)
                Loop Until (abHeader(1) And 1) = 1
                mMessage.Data = msData.ToArray()
                If mMessage.Type = 6 Then m_seSession.Cancelled = True
                m_bcMessages.Add(mMessage)
            Loop
        Catch ex As Exception
        Finally
            m_bcMessages.CompleteAdding()
        End Try
    End Sub

    Private Sub ReadExact(abBuffer As Byte())
        Dim intRead As Integer = 0
        While intRead < abBuffer.Length
            Dim intCount As Integer = m_nsStream.Read(abBuffer, intRead, abBuffer.Length - intRead)
            If intCount = 0 Then Throw New EndOfStreamException()
            intRead += intCount
        End While
    End Sub

    ''' <summary>Sends what was written as tabular result packets of the negotiated size, the last one marked end of message.</summary>
    Private Sub Flush()
        Dim abData As Byte() = m_msOut.ToArray(), intPos As Integer = 0, intPacket As Integer = 1
        m_msOut.SetLength(0)
        If abData.Length = 0 Then Return
        Do
            Dim intCount As Integer = Math.Min(m_intPacketSize - 8, abData.Length - intPos)
            Dim blnLast As Boolean = intPos + intCount >= abData.Length
            m_nsStream.Write(New Byte() {4, If(blnLast, 1, 0), (intCount + 8) >> 8, (intCount + 8) And 255, m_intSpid >> 8, m_intSpid And 255, intPacket And 255, 0}, 0, 8)
            m_nsStream.Write(abData, intPos, intCount)
            intPos += intCount
            intPacket += 1
            If blnLast Then Exit Do
        Loop
    End Sub

    ''' <summary>Reads past ALL_HEADERS and returns the client's transaction descriptor, 0 when none.</summary>
    Private Shared Function SkipHeaders(brIn As BinaryReader) As Long
        Dim abHeaders As Byte() = brIn.ReadBytes(brIn.ReadInt32() - 4)
        Return If(abHeaders.Length >= 18 AndAlso BitConverter.ToUInt16(abHeaders, 4) = 2, BitConverter.ToInt64(abHeaders, 6), 0)
    End Function

    ''' <summary>A pooled connection taken again: back to the login's database, and its transaction rolled back unless told to keep it.</summary>
    Private Sub ResetSession(blnTransaction As Boolean)
        ' Only the transaction, the database and the cancel flag are reset. With status bit 0x10
        ' alone the transaction is kept. SQL Server's connection reset also drops temporary tables
        ' and restores SET options and other session state.
        If blnTransaction AndAlso m_seSession.TransactionId <> 0 Then m_tsServer.Engine.RollbackTransaction(m_seSession)
        m_seSession.Database = m_strLoginDatabase
        m_strDatabase = m_strLoginDatabase
        m_seSession.Cancelled = False
    End Sub
#End Region

#Region "Login"
    ''' <summary>
    ''' The reply is fixed and the client's PRELOGIN is never read, so encryption is always refused.
    ''' SQL Server reads the client's options and can negotiate TLS; a client that requires
    ''' encryption fails against this stub.
    ''' </summary>
    Private Sub Prelogin()
        ' VERSION 15.0.2000, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT = 0 (the instance matches), MARS off.
        Raw(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Function Login(abData As Byte()) As Boolean
        Dim fnText As Func(Of Integer, String) = Function(intPos) Encoding.Unicode.GetString(abData, BitConverter.ToUInt16(abData, intPos), BitConverter.ToUInt16(abData, intPos + 2) * 2)
        Dim strUser As String = fnText(40), strDatabase As String = fnText(68)
        Dim abPassword As Byte() = New ArraySegment(Of Byte)(abData, BitConverter.ToUInt16(abData, 44), BitConverter.ToUInt16(abData, 46) * 2).ToArray()
        For intByte As Integer = 0 To abPassword.Length - 1
            Dim bytValue As Integer = abPassword(intByte) Xor &HA5
            abPassword(intByte) = CByte(((bytValue << 4) Or (bytValue >> 4)) And &HFF)
        Next
        If strDatabase = "" Then strDatabase = "master"
        m_seSession.Login = strUser

        ' Only the one login given on the command line is accepted, matched by name and password.
        ' SQL Server also accepts its other logins and Windows authentication.
        Dim blnOk As Boolean = String.Equals(strUser, m_tsServer.Login, StringComparison.OrdinalIgnoreCase) AndAlso Encoding.Unicode.GetString(abPassword) = m_tsServer.Password
        If blnOk AndAlso RunBatch("USE [" & strDatabase.Replace("]", "]]") & "]", Nothing).Exists(Function(r) r.ErrorText IsNot Nothing) Then
            WriteMessage(&HAA, 4060, 1, 11, "Cannot open database """ & strDatabase & """ requested by the login. The login failed.", 1)
            blnOk = False
        End If
        If Not blnOk Then
            WriteMessage(&HAA, 18456, 1, 14, "Login failed for user '" & strUser & "'.", 1)
            WriteDone(&HFD, DONE_ERROR, 0)
            Flush()
            Return False
        End If

        m_strLoginDatabase = m_seSession.Database
        m_strDatabase = m_strLoginDatabase
        WriteEnvChange(1, m_seSession.Database, "master")
        WriteMessage(&HAB, 5701, 2, 0, "Changed database context to '" & m_seSession.Database & "'.", 1)
        B(&HE3) : U16(8) : B(7) : B(5) : Raw(Collation) : B(0)
        WriteEnvChange(2, "us_english", "")
        WriteMessage(&HAB, 5703, 1, 0, "Changed language setting to us_english.", 1)
        Const PROGRAM As String = "Microsoft SQL Server"
        ' The acknowledged TDS and server versions are fixed and do not depend on the TDS version
        ' in the client's LOGIN7. SQL Server acknowledges the version it will speak with that
        ' client.
        B(&HAD) : U16(10 + PROGRAM.Length * 2) : B(1) : Raw(New Byte() {&H74, 0, 0, 4}) : BVarChar(PROGRAM) : Raw(New Byte() {15, 0, 7, &HD0})
        Dim intPacketSize As Integer = BitConverter.ToInt32(abData, 8)
        intPacketSize = If(intPacketSize = 0, 4096, Math.Min(Math.Max(intPacketSize, 512), 32767))
        WriteEnvChange(4, CStr(intPacketSize), "4096")
        WriteDone(&HFD, 0, 0)
        Flush()
        m_intPacketSize = intPacketSize
        Return True
    End Function
#End Region

#Region "Requests"
    Private Function RunBatch(strSql As String, lstParameters As List(Of QueryParameter)) As List(Of StatementResult)
        Try
            Return m_tsServer.Engine.Execute(m_seSession, strSql, lstParameters)
        Catch ex As Exception
            Return New List(Of StatementResult) From {New StatementResult With {.ErrorNumber = 50000, .ErrorText = ex.Message}}
        End Try
    End Function

    Private Sub Batch(strSql As String)
        If Regex.IsMatch(strSql, "^\s*insert\s+bulk\s", RegexOptions.IgnoreCase) Then
            BulkStart(strSql)
        Else
            WriteResults(RunBatch(strSql, Nothing), False)
        End If
    End Sub

    ''' <summary>An RPC: sp_executesql with its statement, its parameter list and then the named parameters.</summary>
    Private Sub Rpc(brIn As BinaryReader)
        While brIn.BaseStream.Position < brIn.BaseStream.Length
            Dim intNameLength As Integer = brIn.ReadUInt16(), intProcId As Integer = 0, strProc As String = Nothing
            If intNameLength = &HFFFF Then intProcId = brIn.ReadUInt16() Else strProc = Encoding.Unicode.GetString(brIn.ReadBytes(intNameLength * 2))
            ' The option flags, such as WITH RECOMPILE and no-metadata, are read and ignored; SQL
            ' Server honours them.
            brIn.ReadUInt16()
            Dim lstParameters As New List(Of QueryParameter)
            While brIn.BaseStream.Position < brIn.BaseStream.Length
                If brIn.ReadByte() >= &H80 Then Exit While
                brIn.BaseStream.Position -= 1
                Dim strName As String = BVarChar(brIn)
                ' The status byte that marks an output parameter is skipped, so no output values
                ' come back. SQL Server sends a RETURNVALUE token for each output parameter.
                brIn.ReadByte()
                lstParameters.Add(New QueryParameter With {.Name = strName, .Value = TdsType.Read(brIn, False).ReadValue(brIn, False)})
            End While
            ' Only sp_executesql, by name or by procedure id 10, is run. Any other procedure,
            ' sp_prepare and sp_execute included, gets error 2812 here, while SQL Server runs
            ' them.
            If intProcId = 10 OrElse (strProc IsNot Nothing AndAlso strProc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase)) Then
                WriteResults(RunBatch(CStr(lstParameters(0).Value), lstParameters.Skip(2).ToList()), True)
            Else
                WriteResults(New List(Of StatementResult) From {New StatementResult With {.ErrorNumber = 2812, .ErrorText = "Could not find stored procedure '" & If(strProc, CStr(intProcId)) & "'."}}, True)
            End If
        End While
    End Sub

    Private Sub TransactionRequest(brIn As BinaryReader, lngDescriptor As Long)
        Dim lngOld As Long = If(m_seSession.TransactionId <> 0, m_seSession.TransactionId, lngDescriptor)
        ' Only the three requests below are handled, and the isolation level, transaction name and
        ' begin-new fields that follow the request type are left unread. SQL Server also serves
        ' save, promote and distributed-transaction requests and honours those fields.
        Select Case brIn.ReadUInt16()
            Case 5
                m_tsServer.Engine.BeginTransaction(m_seSession)
                WriteTransaction(8, m_seSession.TransactionId, 0)
            Case 7
                m_tsServer.Engine.CommitTransaction(m_seSession)
                WriteTransaction(9, 0, lngOld)
            Case 8
                m_tsServer.Engine.RollbackTransaction(m_seSession)
                WriteTransaction(10, 0, lngOld)
            Case Else
                Throw New NotSupportedException("The transaction manager request is not supported.")
        End Select
        WriteDone(&HFD, 0, 0)
    End Sub

    ''' <summary>insert bulk [table] (columns) with (options): remembers the table for the bulk load that follows.</summary>
    Private Sub BulkStart(strSql As String)
        Dim intPos As Integer = Regex.Match(strSql, "bulk\s+", RegexOptions.IgnoreCase).Index + 4, blnQuoted As Boolean = False
        Dim intStart As Integer = intPos
        While intPos < strSql.Length AndAlso (blnQuoted OrElse strSql(intPos) <> "("c)
            If strSql(intPos) = "["c OrElse strSql(intPos) = "]"c Then blnQuoted = Not blnQuoted
            intPos += 1
        End While
        Dim strTable As String = strSql.Substring(intStart, intPos - intStart).Trim()
        m_lstBulkColumns = m_tsServer.Engine.GetBulkColumns(m_seSession, strTable)
        m_strBulkTable = strTable
        ' Of the WITH options only KEEP_IDENTITY is read, and the column list is skipped. SQL
        ' Server also honours CHECK_CONSTRAINTS, FIRE_TRIGGERS, TABLOCK and the other options.
        m_blnKeepIdentity = Regex.IsMatch(strSql, "\)\s*with\s*\([^()]*KEEP_IDENTITY[^()]*\)\s*$", RegexOptions.IgnoreCase)
        WriteDone(&HFD, 0, 0)
    End Sub

    ''' <summary>The rows of a bulk load: the client's COLMETADATA, ROW tokens and DONE. SqlClient asks to keep identity values by sending the identity column.</summary>
    Private Sub BulkLoad(brIn As BinaryReader)
        Dim lstTypes As New List(Of TdsType), lstColumns As New List(Of ResultColumn), lstRows As New List(Of Object())
        Dim strTable As String = m_strBulkTable
        m_strBulkTable = Nothing
        If strTable Is Nothing Then Throw New InvalidOperationException("A bulk load must follow insert bulk.")
        Do While brIn.BaseStream.Position < brIn.BaseStream.Length
            Select Case brIn.ReadByte()
                Case &H81
                    For intColumn As Integer = 1 To brIn.ReadUInt16()
                        brIn.ReadInt32()
                        If (brIn.ReadUInt16() And &H10) <> 0 Then m_blnKeepIdentity = True
                        lstTypes.Add(TdsType.Read(brIn, True))
                        Dim strName As String = BVarChar(brIn)
                        lstColumns.Add(If(m_lstBulkColumns.Find(Function(c) String.Equals(c.Name, strName, StringComparison.OrdinalIgnoreCase)), New ResultColumn With {.Name = strName}))
                    Next
                Case &HD1
                    lstRows.Add(lstTypes.Select(Function(t) t.ReadValue(brIn, True)).ToArray())
                Case Else
                    Exit Do
            End Select
        Loop
        m_tsServer.Engine.BulkInsert(m_seSession, strTable, lstColumns, lstRows, m_blnKeepIdentity)
        WriteDone(&HFD, DONE_COUNT, lstRows.Count)
    End Sub
#End Region

#Region "Tokens"
    ''' <summary>Each statement's result set, count, message, error and database change, then DONE (a batch) or RETURNSTATUS and DONEPROC (an RPC).</summary>
    Private Sub WriteResults(lstResults As List(Of StatementResult), blnProc As Boolean)
        Dim intStatus As Integer = 0, bytDone As Byte = If(blnProc, &HFF, &HFD)
        For Each srResult As StatementResult In lstResults
            If srResult.NewDatabase IsNot Nothing Then
                WriteEnvChange(1, srResult.NewDatabase, m_strDatabase)
                m_strDatabase = srResult.NewDatabase
                WriteMessage(&HAB, 5701, 1, 0, "Changed database context to '" & srResult.NewDatabase & "'.", srResult.LineNumber)
            End If
            If srResult.Info IsNot Nothing Then
                Dim intNumber As Integer = If(srResult.ErrorText Is Nothing, srResult.ErrorNumber, 0)
                WriteMessage(&HAB, intNumber, 1, If(intNumber = 0, 0, 10), srResult.Info, srResult.LineNumber)
            End If
            If srResult.ErrorText IsNot Nothing Then
                WriteMessage(&HAA, srResult.ErrorNumber, 1, 16, srResult.ErrorText, srResult.LineNumber)
                intStatus = DONE_ERROR
            End If
            If srResult.Columns IsNot Nothing Then
                Dim lstTypes As List(Of TdsType) = srResult.Columns.Select(AddressOf TdsType.FromColumn).ToList()
                B(&H81) : U16(srResult.Columns.Count)
                For intColumn As Integer = 0 To srResult.Columns.Count - 1
                    I32(0)
                    U16(If(srResult.Columns(intColumn).Nullable, 1, 0) Or If(srResult.Columns(intColumn).IsIdentity, &H10, 0) Or 4)
                    lstTypes(intColumn).Write(Me)
                    BVarChar(srResult.Columns(intColumn).Name)
                Next
                Dim lstRows As List(Of Object()) = If(srResult.Rows, New List(Of Object()))
                For Each aobjRow As Object() In lstRows
                    B(&HD1)
                    For intColumn As Integer = 0 To lstTypes.Count - 1
                        lstTypes(intColumn).WriteValue(Me, aobjRow(intColumn))
                    Next
                Next
                WriteDone(bytDone, DONE_MORE Or DONE_COUNT, lstRows.Count, &HC1)
            ElseIf srResult.RowCount >= 0 Then
                WriteDone(bytDone, DONE_MORE Or DONE_COUNT, srResult.RowCount)
            End If
        Next
        If blnProc Then B(&H79) : I32(If(intStatus = 0, 0, -6))
        WriteDone(If(blnProc, &HFE, &HFD), intStatus, 0)
    End Sub

    Private Sub WriteDone(bytToken As Byte, intStatus As Integer, lngCount As Long, Optional intCommand As Integer = 0)
        B(bytToken) : U16(intStatus) : U16(intCommand) : I64(lngCount)
    End Sub

    ''' <summary>An ERROR (&amp;HAA) or INFO (&amp;HAB) token.</summary>
    Private Sub WriteMessage(bytToken As Byte, intNumber As Integer, intState As Integer, intClass As Integer, strText As String, intLine As Integer)
        B(bytToken) : U16(14 + strText.Length * 2 + m_tsServer.ServerName.Length * 2)
        I32(intNumber) : B(intState) : B(intClass)
        U16(strText.Length) : Raw(Encoding.Unicode.GetBytes(strText))
        BVarChar(m_tsServer.ServerName) : BVarChar("") : I32(intLine)
    End Sub

    Private Sub WriteError(ex As Exception)
        Dim eeError As EngineError = TryCast(ex, EngineError)
        WriteMessage(&HAA, If(eeError Is Nothing, 50000, eeError.Number), 1, 16, ex.Message, If(eeError Is Nothing, 1, Math.Max(eeError.Line, 1)))
    End Sub

    Private Sub WriteEnvChange(intType As Integer, strNew As String, strOld As String)
        B(&HE3) : U16(3 + (strNew.Length + strOld.Length) * 2) : B(intType) : BVarChar(strNew) : BVarChar(strOld)
    End Sub

    ''' <summary>ENVCHANGE begin (8), commit (9) or rollback (10) transaction with the 8-byte descriptor.</summary>
    Private Sub WriteTransaction(intType As Integer, lngNew As Long, lngOld As Long)
        B(&HE3) : U16(3 + If(lngNew <> 0, 8, 0) + If(lngOld <> 0, 8, 0)) : B(intType)
        For Each lngValue As Long In {lngNew, lngOld}
            B(If(lngValue <> 0, 8, 0))
            If lngValue <> 0 Then I64(lngValue)
        Next
    End Sub

    Friend Sub B(intValue As Integer)
        m_bwOut.Write(CByte(intValue And 255))
    End Sub

    Friend Sub U16(intValue As Integer)
        m_bwOut.Write(CUShort(intValue And &HFFFF))
    End Sub

    Friend Sub I32(intValue As Integer)
        m_bwOut.Write(intValue)
    End Sub

    Friend Sub I64(lngValue As Long)
        m_bwOut.Write(lngValue)
    End Sub

    Friend Sub Raw(abValue As Byte())
        m_bwOut.Write(abValue)
    End Sub

    Private Sub BVarChar(strValue As String)
        B(strValue.Length) : Raw(Encoding.Unicode.GetBytes(strValue))
    End Sub

    Private Shared Function BVarChar(brIn As BinaryReader) As String
        Return Encoding.Unicode.GetString(brIn.ReadBytes(brIn.ReadByte() * 2))
    End Function
#End Region
End Class
