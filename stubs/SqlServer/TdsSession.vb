' Stand-in for Microsoft SQL Server: one client connection. It reads TDS messages, answers PRELOGIN and
' LOGIN7, and runs each RPC request as the MariaDB stored procedure of the same name.
Public Class TdsSession
    Private Const PreLoginPacket As Byte = &H12
    Private Const Login7Packet As Byte = &H10
    Private Const RpcPacket As Byte = &H3
    Private Const AttentionPacket As Byte = &H6

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _mariaDb As MySqlConnection

    Public Sub New(client As TcpClient, mariaDbConnectionString As String)
        _client = client
        _stream = client.GetStream()
        _mariaDb = New MySqlConnection(mariaDbConnectionString)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim packetType As Byte
                Dim message = ReadMessage(packetType)
                If message Is Nothing Then Exit Do

                Dim response As New TdsResponse()
                Select Case packetType
                    Case PreLoginPacket
                        response.WritePreLogin()
                    Case Login7Packet
                        If _mariaDb.State <> ConnectionState.Open Then _mariaDb.Open()
                        response.WriteLoginAccepted(_mariaDb.Database)
                    Case RpcPacket
                        Try
                            response = RunProcedure(message)
                        Catch ex As Exception
                            response.WriteError(ex.Message)
                            response.WriteDone(&HFE, TdsResponse.DoneError, 0, 0)
                        End Try
                    Case AttentionPacket
                        response.WriteDone(&HFD, TdsResponse.DoneAttention, 0, 0)
                    Case Else
                        response.WriteError("The SQL Server stand-in serves stored-procedure calls only.")
                        response.WriteDone(&HFD, TdsResponse.DoneError, 0, 0)
                End Select
                response.Send(_stream)
            Loop
        Catch ex As Exception
            ' The client went away, or MariaDB could not be reached: this connection ends, the stand-in goes on.
            If Not TypeOf ex Is IOException Then Console.WriteLine(ex.Message)
        Finally
            _mariaDb.Dispose()
            _client.Dispose()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message up to the one marked end-of-message; Nothing when the client has closed.</summary>
    Private Function ReadMessage(ByRef packetType As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte

        Do
            If Not ReadExactly(header) Then Return Nothing
            packetType = header(0)
            Dim payload(((CInt(header(2)) << 8) Or header(3)) - 9) As Byte
            If Not ReadExactly(payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim count = _stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    ''' <summary>Runs the one procedure an RPC request names, with its parameters by name, and writes back its results.</summary>
    Private Function RunProcedure(message As Byte()) As TdsResponse
        Dim request As New TdsReader(message)
        request.Position = CInt(request.ReadUInt32()) ' past ALL_HEADERS

        Dim nameLength = request.ReadUInt16()
        If nameLength = &HFFFF Then Throw New NotSupportedException("The SQL Server stand-in calls procedures by name only.")
        Dim procedureName = request.ReadUnicode(nameLength).Split("."c).Last().Trim("["c, "]"c)
        request.ReadUInt16() ' option flags

        Using command As New MySqlCommand(procedureName, _mariaDb)
            command.CommandType = CommandType.StoredProcedure

            While request.Position < message.Length AndAlso message(request.Position) <> &H80 AndAlso message(request.Position) <> &HFF
                Dim parameterName = request.ReadUnicode(request.ReadByte()).TrimStart("@"c)
                Dim status = request.ReadByte()
                Dim value = request.ReadTypedValue()
                If (status And 2) = 2 OrElse value Is Nothing Then value = DBNull.Value
                command.Parameters.AddWithValue(parameterName, value)
            End While

            Dim response As New TdsResponse()
            Using reader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then response.WriteResultSet(reader)
                Loop While reader.NextResult()
                ' The rows the procedure changed, which SqlClient's ExecuteNonQuery returns.
                response.WriteDone(&HFF, TdsResponse.DoneMore Or TdsResponse.DoneCount, TdsResponse.UpdateCommand, Math.Max(reader.RecordsAffected, 0))
            End Using
            response.WriteDone(&HFE, 0, 0, 0)
            Return response
        End Using
    End Function

End Class
