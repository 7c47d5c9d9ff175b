' Stand-in for Microsoft SQL Server: builds the tokens of one TDS response and sends them as packets.
Public Class TdsResponse
    Public Const DoneMore As Integer = &H1
    Public Const DoneError As Integer = &H2
    Public Const DoneCount As Integer = &H10
    Public Const DoneAttention As Integer = &H20
    Public Const SelectCommand As Integer = &HC1
    Public Const UpdateCommand As Integer = &HC5

    Private Const PacketSize As Integer = 4096
    Private Const ServerName = "SQL Server stand-in"
    ' Latin1_General_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly _buffer As New MemoryStream()
    Private ReadOnly _writer As New BinaryWriter(_buffer, Encoding.Unicode)

    ''' <summary>The PRELOGIN answer: a server version, and that encryption is not supported.</summary>
    Public Sub WritePreLogin()
        ' Options VERSION, ENCRYPTION, INSTOPT, THREADID and MARS: token, offset and length (big-endian), then 0xFF.
        Dim options = {New Byte() {0, 13, 0, 15, &HA1, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3}, New Byte() {4, 0}}
        Dim offset = options.Length * 5 + 1
        For Each [option] In options
            _writer.Write([option](0))
            _writer.Write(New Byte() {CByte(offset >> 8), CByte(offset And &HFF), 0, CByte([option].Length - 1)})
            offset += [option].Length - 1
        Next
        _writer.Write(CByte(&HFF))
        For Each [option] In options
            _writer.Write([option], 1, [option].Length - 1)
        Next
    End Sub

    ''' <summary>The LOGIN7 answer: the database, collation and packet size, LOGINACK for TDS 7.4, and DONE.</summary>
    Public Sub WriteLoginAccepted(database As String)
        WriteEnvironmentChange(1, database)
        _writer.Write(CByte(&HE3))
        _writer.Write(CUShort(3 + Collation.Length))
        _writer.Write(New Byte() {7, CByte(Collation.Length)})
        _writer.Write(Collation)
        _writer.Write(CByte(0))
        WriteEnvironmentChange(4, PacketSize.ToString())

        _writer.Write(CByte(&HAD))
        _writer.Write(CUShort(1 + 4 + 1 + ServerName.Length * 2 + 4))
        _writer.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteByteLengthString(ServerName)
        _writer.Write(New Byte() {13, 0, 15, &HA1})

        WriteDone(&HFD, 0, 0, 0)
    End Sub

    Private Sub WriteEnvironmentChange(changeType As Byte, value As String)
        _writer.Write(CByte(&HE3))
        _writer.Write(CUShort(3 + value.Length * 4))
        _writer.Write(changeType)
        WriteByteLengthString(value)
        WriteByteLengthString(value)
    End Sub

    ''' <summary>An ERROR token of severity 16, which SqlClient raises as a SqlException.</summary>
    Public Sub WriteError(message As String)
        _writer.Write(CByte(&HAA))
        _writer.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + ServerName.Length * 2 + 1 + 4))
        _writer.Write(50000)
        _writer.Write(New Byte() {1, 16})
        _writer.Write(CUShort(message.Length))
        _writer.Write(Encoding.Unicode.GetBytes(message))
        WriteByteLengthString(ServerName)
        WriteByteLengthString(String.Empty)
        _writer.Write(1)
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
    Public Sub WriteDone(token As Byte, status As Integer, currentCommand As Integer, rowCount As Long)
        _writer.Write(token)
        _writer.Write(CUShort(status))
        _writer.Write(CUShort(currentCommand))
        _writer.Write(rowCount)
    End Sub

    ''' <summary>One result set: COLMETADATA typed from the MariaDB columns, a ROW per row, and DONEINPROC.</summary>
    Public Sub WriteResultSet(reader As MySqlDataReader)
        Dim columns = reader.GetColumnSchema()
        Dim types(reader.FieldCount - 1) As Type
        Dim scales(reader.FieldCount - 1) As Integer

        _writer.Write(CByte(&H81))
        _writer.Write(CUShort(reader.FieldCount))
        For column = 0 To reader.FieldCount - 1
            types(column) = reader.GetFieldType(column)
            scales(column) = If(columns(column).NumericScale, 0)
            _writer.Write(0) ' user type
            ' SQL Server sets this flag per column from its definition; here every column is
            ' declared nullable, and the other flag bits stay zero.
            _writer.Write(CUShort(1)) ' nullable
            WriteTypeInfo(types(column), scales(column))
            WriteByteLengthString(reader.GetName(column))
        Next

        Dim rowCount = 0
        While reader.Read()
            _writer.Write(CByte(&HD1))
            For column = 0 To reader.FieldCount - 1
                WriteValue(types(column), scales(column), reader.GetValue(column))
            Next
            rowCount += 1
        End While

        WriteDone(&HFF, DoneMore Or DoneCount, SelectCommand, rowCount)
    End Sub

    Private Shared Function IsInteger(fieldType As Type) As Boolean
        Return {GetType(SByte), GetType(Byte), GetType(Short), GetType(UShort), GetType(Integer)}.Contains(fieldType)
    End Function

    Private Shared Function IsBigInteger(fieldType As Type) As Boolean
        Return {GetType(UInteger), GetType(Long), GetType(ULong)}.Contains(fieldType)
    End Function

    Private Sub WriteTypeInfo(fieldType As Type, scale As Integer)
        If IsInteger(fieldType) Then
            ' Columns narrower than int go out as 4-byte int here, not as the tinyint or smallint
            ' that SQL Server would send.
            _writer.Write(New Byte() {&H26, 4})
        ElseIf IsBigInteger(fieldType) Then
            _writer.Write(New Byte() {&H26, 8})
        ElseIf fieldType Is GetType(Boolean) Then
            _writer.Write(New Byte() {&H68, 1})
        ElseIf fieldType Is GetType(Decimal) Then
            _writer.Write(New Byte() {&H6A, 17, 38, CByte(scale)})
        ElseIf fieldType Is GetType(Date) Then
            _writer.Write(New Byte() {&H6F, 8})
        ElseIf fieldType Is GetType(Guid) Then
            _writer.Write(New Byte() {&H24, 16})
        Else ' nvarchar(max)
            ' Any other column type, such as a floating-point or binary one, goes out as
            ' nvarchar(max) text here, where SQL Server would send its own TDS type.
            _writer.Write(New Byte() {&HE7, &HFF, &HFF})
            _writer.Write(Collation)
        End If
    End Sub

    Private Sub WriteValue(fieldType As Type, scale As Integer, value As Object)
        Dim isNull = value Is DBNull.Value

        If IsInteger(fieldType) Then
            _writer.Write(CByte(If(isNull, 0, 4)))
            If Not isNull Then _writer.Write(Convert.ToInt32(value))
        ElseIf IsBigInteger(fieldType) Then
            _writer.Write(CByte(If(isNull, 0, 8)))
            If Not isNull Then _writer.Write(Convert.ToInt64(value))
        ElseIf fieldType Is GetType(Boolean) Then
            _writer.Write(CByte(If(isNull, 0, 1)))
            If Not isNull Then _writer.Write(CByte(If(CBool(value), 1, 0)))
        ElseIf fieldType Is GetType(Decimal) Then
            _writer.Write(CByte(If(isNull, 0, 17)))
            If Not isNull Then
                Dim scaled = Math.Round(CDec(value), scale)
                For digit = 1 To scale
                    scaled *= 10D
                Next
                Dim magnitude = BigInteger.Abs(New BigInteger(scaled)).ToByteArray()
                _writer.Write(CByte(If(scaled < 0, 0, 1)))
                _writer.Write(magnitude, 0, Math.Min(magnitude.Length, 16))
                _writer.Write(New Byte(15 - Math.Min(magnitude.Length, 16)) {})
            End If
        ElseIf fieldType Is GetType(Date) Then
            _writer.Write(CByte(If(isNull, 0, 8)))
            If Not isNull Then
                Dim moment = CDate(value)
                Dim days = (moment.Date - New Date(1900, 1, 1)).Days
                Dim ticks = CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000UI Then days += 1 : ticks = 0
                _writer.Write(days)
                _writer.Write(ticks)
            End If
        ElseIf fieldType Is GetType(Guid) Then
            _writer.Write(CByte(If(isNull, 0, 16)))
            If Not isNull Then _writer.Write(CType(value, Guid).ToByteArray())
        ElseIf isNull Then
            _writer.Write(ULong.MaxValue)
        Else
            Dim text = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            _writer.Write(CULng(text.Length))
            If text.Length > 0 Then
                _writer.Write(text.Length)
                _writer.Write(text)
            End If
            _writer.Write(0)
        End If
    End Sub

    Private Sub WriteByteLengthString(value As String)
        _writer.Write(CByte(value.Length))
        _writer.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>Sends the response as tabular-result packets of at most the agreed packet size.</summary>
    Public Sub Send(stream As Stream)
        Dim data = _buffer.ToArray()
        Dim offset = 0
        Dim packetId = 1
        Do
            Dim length = Math.Min(data.Length - offset, PacketSize - 8)
            Dim isLast = offset + length = data.Length
            Dim packet(length + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(isLast, 1, 0))
            packet(2) = CByte((length + 8) >> 8)
            packet(3) = CByte((length + 8) And &HFF)
            ' Bytes 4 and 5, the session id that SQL Server fills in, stay zero here.
            packet(6) = CByte(packetId And &HFF)
            Array.Copy(data, offset, packet, 8, length)
            stream.Write(packet, 0, packet.Length)
            offset += length
            packetId += 1
            If isLast Then Exit Do
        Loop
    End Sub

End Class
