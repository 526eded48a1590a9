' STAND-IN for Microsoft SQL Server (see Program.vb): writing TDS tokens and reading RPC parameters.
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>Builds a TDS token stream, little-endian.</summary>
Friend Class TokenWriter
    Private ReadOnly Buffer As New MemoryStream

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(Buffer.Length)
        End Get
    End Property

    Public Sub Bytes(ByVal ParamArray Data() As Byte)
        Buffer.Write(Data, 0, Data.Length)
    End Sub

    Public Sub UInt16(ByVal Value As Integer)
        Bytes(CByte(Value And &HFF), CByte((Value >> 8) And &HFF))
    End Sub

    Public Function ToArray() As Byte()
        Return Buffer.ToArray()
    End Function

    ''' <summary>A string behind its length in characters, one byte.</summary>
    Public Function BVarChar(ByVal Text As String) As Byte()
        Return New Byte() {CByte(Text.Length)}.Concat(Encoding.Unicode.GetBytes(Text)).ToArray()
    End Function

    Public Function BVarByte(ByVal Data() As Byte) As Byte()
        Return New Byte() {CByte(Data.Length)}.Concat(Data).ToArray()
    End Function

    Public Sub EnvChange(ByVal Type As Byte, ByVal NewValue() As Byte, ByVal OldValue() As Byte)
        Bytes(&HE3)
        UInt16(1 + NewValue.Length + OldValue.Length)
        Bytes(Type)
        Bytes(NewValue)
        Bytes(OldValue)
    End Sub

    ''' <summary>An ERROR token, severity 16, so that the client raises a SqlException with the text.</summary>
    Public Sub [Error](ByVal Message As String)
        If Message.Length > 4000 Then Message = Message.Substring(0, 4000)
        Dim Body As New TokenWriter
        Body.Bytes(BitConverter.GetBytes(50000))
        Body.Bytes(1, 16)
        Body.UInt16(Message.Length)
        Body.Bytes(Encoding.Unicode.GetBytes(Message))
        Body.Bytes(BVarChar("standin"))
        Body.Bytes(0)
        Body.Bytes(BitConverter.GetBytes(1))
        Bytes(&HAA)
        UInt16(Body.Length)
        Bytes(Body.ToArray())
    End Sub
End Class

''' <summary>Reads a request's fields and the typed parameter values of an RPC.</summary>
Friend Class TdsReader
    Private ReadOnly Data() As Byte
    Private Position As Integer

    Public Sub New(ByVal Data() As Byte, ByVal Position As Integer)
        Me.Data = Data
        Me.Position = Position
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= Data.Length
        End Get
    End Property

    Public Function Byte1() As Integer
        Position += 1
        Return Data(Position - 1)
    End Function

    Public Function UInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(Data, Position - 2)
    End Function

    Private Function Take(ByVal Count As Integer) As Byte()
        Dim Result(Count - 1) As Byte
        Array.Copy(Data, Position, Result, 0, Count)
        Position += Count
        Return Result
    End Function

    Public Function Chars(ByVal Count As Integer) As String
        Return Encoding.Unicode.GetString(Take(Count * 2))
    End Function

    ''' <summary>A parameter's TYPE_INFO and value: Nothing for NULL, else what SQLite binds.</summary>
    Public Function Value() As Object
        Dim Type As Integer = Byte1()
        Select Case Type
            Case &H26, &H68, &H6D, &H6F, &H24 ' INTN, BITN, FLTN, DATETIMN, GUID
                Byte1()
                Dim Length As Integer = Byte1()
                If Length = 0 Then Return Nothing
                Dim Bytes() As Byte = Take(Length)
                Select Case Type
                    Case &H26
                        Select Case Length
                            Case 1 : Return CLng(Bytes(0))
                            Case 2 : Return CLng(BitConverter.ToInt16(Bytes, 0))
                            Case 4 : Return CLng(BitConverter.ToInt32(Bytes, 0))
                            Case Else : Return BitConverter.ToInt64(Bytes, 0)
                        End Select
                    Case &H68 : Return If(Bytes(0) = 0, 0L, 1L)
                    Case &H6D : Return If(Length = 4, CDbl(BitConverter.ToSingle(Bytes, 0)), BitConverter.ToDouble(Bytes, 0))
                    Case &H24 : Return New Guid(Bytes).ToString()
                    Case Else
                        Dim Moment As DateTime
                        If Length = 4 Then
                            Moment = New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(Bytes, 0)).AddMinutes(BitConverter.ToUInt16(Bytes, 2))
                        Else
                            Moment = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(Bytes, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(Bytes, 4) / 0.3))
                        End If
                        Return Moment.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Byte1() : Byte1()
                Dim Scale As Integer = Byte1()
                Dim Length As Integer = Byte1()
                If Length = 0 Then Return Nothing
                Dim Positive As Boolean = Byte1() = 1
                Dim Magnitude(11) As Byte
                Array.Copy(Take(Length - 1), Magnitude, Math.Min(12, Length - 1))
                ' SQL Server keeps decimal and numeric parameters exact, but this stub hands them
                ' to SQLite as Double, so digits beyond Double's precision are lost.
                Return CDbl(New Decimal(BitConverter.ToInt32(Magnitude, 0), BitConverter.ToInt32(Magnitude, 4), BitConverter.ToInt32(Magnitude, 8), Not Positive, CByte(Scale)))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim MaxLength As Integer = UInt16()
                If Type <> &HA5 AndAlso Type <> &HAD Then Take(5)
                Dim Bytes() As Byte
                If MaxLength = &HFFFF Then
                    Bytes = PartlyLengthPrefixed()
                Else
                    Dim Length As Integer = UInt16()
                    Bytes = If(Length = &HFFFF, Nothing, Take(Length))
                End If
                If Bytes Is Nothing Then Return Nothing
                If Type = &HE7 OrElse Type = &HEF Then Return Encoding.Unicode.GetString(Bytes)
                ' SQL Server decodes varchar and char data by the collation's code page; this stub
                ' ignores the 5 collation bytes skipped above and always reads Latin-1.
                If Type = &HA7 OrElse Type = &HAF Then Return Encoding.Latin1.GetString(Bytes)
                Return Bytes
            Case Else
                ' SQL Server accepts many more parameter types, among them datetime2, date, time,
                ' money and xml, which this stub rejects.
                Throw New NotSupportedException("The SQL Server stand-in does not take parameters of TDS type 0x" & Type.ToString("X2") & ".")
        End Select
    End Function

    ''' <summary>A (max) value: its total length, then chunks up to a zero-length one.</summary>
    Private Function PartlyLengthPrefixed() As Byte()
        Dim Total As ULong = BitConverter.ToUInt64(Take(8), 0)
        If Total = ULong.MaxValue Then Return Nothing
        Dim Result As New MemoryStream
        Do
            Dim Chunk As Integer = BitConverter.ToInt32(Take(4), 0)
            If Chunk = 0 Then Exit Do
            Result.Write(Take(Chunk), 0, Chunk)
        Loop
        Return Result.ToArray()
    End Function
End Class
