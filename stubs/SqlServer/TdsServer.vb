' Stand-in for SQL Server, which can't be had here: listens on 127.0.0.1 at the port given on its
' command line and speaks the part of TDS that System.Data.SqlClient uses (pre-login without
' encryption, login, stored procedure calls, transaction begin, commit and rollback, errors). The
' procedures it answers are in Procedures.vb.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module TdsServer
    Public ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly BaseDate As New DateTime(1900, 1, 1)
    Private ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Private LastDescriptor As Long = 0

    Sub Main(ByVal Args As String())
        Procedures.Load(AppDomain.CurrentDomain.BaseDirectory)
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & Args(0))
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Thread(Sub() Serve(Client))
            Worker.IsBackground = True
            Worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Dim Descriptor As Long = 0
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Do
                Dim Type As Byte
                Dim Payload As Byte() = ReadMessage(Stream, Type)
                If Payload Is Nothing Then Exit Do

                Dim Reply As New MemoryStream()
                Dim Writer As New BinaryWriter(Reply)
                ' Any other message type, such as a SQL text batch, is answered with a reply
                ' packet that carries no tokens, where SQL Server would run the batch.
                Select Case Type
                    Case &H12
                        ' Pre-login: version 15.0.2000, encryption not supported.
                        Writer.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                    Case &H10
                        ' The login message is answered without being read, so any user name,
                        ' password and database are accepted, where SQL Server checks them and can
                        ' refuse the login.
                        Writer.Write(New Byte() {&HE3, 8, 0, 7, 5})
                        Writer.Write(Collation)
                        Writer.Write(New Byte() {0, &HAD, &H32, 0, 1, &H74, 0, 0, 4, 20})
                        Writer.Write(Encoding.Unicode.GetBytes("Microsoft SQL Server"))
                        Writer.Write(New Byte() {15, 0, 7, &HD0, &HE3, 19, 0, 4})
                        WriteBVarChar(Writer, "8000")
                        WriteBVarChar(Writer, "4096")
                        WriteDone(Writer, &HFD, 0, 0, 0)
                    Case &HE
                        Descriptor = TransactionRequest(New BinaryReader(New MemoryStream(Payload)), Writer, Descriptor)
                    Case &H3
                        Rpc(New BinaryReader(New MemoryStream(Payload)), Writer)
                End Select
                Send(Stream, Reply.ToArray())
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Joins the packets of one message; Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByVal Stream As Stream, ByRef Type As Byte) As Byte()
        Dim Payload As New MemoryStream()
        Do
            Dim Header As Byte() = ReadExactly(Stream, 8)
            If Header Is Nothing Then Return Nothing
            Type = Header(0)
            Dim Body As Byte() = ReadExactly(Stream, Header(2) * 256 + Header(3) - 8)
            If Body Is Nothing Then Return Nothing
            Payload.Write(Body, 0, Body.Length)
            If (Header(1) And 1) <> 0 Then Return Payload.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal Stream As Stream, ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        Try
            Do While Done < Count
                Dim Got As Integer = Stream.Read(Buffer, Done, Count - Done)
                If Got = 0 Then Return Nothing
                Done += Got
            Loop
        Catch ex As IOException
            Return Nothing
        End Try
        Return Buffer
    End Function

    Private Sub Send(ByVal Stream As Stream, ByVal Payload As Byte())
        Const Size As Integer = 4096 - 8
        Dim Offset As Integer = 0
        Dim Last As Boolean
        Do
            Dim Count As Integer = Math.Min(Size, Payload.Length - Offset)
            Last = Offset + Count >= Payload.Length
            Stream.Write(New Byte() {4, CByte(If(Last, 1, 0)), CByte((Count + 8) >> 8), CByte((Count + 8) And &HFF), 0, 0, 1, 0}, 0, 8)
            Stream.Write(Payload, Offset, Count)
            Offset += Count
        Loop Until Last
    End Sub

    Private Sub SkipAllHeaders(ByVal Reader As BinaryReader)
        Reader.ReadBytes(Reader.ReadInt32() - 4)
    End Sub

    ''' <summary>
    ''' Begin hands out a new transaction descriptor; commit and rollback end it. Changes are applied
    ''' as each procedure runs, so a rollback does not undo them.
    ''' </summary>
    Private Function TransactionRequest(ByVal Reader As BinaryReader, ByVal Writer As BinaryWriter, ByVal Descriptor As Long) As Long
        SkipAllHeaders(Reader)
        Dim Request As UShort = Reader.ReadUInt16()
        Select Case Request
            Case 5
                Descriptor = Interlocked.Increment(LastDescriptor)
                Writer.Write(New Byte() {&HE3, 11, 0, 8, 8})
                Writer.Write(Descriptor)
                Writer.Write(CByte(0))
            Case 7, 8
                ' Commit ends the transaction with ENVCHANGE type 9, rollback with type 10.
                Writer.Write(New Byte() {&HE3, 11, 0, CByte(Request + 2), 0, 8})
                Writer.Write(Descriptor)
                Descriptor = 0
        End Select
        WriteDone(Writer, &HFD, 0, 0, 0)
        Return Descriptor
    End Function

    Private Sub Rpc(ByVal Reader As BinaryReader, ByVal Writer As BinaryWriter)
        SkipAllHeaders(Reader)
        ' Only a procedure given by name is read. TDS also lets a request send a length of 0xFFFF
        ' followed by the number of a built-in procedure, which SQL Server runs and which this
        ' parser does not handle.
        Dim Name As String = Encoding.Unicode.GetString(Reader.ReadBytes(Reader.ReadUInt16() * 2))
        Reader.ReadUInt16()

        Dim Parameters As New List(Of Parameter)
        ' Parameters are read up to the end of the message, so a message that carries several
        ' procedure calls is taken as one call, unlike SQL Server, which runs each of them.
        Do While Reader.BaseStream.Position < Reader.BaseStream.Length
            Dim Param As New Parameter()
            Param.Name = ReadBVarChar(Reader).TrimStart("@"c)
            Param.Status = Reader.ReadByte()
            Param.TypeInfo = ReadTypeInfo(Reader)
            Param.Value = ReadValue(Reader, Param.TypeInfo)
            Parameters.Add(Param)
        Loop

        Dim Results As New Reply()
        Dim Status As Integer
        Try
            If Not Procedures.Run(Name, Parameters, Results, Status) Then
                WriteError(Writer, 2812, 62, "Could not find stored procedure '" & Name & "'.")
                Return
            End If
        Catch ex As Exception
            WriteError(Writer, 50000, 1, ex.Message)
            Return
        End Try

        Writer.Write(Results.ToArray())
        Writer.Write(CByte(&H79))
        Writer.Write(Status)
        For Ordinal As Integer = 0 To Parameters.Count - 1
            Dim Param As Parameter = Parameters(Ordinal)
            If (Param.Status And 1) <> 0 Then
                Writer.Write(CByte(&HAC))
                Writer.Write(CUShort(Ordinal))
                WriteBVarChar(Writer, "@" & Param.Name)
                Writer.Write(CByte(1))
                Writer.Write(0)
                Writer.Write(CUShort(0))
                Writer.Write(Param.TypeInfo)
                WriteValue(Writer, Param.TypeInfo, Param.Value)
            End If
        Next
        WriteDone(Writer, &HFE, 0, &HE0, 0)
    End Sub

    Private Sub WriteError(ByVal Writer As BinaryWriter, ByVal Number As Integer, ByVal State As Byte, ByVal Message As String)
        Dim Body As New MemoryStream()
        Dim Token As New BinaryWriter(Body)
        Token.Write(Number)
        Token.Write(State)
        Token.Write(CByte(16))
        Token.Write(CUShort(Message.Length))
        Token.Write(Encoding.Unicode.GetBytes(Message))
        WriteBVarChar(Token, "127.0.0.1")
        WriteBVarChar(Token, "")
        Token.Write(1)
        Writer.Write(CByte(&HAA))
        Writer.Write(CUShort(Body.Length))
        Writer.Write(Body.ToArray())
        WriteDone(Writer, &HFE, 2, &HE0, 0)
    End Sub

    Public Sub WriteDone(ByVal Writer As BinaryWriter, ByVal Token As Byte, ByVal Status As UShort, ByVal Command As UShort, ByVal Count As Long)
        Writer.Write(Token)
        Writer.Write(Status)
        Writer.Write(Command)
        Writer.Write(Count)
    End Sub

    Public Sub WriteBVarChar(ByVal Writer As BinaryWriter, ByVal Text As String)
        Writer.Write(CByte(Text.Length))
        Writer.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    Private Function ReadBVarChar(ByVal Reader As BinaryReader) As String
        Return Encoding.Unicode.GetString(Reader.ReadBytes(Reader.ReadByte() * 2))
    End Function

    Private Function IsText(ByVal TypeInfo As Byte()) As Boolean
        Return TypeInfo(0) = &HE7 OrElse TypeInfo(0) = &HEF OrElse TypeInfo(0) = &HA7 OrElse TypeInfo(0) = &HAF
    End Function

    ''' <summary>
    ''' The type byte and what follows it: a two-byte length and a collation for character types,
    ''' length, precision and scale for decimals, one length byte for the rest.
    ''' </summary>
    Private Function ReadTypeInfo(ByVal Reader As BinaryReader) As Byte()
        Dim Info As New List(Of Byte) From {Reader.ReadByte()}
        If IsText(Info.ToArray()) Then
            Info.AddRange(Reader.ReadBytes(7))
        ElseIf Info(0) = &H6A OrElse Info(0) = &H6C Then
            Info.AddRange(Reader.ReadBytes(3))
        Else
            Info.AddRange(Reader.ReadBytes(1))
        End If
        Return Info.ToArray()
    End Function

    ''' <summary>
    ''' Unicode types (NVARCHAR, NCHAR) have the 0x40 bit; VARCHAR and CHAR use the collation's code page.
    ''' </summary>
    Private Function TextEncoding(ByVal TypeInfo As Byte()) As Encoding
        Return If((TypeInfo(0) And &H40) <> 0, Encoding.Unicode, Ansi)
    End Function

    Private Function ReadValue(ByVal Reader As BinaryReader, ByVal TypeInfo As Byte()) As Object
        If IsText(TypeInfo) Then
            Dim Bytes As Byte()
            If BitConverter.ToUInt16(TypeInfo, 1) = UShort.MaxValue Then
                If Reader.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                Dim Data As New MemoryStream()
                Dim Chunk As Integer = Reader.ReadInt32()
                Do While Chunk > 0
                    Data.Write(Reader.ReadBytes(Chunk), 0, Chunk)
                    Chunk = Reader.ReadInt32()
                Loop
                Bytes = Data.ToArray()
            Else
                Dim Length As UShort = Reader.ReadUInt16()
                If Length = UShort.MaxValue Then Return DBNull.Value
                Bytes = Reader.ReadBytes(Length)
            End If
            Return TextEncoding(TypeInfo).GetString(Bytes)
        End If

        Dim Value As Byte() = Reader.ReadBytes(Reader.ReadByte())
        If Value.Length = 0 Then Return DBNull.Value
        Dim Padded(7) As Byte
        Select Case TypeInfo(0)
            Case &H26
                Array.Copy(Value, Padded, Value.Length)
                If Value.Length > 1 AndAlso Value(Value.Length - 1) >= &H80 Then
                    For Index As Integer = Value.Length To 7
                        Padded(Index) = &HFF
                    Next
                End If
                Return BitConverter.ToInt64(Padded, 0)
            Case &H68
                Return Value(0) <> 0
            Case &H6A, &H6C
                ' Only the low eight bytes of a decimal's magnitude are kept, so a value beyond a
                ' 64-bit integer loses its upper part, while SQL Server takes up to 38 digits.
                Array.Copy(Value, 1, Padded, 0, Math.Min(8, Value.Length - 1))
                Dim Number As Decimal = New Decimal(BitConverter.ToUInt64(Padded, 0)) / CDec(10 ^ TypeInfo(3))
                Return If(Value(0) = 0, -Number, Number)
            Case &H6F
                Return BaseDate.AddDays(BitConverter.ToInt32(Value, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(Value, 4) / 0.3))
            Case &H24
                Return New Guid(Value)
        End Select
        ' Types with no case above, such as floating-point numbers, reach the procedure as their
        ' raw bytes and not as converted values.
        Return Value
    End Function

    Public Sub WriteValue(ByVal Writer As BinaryWriter, ByVal TypeInfo As Byte(), ByVal Value As Object)
        Dim IsNull As Boolean = Value Is Nothing OrElse Value Is DBNull.Value
        If IsText(TypeInfo) Then
            Dim Bytes As Byte() = If(IsNull, Nothing, TextEncoding(TypeInfo).GetBytes(CStr(Value)))
            If BitConverter.ToUInt16(TypeInfo, 1) = UShort.MaxValue Then
                If IsNull Then
                    Writer.Write(ULong.MaxValue)
                Else
                    Writer.Write(CULng(Bytes.Length))
                    Writer.Write(Bytes.Length)
                    Writer.Write(Bytes)
                    Writer.Write(0)
                End If
            ElseIf IsNull Then
                Writer.Write(UShort.MaxValue)
            Else
                Writer.Write(CUShort(Bytes.Length))
                Writer.Write(Bytes)
            End If
            Return
        End If

        If IsNull Then
            Writer.Write(CByte(0))
            Return
        End If
        Dim Length As Byte = TypeInfo(1)
        Writer.Write(Length)
        Select Case TypeInfo(0)
            Case &H26
                Writer.Write(BitConverter.GetBytes(CLng(Value)), 0, Length)
            Case &H68
                Writer.Write(CBool(Value))
            Case &H6A, &H6C
                Writer.Write(CByte(If(CDec(Value) < 0, 0, 1)))
                Dim Magnitude(Length - 2) As Byte
                Array.Copy(BitConverter.GetBytes(CLng(Math.Truncate(Math.Abs(CDec(Value)) * CDec(10 ^ TypeInfo(3))))), Magnitude, Math.Min(8, Length - 1))
                Writer.Write(Magnitude)
            Case &H6F
                Dim Time As DateTime = CDate(Value)
                Writer.Write(CInt((Time.Date - BaseDate).TotalDays))
                Writer.Write(CUInt(Math.Round(Time.TimeOfDay.TotalMilliseconds * 0.3)))
            Case &H24
                Writer.Write(CType(Value, Guid).ToByteArray())
        End Select
    End Sub
End Module

Public Class Parameter
    Public Name As String
    Public Status As Byte
    Public TypeInfo As Byte()
    Public Value As Object
End Class

''' <summary>
''' What a procedure sends back before its return status: result sets and counts of rows affected.
''' </summary>
Public Class Reply
    Private ReadOnly Buffer As New MemoryStream()
    Private ReadOnly Writer As New BinaryWriter(Buffer)

    Public Sub Rows(ByVal Names As String(), ByVal Types As Byte()(), ByVal Values As List(Of Object()))
        Writer.Write(CByte(&H81))
        Writer.Write(CUShort(Names.Length))
        For Index As Integer = 0 To Names.Length - 1
            Writer.Write(0)
            Writer.Write(CUShort(1))
            Writer.Write(Types(Index))
            WriteBVarChar(Writer, Names(Index))
        Next
        For Each Row As Object() In Values
            Writer.Write(CByte(&HD1))
            For Index As Integer = 0 To Names.Length - 1
                WriteValue(Writer, Types(Index), Row(Index))
            Next
        Next
        WriteDone(Writer, &HFF, &H11, &HC1, Values.Count)
    End Sub

    Public Sub Affected(ByVal Command As UShort, ByVal Count As Long)
        WriteDone(Writer, &HFF, &H10, Command, Count)
    End Sub

    Public Function ToArray() As Byte()
        Return Buffer.ToArray()
    End Function
End Class
