' STAND-IN, not SQL Server: no registry serves a SQL Server, so this small program listens on a
' loopback port, speaks the part of TDS 7.4 that Mono's SqlClient uses for Tiger's Mydata and
' OrmData, and runs every statement on SQLite through Mono.Data.Sqlite, one SQLite connection per
' client connection. It offers no encryption, answers any login, and reads "@@identity" as SQLite's
' last_insert_rowid(). Start: TdsServer.exe PORT DATABASE-FILE

''' <summary>
''' Listens on the loopback address and serves each client on its own background thread.
''' </summary>
Public Class Server
    Private ReadOnly _databaseFile As String
    Private _listener As TcpListener

    Public Sub New(ByVal databaseFile As String)
        _databaseFile = databaseFile
    End Sub

    ''' <summary>
    ''' Starts listening; port 0 takes a free one. Returns the port.
    ''' </summary>
    Public Function Start(ByVal port As Integer) As Integer
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Background(AddressOf Accept)
        Return CType(_listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Accept()
        Do
            Dim client As TcpClient = _listener.AcceptTcpClient()
            Background(AddressOf New Session(client, _databaseFile).Run)
        Loop
    End Sub

    Private Shared Sub Background(ByVal work As Threading.ThreadStart)
        Dim t As New Threading.Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Shared Sub Main(ByVal args As String())
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: TdsServer.exe PORT DATABASE-FILE")
            Environment.Exit(2)
        End If
        Dim port As Integer = New Server(args(1)).Start(CInt(args(0)))
        Console.WriteLine("TdsServer listening on 127.0.0.1," & port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class

''' <summary>
''' One client connection: its SQLite connection, its transaction and its SET options.
''' </summary>
Friend Class Session
    Private Const Done As Integer = &HFD, DoneProc As Integer = &HFE, DoneInProc As Integer = &HFF
    Private Shared ReadOnly SetOption As New Regex("\bSET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As IO.Stream
    Private ReadOnly _db As SqliteConnection
    Private _transaction As SqliteTransaction
    Private _transactionCount As Long
    Private _formatOnly As Boolean
    Private _browse As Boolean

    Public Sub New(ByVal client As TcpClient, ByVal databaseFile As String)
        _client = client
        _stream = client.GetStream()
        _db = New SqliteConnection("Data Source=" & databaseFile)
        _db.Open()
    End Sub

    Public Sub Run()
        Try
            Dim type, status As Integer
            Dim message As Byte() = Receive(type, status)
            Do While message IsNot Nothing
                If (status And &H18) <> 0 Then Reset((status And &H8) <> 0)
                Send(Reply(type, New TdsReader(message)))
                message = Receive(type, status)
            Loop
        Catch ex As IO.IOException
        Finally
            If _transaction IsNot Nothing Then _transaction.Rollback()
            _db.Close()
            _client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The answer to one message; whatever fails on the way goes back as an ERROR token.
    ''' </summary>
    Private Function Reply(ByVal type As Integer, ByVal r As TdsReader) As Byte()
        Try
            Select Case type
                Case &H12 : Return Prelogin()
                Case &H10 : Return Login()
                Case &H1 : Return Batch(r)
                Case &H3 : Return Rpc(r)
                Case &HE : Return TransactionRequest(r)
            End Select
            Dim w As New TdsWriter
            w.Done(Done, &H20, 0)
            Return w.ToArray()
        Catch ex As Exception
            Return Failure(ex.Message, type = &H3)
        End Try
    End Function

    ''' <summary>
    ''' The SET options end with a reset of the connection, and so does an open transaction unless
    ''' the client asks to keep it.
    ''' </summary>
    Private Sub Reset(ByVal endTransaction As Boolean)
        _formatOnly = False
        _browse = False
        If endTransaction AndAlso _transaction IsNot Nothing Then
            _transaction.Rollback()
            _transaction = Nothing
        End If
    End Sub

#Region " Packets "
    ''' <summary>
    ''' One message, put together from its packets; Nothing when the client has gone.
    ''' </summary>
    Private Function Receive(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim message As New IO.MemoryStream
        Do
            Dim header As Byte() = ReadFully(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            status = header(1)
            Dim payload As Byte() = ReadFully((header(2) * 256 + header(3)) - 8)
            If payload Is Nothing Then Return Nothing
            message.Write(payload, 0, payload.Length)
        Loop Until (status And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(ByVal count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Dim done As Integer = 0
        Do While done < count
            Dim n As Integer = _stream.Read(b, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        Loop
        Return b
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Send(ByVal reply As Byte())
        Dim offset As Integer = 0
        Dim packet As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, reply.Length - offset)
            Dim last As Boolean = offset + size = reply.Length
            Dim header As Byte() = {&H4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 51, CByte(packet And &HFF), 0}
            _stream.Write(header, 0, 8)
            _stream.Write(reply, offset, size)
            offset += size
            packet += 1
            If last Then Exit Do
        Loop
        _stream.Flush()
    End Sub
#End Region

#Region " Login "
    ''' <summary>
    ''' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID and MARS (off).
    ''' </summary>
    Private Function Prelogin() As Byte()
        Dim w As New TdsWriter
        Dim options As Integer()() = {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {3, 0}, New Integer() {4, 1}}
        Dim offset As Integer = options.Length * 5 + 1
        For Each o As Integer() In options
            w.Byte(o(0))
            w.Byte(offset >> 8)
            w.Byte(offset)
            w.Byte(0)
            w.Byte(o(1))
            offset += o(1)
        Next
        w.Byte(&HFF)
        w.Bytes({11, 0, 0, 0, 0, 0})
        w.Byte(2)
        w.Byte(0)
        w.Byte(0)
        Return w.ToArray()
    End Function

    Private Function Login() As Byte()
        Dim w As New TdsWriter
        w.EnvChange(1, "tiger", "master")
        w.EnvChange(7, Collation, New Byte() {})
        Dim ack As New TdsWriter
        ack.Byte(1)
        ack.Bytes({&H74, 0, 0, 4})
        ack.BVarChar("TdsServer")
        ack.Bytes({11, 0, 0, 0})
        w.Token(&HAD, ack)
        w.EnvChange(4, "4096", "4096")
        w.Done(Done, 0, 0)
        Return w.ToArray()
    End Function
#End Region

#Region " Requests "
    Private Function Batch(ByVal r As TdsReader) As Byte()
        r.SkipAllHeaders()
        Return Execute(r.Rest(), New Dictionary(Of String, Object), False)
    End Function

    ''' <summary>
    ''' sp_executesql only: the statement, the declarations (not needed), then the values by name.
    ''' </summary>
    Private Function Rpc(ByVal r As TdsReader) As Byte()
        r.SkipAllHeaders()
        Dim nameLength As Integer = r.UShort()
        Dim procedure As String = If(nameLength = &HFFFF, CStr(r.UShort()), r.Unicode(nameLength))
        r.UShort()
        Dim values As New Dictionary(Of String, Object)
        Dim statement As String = Nothing
        Dim index As Integer = 0
        Do Until r.AtEnd
            Dim name As String = r.Unicode(r.Byte())
            r.Byte()
            Dim value As Object = r.Value()
            If index = 0 Then statement = CStr(value)
            If index > 1 Then values(name) = value
            index += 1
        Loop
        If procedure <> "10" AndAlso Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Return Failure("only sp_executesql is handled by this stand-in, not " & procedure, True)
        End If
        ' SET options changed inside the statement last only until it ends, as in a procedure.
        Dim formatOnly As Boolean = _formatOnly, browse As Boolean = _browse
        Try
            Return Execute(statement, values, True)
        Finally
            _formatOnly = formatOnly
            _browse = browse
        End Try
    End Function

    ''' <summary>
    ''' Begin (5), commit (7) and roll back (8), each answered with its ENVCHANGE and the
    ''' transaction's 8-byte descriptor.
    ''' </summary>
    Private Function TransactionRequest(ByVal r As TdsReader) As Byte()
        r.SkipAllHeaders()
        Dim w As New TdsWriter
        Select Case r.UShort()
            Case 5
                _transaction = _db.BeginTransaction()
                _transactionCount += 1
                w.EnvChange(8, BitConverter.GetBytes(_transactionCount), New Byte() {})
            Case 7
                _transaction.Commit()
                _transaction = Nothing
                w.EnvChange(9, New Byte() {}, BitConverter.GetBytes(_transactionCount))
            Case 8
                _transaction.Rollback()
                _transaction = Nothing
                w.EnvChange(10, New Byte() {}, BitConverter.GetBytes(_transactionCount))
        End Select
        w.Done(Done, 0, 0)
        Return w.ToArray()
    End Function

    Private Shared Function Failure(ByVal message As String, ByVal inProcedure As Boolean) As Byte()
        Dim w As New TdsWriter
        w.Error(message)
        w.Done(If(inProcedure, DoneProc, Done), 2, 0)
        Return w.ToArray()
    End Function

    ''' <summary>
    ''' Runs the text piece by piece between the SET FMTONLY and SET NO_BROWSETABLE statements,
    ''' which change how the pieces after them run.
    ''' </summary>
    Private Function Execute(ByVal sql As String, ByVal values As Dictionary(Of String, Object), ByVal inProcedure As Boolean) As Byte()
        Dim w As New TdsWriter
        Dim position As Integer = 0
        For Each m As Match In SetOption.Matches(sql)
            Statements(sql.Substring(position, m.Index - position), values, inProcedure, w)
            Dim isOn As Boolean = m.Groups(2).Value.Equals("ON", StringComparison.OrdinalIgnoreCase)
            If m.Groups(1).Value.Equals("FMTONLY", StringComparison.OrdinalIgnoreCase) Then _formatOnly = isOn Else _browse = isOn
            position = m.Index + m.Length
        Next
        Statements(sql.Substring(position), values, inProcedure, w)
        If inProcedure Then
            w.Byte(&H79)
            w.Int(0)
            w.Done(DoneProc, 0, 0)
        Else
            w.Done(Done, 0, 0)
        End If
        Return w.ToArray()
    End Function

    ''' <summary>
    ''' Each result set goes as COLMETADATA, ROWs and a DONE with its row count; the rows that other
    ''' statements changed follow in one DONE.
    ''' </summary>
    Private Sub Statements(ByVal sql As String, ByVal values As Dictionary(Of String, Object), ByVal inProcedure As Boolean, ByVal w As TdsWriter)
        If sql.Trim(" "c, ";"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab).Length = 0 Then Return
        Dim doneToken As Integer = If(inProcedure, DoneInProc, Done)
        Dim command As New SqliteCommand(Regex.Replace(sql, "@@identity", "last_insert_rowid()", RegexOptions.IgnoreCase), _db, _transaction)
        For Each value As KeyValuePair(Of String, Object) In values
            command.Parameters.Add(New SqliteParameter(value.Key, value.Value))
        Next
        Dim behavior As CommandBehavior = If(_formatOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default) Or If(_browse, CommandBehavior.KeyInfo, CommandBehavior.Default)
        Using reader As SqliteDataReader = command.ExecuteReader(behavior)
            Do
                If reader.FieldCount > 0 Then w.Done(doneToken, &H11, Result(reader, w))
            Loop While reader.NextResult()
            If reader.RecordsAffected >= 0 Then w.Done(doneToken, &H11, reader.RecordsAffected)
        End Using
    End Sub
#End Region

#Region " Results "
    ''' <summary>
    ''' Writes COLMETADATA, in browse mode TABNAME and COLINFO, then the rows; returns their count.
    ''' </summary>
    Private Function Result(ByVal reader As SqliteDataReader, ByVal w As TdsWriter) As Long
        Dim count As Integer = reader.VisibleFieldCount
        Dim schema As DataTable = reader.GetSchemaTable()
        Dim types(count - 1) As Type
        Dim declared(count - 1) As String
        Dim nullable(count - 1) As Boolean
        Dim tables As New List(Of String)
        w.Byte(&H81)
        w.UShort(count)
        For i As Integer = 0 To count - 1
            Dim column As DataRow = schema.Rows(i)
            Dim table As String = Text(column, "BaseTableName", "")
            If table <> "" AndAlso Not tables.Contains(table) Then tables.Add(table)
            types(i) = reader.GetFieldType(i)
            declared(i) = reader.GetDataTypeName(i)
            nullable(i) = Flag(column, "AllowDBNull")
            w.Int(0)
            w.UShort(If(nullable(i), 1, 0) Or If(Flag(column, "IsAutoIncrement"), &H10, &H8))
            TypeInfo(w, types(i), declared(i), nullable(i), table)
            w.BVarChar(reader.GetName(i))
        Next
        If _browse Then
            Dim names As New TdsWriter
            For Each table As String In tables
                names.Byte(1)
                names.UsVarChar(table)
            Next
            w.Token(&HA4, names)
            Dim info As New TdsWriter
            For i As Integer = 0 To count - 1
                Dim column As DataRow = schema.Rows(i)
                Dim table As Integer = tables.IndexOf(Text(column, "BaseTableName", "")) + 1
                Dim baseName As String = Text(column, "BaseColumnName", reader.GetName(i))
                Dim different As Boolean = baseName <> reader.GetName(i)
                info.Byte(i + 1)
                info.Byte(table)
                info.Byte(If(table = 0, &H4, 0) Or If(Flag(column, "IsKey"), &H8, 0) Or If(different, &H20, 0))
                If different Then info.BVarChar(baseName)
            Next
            w.Token(&HA5, info)
        End If
        Dim rows As Long = 0
        If _formatOnly Then Return rows
        Do While reader.Read()
            w.Byte(&HD1)
            For i As Integer = 0 To count - 1
                Value(w, types(i), declared(i), nullable(i), If(reader.IsDBNull(i), Nothing, reader.GetValue(i)))
            Next
            rows += 1
        Loop
        Return rows
    End Function

    Private Shared Function Flag(ByVal column As DataRow, ByVal name As String) As Boolean
        Return TypeOf column(name) Is Boolean AndAlso CBool(column(name))
    End Function

    Private Shared Function Text(ByVal column As DataRow, ByVal name As String, ByVal otherwise As String) As String
        If TypeOf column(name) Is String AndAlso CStr(column(name)) <> "" Then Return CStr(column(name))
        Return otherwise
    End Function

    ''' <summary>
    ''' The scale of a declared decimal(p,s); 4 when the declaration gives none.
    ''' </summary>
    Private Shared Function Scale(ByVal declared As String) As Integer
        Dim m As Match = Regex.Match(declared & "", ",\s*(\d+)\s*\)")
        Return If(m.Success, CInt(m.Groups(1).Value), 4)
    End Function

    Private Shared Function Size(ByVal type As Type) As Integer
        Select Case Type.GetTypeCode(type)
            Case TypeCode.Byte, TypeCode.Boolean : Return 1
            Case TypeCode.Int16 : Return 2
            Case TypeCode.Int32, TypeCode.Single : Return 4
            Case Else : Return 8
        End Select
    End Function

    ''' <summary>
    ''' The fixed-length TDS type of a column that holds no NULL: tinyint, bit, smallint, int,
    ''' bigint, real, float, datetime; 0 for the types that always carry a length.
    ''' </summary>
    Private Shared Function FixedType(ByVal type As Type) As Integer
        Select Case Type.GetTypeCode(type)
            Case TypeCode.Byte : Return &H30
            Case TypeCode.Boolean : Return &H32
            Case TypeCode.Int16 : Return &H34
            Case TypeCode.Int32 : Return &H38
            Case TypeCode.Int64 : Return &H7F
            Case TypeCode.Single : Return &H3B
            Case TypeCode.Double : Return &H3E
            Case TypeCode.DateTime : Return &H3D
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' TYPE_INFO from the type SQLite reports: the fixed types for a column without NULLs, else
    ''' INTN, BITN, FLTN, DATETIMN; DECIMALN, IMAGE for byte arrays, NVARCHAR(4000) for the rest.
    ''' </summary>
    Private Shared Sub TypeInfo(ByVal w As TdsWriter, ByVal type As Type, ByVal declared As String, ByVal nullable As Boolean, ByVal table As String)
        If Not nullable AndAlso FixedType(type) <> 0 Then
            w.Byte(FixedType(type))
            Return
        End If
        Select Case Type.GetTypeCode(type)
            Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                w.Byte(&H26)
                w.Byte(Size(type))
            Case TypeCode.Boolean
                w.Byte(&H68)
                w.Byte(1)
            Case TypeCode.Single, TypeCode.Double
                w.Byte(&H6D)
                w.Byte(Size(type))
            Case TypeCode.Decimal
                w.Bytes({&H6A, 17, 38, CByte(Scale(declared))})
            Case TypeCode.DateTime
                w.Byte(&H6F)
                w.Byte(8)
            Case Else
                If type Is GetType(Byte()) Then
                    w.Byte(&H22)
                    w.Int(Integer.MaxValue)
                    w.Byte(1)
                    w.UsVarChar(If(table = "", "t", table))
                Else
                    w.Byte(&HE7)
                    w.UShort(8000)
                    w.Bytes(Collation)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' One column of a ROW, in the layout TypeInfo announced; Nothing writes NULL.
    ''' </summary>
    Private Shared Sub Value(ByVal w As TdsWriter, ByVal type As Type, ByVal declared As String, ByVal nullable As Boolean, ByVal v As Object)
        Dim code As TypeCode = Type.GetTypeCode(type)
        If v Is Nothing Then
            If code = TypeCode.String OrElse (code = TypeCode.Object AndAlso type IsNot GetType(Byte())) Then w.UShort(&HFFFF) Else w.Byte(0)
            Return
        End If
        If FixedType(type) <> 0 Then
            If nullable Then w.Byte(Size(type))
            FixedValue(w, code, v)
            Return
        End If
        Select Case code
            Case TypeCode.Decimal
                Dim d As Decimal = Convert.ToDecimal(v)
                Dim magnitude As Byte() = BigInteger.Parse(Decimal.Round(Math.Abs(d) * CDec(10 ^ Scale(declared))).ToString("F0", Globalization.CultureInfo.InvariantCulture)).ToByteArray()
                w.Byte(17)
                w.Byte(If(d < 0, 0, 1))
                w.Bytes(magnitude)
                w.Bytes(New Byte(15 - magnitude.Length) {})
            Case Else
                If type Is GetType(Byte()) Then
                    ' A text pointer and a timestamp the client does not use, then the bytes.
                    Dim b As Byte() = CType(v, Byte())
                    w.Byte(16)
                    w.Bytes(New Byte(23) {})
                    w.Int(b.Length)
                    w.Bytes(b)
                Else
                    Dim b As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    w.UShort(b.Length)
                    w.Bytes(b)
                End If
        End Select
    End Sub

    Private Shared Sub FixedValue(ByVal w As TdsWriter, ByVal code As TypeCode, ByVal v As Object)
        Select Case code
            Case TypeCode.Byte, TypeCode.Boolean : w.Byte(Convert.ToInt32(v))
            Case TypeCode.Int16 : w.UShort(Convert.ToInt16(v))
            Case TypeCode.Int32 : w.Int(Convert.ToInt32(v))
            Case TypeCode.Int64 : w.Long(Convert.ToInt64(v))
            Case TypeCode.Single : w.Bytes(BitConverter.GetBytes(Convert.ToSingle(v)))
            Case TypeCode.Double : w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case TypeCode.DateTime
                ' Days since 1900 and three-hundredths of a second since midnight.
                Dim d As Date = Convert.ToDateTime(v)
                Dim ticks As Long = CLng(Math.Round((d - d.Date).TotalMilliseconds * 0.3))
                w.Int(CInt((d.Date - #1/1/1900#).TotalDays + ticks \ 25920000))
                w.Int(CInt(ticks Mod 25920000))
        End Select
    End Sub
#End Region
End Class
