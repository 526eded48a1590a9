' STAND-IN for Microsoft SQL Server (see Program.vb): one client connection, spoken to in TDS 7.4,
' with its own SQLite connection that runs the client's statements and transactions.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' Stands in for one SQL Server connection: each message is read whole and answered by its type,
''' and every statement and transaction runs on a SQLite connection, so the SQL it receives must be
''' SQLite's dialect rather than T-SQL. Unlike SQL Server, the login checks no credentials,
''' encryption is declined, only sp_executesql is served as a remote procedure, and every result
''' column is sent as one of six types.
''' </summary>
Friend Class TdsSession
    Implements IDisposable

    Private Const TokenColMetadata As Byte = &H81, TokenRow As Byte = &HD1, TokenDone As Byte = &HFD
    Private Const TokenDoneProc As Byte = &HFE, TokenDoneInProc As Byte = &HFF, TokenEnvChange As Byte = &HE3
    Private Const DoneMore As Short = &H1, DoneError As Short = &H2, DoneCount As Short = &H10, DoneAttention As Short = &H20
    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)

    Private Enum ColumnType
        Int
        BigInt
        Bit
        Float
        DateTime
        NVarChar
    End Enum

    Private ReadOnly Stream As Stream
    Private ReadOnly Db As New SqliteConnection(ConnectionString)
    Private PacketSize As Integer = 4096
    Private PacketId As Byte
    Private InTransaction As Boolean

    Public Sub New(ByVal Stream As Stream)
        Me.Stream = Stream
        Db.Open()
    End Sub

    Public Sub Run()
        Do
            Dim Type As Byte, Status As Byte
            Dim Payload() As Byte = ReadMessage(Type, Status)
            If Payload Is Nothing Then
                Return
            End If
            ' A pooled connection taken up again comes with the reset flag: end what it left open.
            If (Status And &H8) <> 0 AndAlso InTransaction Then
                ' SQL Server resets the whole session state on this flag; this stub only rolls
                ' back a transaction left open.
                RunStatement("ROLLBACK")
                InTransaction = False
            End If
            Select Case Type
                Case 18 : Send(PreLoginAnswer())
                Case 16 : Send(LoginAnswer(Payload))
                Case 1 : Send(SqlBatch(Payload))
                Case 3 : Send(Rpc(Payload))
                Case 14 : Send(TransactionRequest(Payload))
                ' Unlike SQL Server, attention cancels nothing here: it is only acknowledged with
                ' a done token, because each request has already run to completion before the next
                ' message is read.
                Case 6 : Send(Done(TokenDone, DoneAttention, 0, 0, True))
            End Select
        Loop
    End Sub

#Region "Packets"
    ''' <summary>One whole message, its packets joined; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef Type As Byte, ByRef Status As Byte) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Dim First As Boolean = True
        Do
            If Not ReadExactly(Header) Then
                Return Nothing
            End If
            If First Then
                Type = Header(0) : Status = Header(1) : First = False
            End If
            Dim Body(((CInt(Header(2)) << 8) Or Header(3)) - 9) As Byte
            If Not ReadExactly(Body) Then
                Return Nothing
            End If
            Message.Write(Body, 0, Body.Length)
        Loop While (Header(1) And &H1) = 0
        Return Message.ToArray()
    End Function

    Private Function ReadExactly(ByVal Buffer() As Byte) As Boolean
        Dim Offset As Integer = 0
        While Offset < Buffer.Length
            Dim Count As Integer = Stream.Read(Buffer, Offset, Buffer.Length - Offset)
            If Count = 0 Then
                Return False
            End If
            Offset += Count
        End While
        Return True
    End Function

    ''' <summary>Sends a tabular result message, split into packets of the agreed size.</summary>
    Private Sub Send(ByVal Message() As Byte)
        Dim Offset As Integer = 0
        Do
            Dim Size As Integer = Math.Min(PacketSize - 8, Message.Length - Offset)
            Dim Last As Boolean = Offset + Size = Message.Length
            Dim Packet(Size + 7) As Byte
            Packet(0) = 4
            Packet(1) = If(Last, CByte(1), CByte(0))
            Packet(2) = CByte((Size + 8) >> 8) : Packet(3) = CByte((Size + 8) And &HFF)
            Packet(5) = 51
            PacketId = CByte((PacketId + 1) Mod 256)
            Packet(6) = PacketId
            Array.Copy(Message, Offset, Packet, 8, Size)
            Stream.Write(Packet, 0, Packet.Length)
            Offset += Size
        Loop While Offset < Message.Length
        Stream.Flush()
    End Sub
#End Region

#Region "Login"
    Private Function PreLoginAnswer() As Byte()
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then their data.
        Dim Data()() As Byte = {New Byte() {16, 0, 3, 232, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim Answer As New MemoryStream
        Dim Offset As Integer = Data.Length * 5 + 1
        For i As Integer = 0 To Data.Length - 1
            Answer.Write(New Byte() {CByte(i), CByte(Offset >> 8), CByte(Offset And &HFF), 0, CByte(Data(i).Length)}, 0, 5)
            Offset += Data(i).Length
        Next
        Answer.WriteByte(&HFF)
        For Each Item As Byte() In Data
            Answer.Write(Item, 0, Item.Length)
        Next
        Return Answer.ToArray()
    End Function

    Private Function LoginAnswer(ByVal Login() As Byte) As Byte()
        Dim Requested As Integer = BitConverter.ToInt32(Login, 8)
        If Requested >= 512 AndAlso Requested <= 32767 Then
            PacketSize = Requested
        End If
        ' Unlike SQL Server, no user name or password is checked, and the requested database is
        ' neither looked up nor switched to: its name is only echoed back, while every statement
        ' still runs on this session's one SQLite connection.
        Dim Database As String = Encoding.Unicode.GetString(Login, BitConverter.ToUInt16(Login, 68), BitConverter.ToUInt16(Login, 70) * 2)
        If Database = "" Then Database = "master"
        Dim W As New TokenWriter
        W.EnvChange(1, W.BVarChar(Database), W.BVarChar("master"))
        W.EnvChange(7, W.BVarByte(Collation), W.BVarByte({}))
        W.EnvChange(4, W.BVarChar(PacketSize.ToString), W.BVarChar(PacketSize.ToString))
        Dim Ack As New TokenWriter
        Ack.Bytes(1, &H74, 0, 0, &H4)
        Ack.Bytes(W.BVarChar("SQL Server stand-in"))
        Ack.Bytes(16, 0, 0, 0)
        W.Bytes(&HAD)
        W.UInt16(Ack.Length)
        W.Bytes(Ack.ToArray())
        W.Bytes(Done(TokenDone, 0, 0, 0, True))
        Return W.ToArray()
    End Function
#End Region

#Region "Requests"
    ''' <summary>The request's headers (ALL_HEADERS) are skipped: nothing in them is needed here.</summary>
    Private Shared Function HeadersLength(ByVal Payload() As Byte) As Integer
        Return BitConverter.ToInt32(Payload, 0)
    End Function

    Private Function SqlBatch(ByVal Payload() As Byte) As Byte()
        Dim Start As Integer = HeadersLength(Payload)
        Return RunSql(Encoding.Unicode.GetString(Payload, Start, Payload.Length - Start), New List(Of SqliteParameter), False)
    End Function

    ''' <summary>Only sp_executesql is served: its statement runs with the parameters after the declaration.</summary>
    Private Function Rpc(ByVal Payload() As Byte) As Byte()
        Dim R As New TdsReader(Payload, HeadersLength(Payload))
        Dim NameLength As Integer = R.UInt16()
        Dim Name As String = If(NameLength = &HFFFF, If(R.UInt16() = 10, "sp_executesql", "?"), R.Chars(NameLength))
        R.UInt16()
        If Not Name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim W As New TokenWriter
            W.Error("Only sp_executesql is supported by the SQL Server stand-in, not " & Name & ".")
            W.Bytes(Done(TokenDoneProc, DoneError, 0, 0, True))
            Return W.ToArray()
        End If
        Dim Parameters As New List(Of SqliteParameter)
        While Not R.AtEnd
            Dim ParameterName As String = R.Chars(R.Byte1())
            R.Byte1()
            Parameters.Add(New SqliteParameter(ParameterName, If(R.Value(), DBNull.Value)))
        End While
        Dim Sql As String = Parameters(0).Value
        Return RunSql(Sql, Parameters.Skip(2).ToList(), True)
    End Function

    ''' <summary>Transaction manager requests: 5 begin, 7 commit, 8 rollback.</summary>
    Private Function TransactionRequest(ByVal Payload() As Byte) As Byte()
        Dim Request As Integer = BitConverter.ToUInt16(Payload, HeadersLength(Payload))
        Dim W As New TokenWriter
        ' SQL Server gives each transaction a descriptor of its own; here the descriptor is the
        ' serving thread's id.
        Dim Descriptor() As Byte = BitConverter.GetBytes(CLng(Threading.Thread.CurrentThread.ManagedThreadId))
        Try
            Select Case Request
                Case 5
                    RunStatement("BEGIN")
                    InTransaction = True
                    W.EnvChange(8, W.BVarByte(Descriptor), W.BVarByte({}))
                Case 7, 8
                    RunStatement(If(Request = 7, "COMMIT", "ROLLBACK"))
                    InTransaction = False
                    W.EnvChange(CByte(If(Request = 7, 9, 10)), W.BVarByte({}), W.BVarByte(Descriptor))
            End Select
            W.Bytes(Done(TokenDone, 0, 0, 0, True))
        Catch ex As SqliteException
            W.Error(ex.Message)
            W.Bytes(Done(TokenDone, DoneError, 0, 0, True))
        End Try
        Return W.ToArray()
    End Function

    Private Sub RunStatement(ByVal Sql As String)
        Using Cmd As SqliteCommand = Db.CreateCommand()
            Cmd.CommandText = Sql
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs the statements and answers each result set with its columns, rows and a done token,
    ''' then the rows changed; a SQLite error becomes an ERROR token.
    ''' </summary>
    Private Function RunSql(ByVal Sql As String, ByVal Parameters As List(Of SqliteParameter), ByVal InProc As Boolean) As Byte()
        Dim W As New TokenWriter
        Dim Status As Short = 0
        Dim Changed As Integer = -1
        Try
            Using Cmd As SqliteCommand = Db.CreateCommand()
                Cmd.CommandText = Sql
                Cmd.Parameters.AddRange(Parameters)
                Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                    Do
                        If Reader.FieldCount > 0 Then
                            Dim Count As Integer = WriteResult(W, Reader)
                            W.Bytes(Done(If(InProc, TokenDoneInProc, TokenDone), DoneMore Or DoneCount, &HC1, Count, False))
                        End If
                    Loop While Reader.NextResult()
                    Changed = Reader.RecordsAffected
                End Using
            End Using
        Catch ex As Exception
            W.Error(ex.Message)
            Status = DoneError
        End Try
        If Changed >= 0 Then Status = Status Or DoneCount
        If InProc Then
            W.Bytes(Done(TokenDoneInProc, Status Or DoneMore, &HC3, Math.Max(Changed, 0), False))
            W.Bytes(&H79, 0, 0, 0, 0)
            W.Bytes(Done(TokenDoneProc, Status And DoneError, &HE0, 0, True))
        Else
            W.Bytes(Done(TokenDone, Status, &HC3, Math.Max(Changed, 0), True))
        End If
        Return W.ToArray()
    End Function

    Private Shared Function Done(ByVal Token As Byte, ByVal Status As Short, ByVal Command As Short, ByVal Count As Long, ByVal Final As Boolean) As Byte()
        Dim W As New TokenWriter
        W.Bytes(Token)
        W.UInt16(If(Final, Status And Not DoneMore, Status))
        W.UInt16(Command)
        W.Bytes(BitConverter.GetBytes(Count))
        Return W.ToArray()
    End Function
#End Region

#Region "Results"
    ''' <summary>Writes COLMETADATA and the ROWs of the current result set; returns the row count.</summary>
    Private Function WriteResult(ByVal W As TokenWriter, ByVal Reader As SqliteDataReader) As Integer
        Dim Rows As New List(Of Object())
        Dim Declared(Reader.FieldCount - 1) As String
        For i As Integer = 0 To Reader.FieldCount - 1
            Try
                Declared(i) = Reader.GetDataTypeName(i).ToUpperInvariant
            Catch ex As Exception
                Declared(i) = ""
            End Try
        Next
        While Reader.Read()
            Dim Values(Reader.FieldCount - 1) As Object
            Reader.GetValues(Values)
            Rows.Add(Values)
        End While
        Dim Types(Reader.FieldCount - 1) As ColumnType
        W.Bytes(TokenColMetadata)
        W.UInt16(Reader.FieldCount)
        For i As Integer = 0 To Reader.FieldCount - 1
            Dim Column As Integer = i
            ' Unlike SQL Server, which describes each column by its own type, this stub sends only
            ' int, bigint, bit, float, datetime or length-prefixed Unicode text, and any other
            ' declared type falls back to text.
            Types(i) = ColumnTypeOf(Declared(i), Rows.Select(Function(r) r(Column)).FirstOrDefault(Function(v) Not IsDBNull(v)))
            W.Bytes(0, 0, 0, 0, &H9, 0)
            Select Case Types(i)
                Case ColumnType.Int : W.Bytes(&H26, 4)
                Case ColumnType.BigInt : W.Bytes(&H26, 8)
                Case ColumnType.Bit : W.Bytes(&H68, 1)
                Case ColumnType.Float : W.Bytes(&H6D, 8)
                Case ColumnType.DateTime : W.Bytes(&H6F, 8)
                Case Else
                    W.Bytes(&HE7, &HFF, &HFF)
                    W.Bytes(Collation)
            End Select
            W.Bytes(W.BVarChar(Reader.GetName(i)))
        Next
        For Each Values As Object() In Rows
            W.Bytes(TokenRow)
            For i As Integer = 0 To Values.Length - 1
                WriteValue(W, Types(i), Values(i))
            Next
        Next
        Return Rows.Count
    End Function

    ''' <summary>
    ''' The column's type from its declared type; an expression (SQLite names its storage class
    ''' instead) by its first value.
    ''' </summary>
    Private Shared Function ColumnTypeOf(ByVal Declared As String, ByVal FirstValue As Object) As ColumnType
        If Declared = "" OrElse Declared = "INTEGER" OrElse Declared = "REAL" OrElse Declared = "TEXT" OrElse Declared = "BLOB" Then
            If TypeOf FirstValue Is Long Then Return ColumnType.BigInt
            If TypeOf FirstValue Is Double Then Return ColumnType.Float
            Return ColumnType.NVarChar
        End If
        If Declared.Contains("BIGINT") Then Return ColumnType.BigInt
        If Declared.Contains("INT") Then Return ColumnType.Int
        If Declared.Contains("BIT") OrElse Declared.Contains("BOOL") Then Return ColumnType.Bit
        If Declared.Contains("FLOAT") OrElse Declared.Contains("REAL") OrElse Declared.Contains("DOUBLE") Then Return ColumnType.Float
        If Declared.Contains("DATE") Then Return ColumnType.DateTime
        Return ColumnType.NVarChar
    End Function

    Private Shared Sub WriteValue(ByVal W As TokenWriter, ByVal Type As ColumnType, ByVal Value As Object)
        Dim Invariant As CultureInfo = CultureInfo.InvariantCulture
        If IsDBNull(Value) Then
            If Type = ColumnType.NVarChar Then
                W.Bytes(BitConverter.GetBytes(ULong.MaxValue))
            Else
                W.Bytes(0)
            End If
            Return
        End If
        Select Case Type
            Case ColumnType.Int
                W.Bytes(4) : W.Bytes(BitConverter.GetBytes(Convert.ToInt32(Value, Invariant)))
            Case ColumnType.BigInt
                W.Bytes(8) : W.Bytes(BitConverter.GetBytes(Convert.ToInt64(Value, Invariant)))
            Case ColumnType.Bit
                Dim Text As String = Convert.ToString(Value, Invariant).ToLowerInvariant
                W.Bytes(1, If(Text = "0" OrElse Text = "false" OrElse Text = "", CByte(0), CByte(1)))
            Case ColumnType.Float
                W.Bytes(8) : W.Bytes(BitConverter.GetBytes(Convert.ToDouble(Value, Invariant)))
            Case ColumnType.DateTime
                Dim Moment As DateTime = DateTime.Parse(Convert.ToString(Value, Invariant), Invariant)
                W.Bytes(8)
                W.Bytes(BitConverter.GetBytes((Moment.Date - BaseDate).Days))
                W.Bytes(BitConverter.GetBytes(CUInt(Math.Round(Moment.TimeOfDay.TotalMilliseconds * 0.3))))
            Case Else
                Dim Text() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(Value, Invariant))
                W.Bytes(BitConverter.GetBytes(CULng(Text.Length)))
                If Text.Length > 0 Then
                    W.Bytes(BitConverter.GetBytes(Text.Length))
                    W.Bytes(Text)
                End If
                W.Bytes(0, 0, 0, 0)
        End Select
    End Sub
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub
End Class
