' Stand-in for Microsoft SQL Server: reads the little-endian values of a TDS request, and the typed
' parameter values SqlClient sends in an RPC request.
Public Class TdsReader
    Private ReadOnly _data As Byte()

    Public Property Position As Integer

    Public Sub New(data As Byte())
        _data = data
    End Sub

    Public Function ReadByte() As Byte
        Position += 1
        Return _data(Position - 1)
    End Function

    Public Function ReadBytes(count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Array.Copy(_data, Position, bytes, 0, count)
        Position += count
        Return bytes
    End Function

    Public Function ReadUInt16() As Integer
        Return BitConverter.ToUInt16(ReadBytes(2), 0)
    End Function

    Public Function ReadUInt32() As UInteger
        Return BitConverter.ToUInt32(ReadBytes(4), 0)
    End Function

    ''' <summary>A UTF-16 string of the given number of characters.</summary>
    Public Function ReadUnicode(characters As Integer) As String
        Return Encoding.Unicode.GetString(ReadBytes(characters * 2))
    End Function

    ''' <summary>A parameter's TYPE_INFO and value; Nothing for NULL.</summary>
    Public Function ReadTypedValue() As Object
        Dim typeId = ReadByte()

        Select Case typeId
            Case &H26 ' INTN
                ReadByte()
                Select Case ReadByte()
                    Case 0 : Return Nothing
                    Case 1 : Return CInt(ReadByte())
                    Case 2 : Return BitConverter.ToInt16(ReadBytes(2), 0)
                    Case 4 : Return BitConverter.ToInt32(ReadBytes(4), 0)
                    Case Else : Return BitConverter.ToInt64(ReadBytes(8), 0)
                End Select

            Case &H68 ' BITN
                ReadByte()
                If ReadByte() = 0 Then Return Nothing
                Return ReadByte() <> 0

            Case &H6A, &H6C ' DECIMALN, NUMERICN
                ReadByte()
                ReadByte() ' precision
                Dim scale = ReadByte()
                Dim length = ReadByte()
                If length = 0 Then Return Nothing
                Dim isPositive = ReadByte() = 1
                Dim magnitude = New BigInteger(ReadBytes(length - 1).Concat(New Byte() {0}).ToArray())
                ' A magnitude beyond the range of Decimal throws an OverflowException here, while
                ' SQL Server accepts decimal parameters with up to 38 digits of precision.
                Dim value = CType(magnitude, Decimal)
                For digit = 1 To scale
                    value /= 10D
                Next
                Return If(isPositive, value, -value)

            Case &H6F ' DATETIMN
                ReadByte()
                Select Case ReadByte()
                    Case 0 : Return Nothing
                    Case 4 : Return New Date(1900, 1, 1).AddDays(ReadUInt16()).AddMinutes(ReadUInt16())
                    Case Else
                        Dim days = BitConverter.ToInt32(ReadBytes(4), 0)
                        Return New Date(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ReadUInt32() / 0.3))
                End Select

            Case &H24 ' GUID
                ReadByte()
                If ReadByte() = 0 Then Return Nothing
                Return New Guid(ReadBytes(16))

            Case &HE7 ' NVARCHAR
                Dim maxLength = ReadUInt16()
                ReadBytes(5) ' collation
                If maxLength = &HFFFF Then Return ReadPartiallyLengthPrefixed()
                Dim length = ReadUInt16()
                If length = &HFFFF Then Return Nothing
                Return Encoding.Unicode.GetString(ReadBytes(length))

            Case Else
                ' Parameters of any other TDS type, such as FLTN, BIGVARBINARY or the DATE and
                ' TIME types, throw here, while SQL Server accepts them.
                Throw New NotSupportedException(String.Format("The SQL Server stand-in does not read parameters of TDS type 0x{0:X2}.", typeId))
        End Select
    End Function

    ''' <summary>An nvarchar(max) value, sent in chunks.</summary>
    Private Function ReadPartiallyLengthPrefixed() As String
        If BitConverter.ToUInt64(ReadBytes(8), 0) = ULong.MaxValue Then Return Nothing

        Dim text As New MemoryStream()
        Do
            Dim chunkLength = CInt(ReadUInt32())
            If chunkLength = 0 Then Return Encoding.Unicode.GetString(text.ToArray())
            text.Write(ReadBytes(chunkLength), 0, chunkLength)
        Loop
    End Function

End Class
