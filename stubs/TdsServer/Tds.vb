' Part of the SQL Server STAND-IN (see Server.vb): the TDS byte layouts it reads and writes.

''' <summary>
''' Builds one TDS message: little-endian numbers, UTF-16 text, tokens with a length before them.
''' </summary>
Friend Class TdsWriter
    Private ReadOnly _buffer As New IO.MemoryStream

    Public Sub [Byte](ByVal value As Integer)
        _buffer.WriteByte(CByte(value And &HFF))
    End Sub
    Public Sub Bytes(ByVal value As Byte())
        _buffer.Write(value, 0, value.Length)
    End Sub
    Public Sub [UShort](ByVal value As Integer)
        Bytes(BitConverter.GetBytes(CUShort(value And &HFFFF)))
    End Sub
    Public Sub Int(ByVal value As Integer)
        Bytes(BitConverter.GetBytes(value))
    End Sub
    Public Sub [Long](ByVal value As Long)
        Bytes(BitConverter.GetBytes(value))
    End Sub
    ''' <summary>
    ''' B_VARCHAR: a length in characters in one byte, then UTF-16.
    ''' </summary>
    Public Sub BVarChar(ByVal value As String)
        [Byte](value.Length)
        Bytes(Encoding.Unicode.GetBytes(value))
    End Sub
    ''' <summary>
    ''' US_VARCHAR: a length in characters in two bytes, then UTF-16.
    ''' </summary>
    Public Sub UsVarChar(ByVal value As String)
        [UShort](value.Length)
        Bytes(Encoding.Unicode.GetBytes(value))
    End Sub
    ''' <summary>
    ''' A token whose body is preceded by its length in two bytes.
    ''' </summary>
    Public Sub Token(ByVal type As Integer, ByVal body As TdsWriter)
        [Byte](type)
        [UShort](CInt(body._buffer.Length))
        Bytes(body.ToArray())
    End Sub
    ''' <summary>
    ''' ENVCHANGE: text values go as B_VARCHAR, byte values with their length in one byte.
    ''' </summary>
    Public Sub EnvChange(ByVal type As Integer, ByVal newValue As Object, ByVal oldValue As Object)
        Dim body As New TdsWriter
        body.Byte(type)
        For Each value As Object In {newValue, oldValue}
            If TypeOf value Is String Then
                body.BVarChar(CStr(value))
            Else
                body.Byte(CType(value, Byte()).Length)
                body.Bytes(CType(value, Byte()))
            End If
        Next
        Token(&HE3, body)
    End Sub
    ''' <summary>
    ''' DONE (&amp;HFD), DONEPROC (&amp;HFE) or DONEINPROC (&amp;HFF); status 1 more follows, 2 error,
    ''' &amp;H10 the count is valid.
    ''' </summary>
    Public Sub Done(ByVal token As Integer, ByVal status As Integer, ByVal count As Long)
        [Byte](token)
        [UShort](status)
        [UShort](0)
        [Long](count)
    End Sub
    Public Sub [Error](ByVal message As String)
        Dim body As New TdsWriter
        body.Int(50000)
        body.Byte(1)
        body.Byte(16)
        body.UsVarChar(message)
        body.BVarChar("TdsServer")
        body.BVarChar("")
        body.Int(1)
        Token(&HAA, body)
    End Sub
    Public Function ToArray() As Byte()
        Return _buffer.ToArray()
    End Function
End Class

''' <summary>
''' Reads a client message from its start.
''' </summary>
Friend Class TdsReader
    Private ReadOnly _data As Byte()
    Public Position As Integer

    Public Sub New(ByVal data As Byte())
        _data = data
    End Sub
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= _data.Length
        End Get
    End Property
    Public Function [Byte]() As Integer
        Position += 1
        Return _data(Position - 1)
    End Function
    Public Function Bytes(ByVal count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Array.Copy(_data, Position, b, 0, count)
        Position += count
        Return b
    End Function
    Public Function [UShort]() As Integer
        Position += 2
        Return BitConverter.ToUInt16(_data, Position - 2)
    End Function
    Public Function Int() As Integer
        Position += 4
        Return BitConverter.ToInt32(_data, Position - 4)
    End Function
    Public Function [Long]() As Long
        Position += 8
        Return BitConverter.ToInt64(_data, Position - 8)
    End Function
    Public Function Unicode(ByVal characters As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(characters * 2))
    End Function
    Public Function Rest() As String
        Return Unicode((_data.Length - Position) \ 2)
    End Function
    ''' <summary>
    ''' Steps over ALL_HEADERS, whose first four bytes give its whole length.
    ''' </summary>
    Public Sub SkipAllHeaders()
        Position += BitConverter.ToInt32(_data, Position)
    End Sub

    ''' <summary>
    ''' One RPC parameter's TYPE_INFO and value, as SqlClient sends them; DBNull for NULL.
    ''' </summary>
    Public Function Value() As Object
        Dim type As Integer = [Byte]()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                [Byte]()
                Dim length As Integer = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim b As Byte() = Bytes(length)
                Select Case type
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6F : Return #1/1/1900#.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3))
                    Case Else
                        Return If(length = 1, CLng(b(0)), If(length = 2, BitConverter.ToInt16(b, 0), If(length = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                [Byte]()
                [Byte]()
                Dim scale As Integer = [Byte]()
                Dim length As Integer = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = [Byte]() = 1
                Dim magnitude As Decimal = CDec(New BigInteger(Bytes(length - 1).Concat({CByte(0)}).ToArray())) / CDec(10 ^ scale)
                Return If(positive, magnitude, -magnitude)
            Case &HA7, &HE7, &HA5 ' VARCHAR, NVARCHAR, VARBINARY
                Dim maxLength As Integer = [UShort]()
                If type <> &HA5 Then Bytes(5)
                Dim b As Byte()
                If maxLength = &HFFFF Then
                    b = Plp()
                Else
                    Dim length As Integer = [UShort]()
                    b = If(length = &HFFFF, Nothing, Bytes(length))
                End If
                Return Decode(type, b)
            Case &H23, &H63, &H22 ' TEXT, NTEXT, IMAGE
                Int()
                If type <> &H22 Then Bytes(5)
                Dim length As Integer = Int()
                Return Decode(type, If(length = -1, Nothing, Bytes(length)))
            Case Else
                Throw New NotSupportedException("TDS type &H" & Hex(type) & " is not handled by this stand-in")
        End Select
    End Function

    ''' <summary>
    ''' A partially length-prefixed value: its whole length, then chunks, each with its length,
    ''' ending with an empty one.
    ''' </summary>
    Private Function Plp() As Byte()
        If [Long]() = -1 Then Return Nothing
        Dim all As New IO.MemoryStream
        Do
            Dim chunk As Integer = Int()
            If chunk = 0 Then Return all.ToArray()
            all.Write(Bytes(chunk), 0, chunk)
        Loop
    End Function

    Private Shared Function Decode(ByVal type As Integer, ByVal b As Byte()) As Object
        If b Is Nothing Then Return DBNull.Value
        Select Case type
            Case &HE7, &H63 : Return Encoding.Unicode.GetString(b)
            Case &HA7, &H23 : Return Encoding.GetEncoding(1252).GetString(b)
            Case Else : Return b
        End Select
    End Function
End Class
