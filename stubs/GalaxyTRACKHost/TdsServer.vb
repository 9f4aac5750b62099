' The stand-in host's SQL Server: the TDS protocol as Mono's SqlClient speaks it, on 127.0.0.1. Log-in
' is accepted without encryption; each SQL batch runs on the database file through Mono.Data.Sqlite
' and its rows (or its error) go back as TDS tokens.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Public Class TdsServer
    Private Const PRELOGIN As Byte = &H12, LOGIN7 As Byte = &H10, SQLBATCH As Byte = &H1, ATTENTION As Byte = &H6, REPLY As Byte = &H4
    Private Const MAX_PACKET As Integer = 4096
    ''' <summary>Latin1_General_CI_AS, the collation sent with the log-in and every text column.</summary>
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly mListener As TcpListener
    Private ReadOnly mConnectionString As String

    Public Sub New(ByVal DbFile As String, ByVal Port As Integer)
        mConnectionString = "Data Source=" & DbFile
        mListener = New TcpListener(IPAddress.Loopback, Port)
    End Sub

    Public Sub Start()
        mListener.Start()
        Dim Acceptor As New Threading.Thread(AddressOf AcceptClients) With {.IsBackground = True, .Name = "TDS listener"}
        Acceptor.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim Client As TcpClient = mListener.AcceptTcpClient()
                Dim Session As New Threading.Thread(Sub() Serve(Client)) With {.IsBackground = True, .Name = "TDS session"}
                Session.Start()
            Loop
        Catch ex As SocketException
            ' Stopped.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Using Stream As NetworkStream = Client.GetStream(), Db As New SqliteConnection(mConnectionString)
            Db.Open()
            Try
                Do
                    Dim PacketType As Byte
                    Dim Payload As Byte() = ReadMessage(Stream, PacketType)
                    If Payload Is Nothing Then Exit Do
                    Select Case PacketType
                        Case PRELOGIN : Send(Stream, PreLoginResponse())
                        ' Any LOGIN7 is answered with a successful log-in without reading the user
                        ' name or password it carries, where SQL Server checks them and answers a
                        ' refused log-in with an ERROR token instead of a LOGINACK.
                        Case LOGIN7 : Send(Stream, LoginResponse())
                        Case SQLBATCH : Send(Stream, RunBatch(Db, Payload))
                        Case ATTENTION : Send(Stream, Done(&H20, 0, 0))
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
        Client.Close()
    End Sub

    ''' <summary>A whole request: the payloads of its packets up to the end-of-message one.</summary>
    Private Shared Function ReadMessage(ByVal Stream As Stream, ByRef PacketType As Byte) As Byte()
        Dim Message As New MemoryStream()
        Do
            Dim Header As Byte() = ReadExactly(Stream, 8)
            If Header Is Nothing Then Return Nothing
            PacketType = Header(0)
            Dim Length As Integer = (CInt(Header(2)) << 8) Or Header(3)
            Dim Body As Byte() = ReadExactly(Stream, Length - 8)
            If Body Is Nothing Then Return Nothing
            Message.Write(Body, 0, Body.Length)
            If (Header(1) And 1) <> 0 Then Return Message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(ByVal Stream As Stream, ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Got As Integer = 0
        While Got < Count
            Dim N As Integer = Stream.Read(Buffer, Got, Count - Got)
            If N = 0 Then Return Nothing
            Got += N
        End While
        Return Buffer
    End Function

    ''' <summary>Splits a reply into packets, the last one marked end-of-message.</summary>
    Private Shared Sub Send(ByVal Stream As Stream, ByVal Payload As Byte())
        Dim Offset As Integer = 0
        Dim PacketId As Byte = 1
        Do
            Dim Size As Integer = Math.Min(MAX_PACKET - 8, Payload.Length - Offset)
            Dim IsLast As Boolean = Offset + Size >= Payload.Length
            Dim Packet(Size + 7) As Byte
            Packet(0) = REPLY
            Packet(1) = CByte(If(IsLast, 1, 0))
            Packet(2) = CByte((Size + 8) >> 8)
            Packet(3) = CByte((Size + 8) And &HFF)
            Packet(6) = PacketId
            Array.Copy(Payload, Offset, Packet, 8, Size)
            Stream.Write(Packet, 0, Packet.Length)
            Offset += Size
            PacketId = CByte((PacketId + 1) And &HFF)
            If IsLast Then Exit Do
        Loop
    End Sub

    ''' <summary>Version 15.0, and encryption not supported, so the log-in goes in the clear.</summary>
    Private Shared Function PreLoginResponse() As Byte()
        Dim Options As Byte()() = {New Byte() {15, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim W As New BinaryWriter(New MemoryStream())
        Dim Offset As Integer = Options.Length * 5 + 1
        For Token As Integer = 0 To Options.Length - 1
            W.Write(CByte(Token))
            W.Write(CByte(Offset >> 8)) : W.Write(CByte(Offset And &HFF))
            W.Write(CByte(0)) : W.Write(CByte(Options(Token).Length))
            Offset += Options(Token).Length
        Next
        W.Write(CByte(&HFF))
        For Each Data As Byte() In Options
            W.Write(Data)
        Next
        Return DirectCast(W.BaseStream, MemoryStream).ToArray()
    End Function

    Private Shared Function LoginResponse() As Byte()
        Dim W As New BinaryWriter(New MemoryStream())
        ' The current database is always reported as AIM_GalaxyTRACK, whatever database the log-in
        ' named, where SQL Server switches to the database that was asked for.
        W.Write(EnvChange(1, BVarChar("AIM_GalaxyTRACK"), BVarChar("master")))
        W.Write(EnvChange(7, BVarByte(Collation), BVarByte(New Byte() {})))
        W.Write(EnvChange(4, BVarChar(CStr(MAX_PACKET)), BVarChar(CStr(MAX_PACKET))))
        Dim Ack As New BinaryWriter(New MemoryStream())
        Ack.Write(CByte(1))                                ' SQL_TSQL
        Ack.Write(New Byte() {&H74, 0, 0, &H4})            ' TDS 7.4, high byte first
        Ack.Write(BVarChar("GalaxyTRACKHost"))
        Ack.Write(New Byte() {15, 0, 0, 0})
        W.Write(Token(&HAD, DirectCast(Ack.BaseStream, MemoryStream).ToArray()))
        W.Write(Done(0, 0, 0))
        Return DirectCast(W.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>Runs the batch's SQL (after its ALL_HEADERS) and returns its result sets, or its error.</summary>
    Private Shared Function RunBatch(ByVal Db As SqliteConnection, ByVal Payload As Byte()) As Byte()
        Dim HeadersLength As Integer = BitConverter.ToInt32(Payload, 0)
        Dim Sql As String = Encoding.Unicode.GetString(Payload, HeadersLength, Payload.Length - HeadersLength)
        Dim W As New BinaryWriter(New MemoryStream())
        Try
            ' The batch text is run by SQLite as it stands, so it is parsed as SQLite's SQL and
            ' not Transact-SQL; a statement SQL Server would accept can fail here and come back as
            ' the error below.
            Using Cmd As New SqliteCommand(Sql, Db), Reader As SqliteDataReader = Cmd.ExecuteReader()
                Dim Results As New List(Of Byte())
                Do
                    If Reader.FieldCount > 0 Then
                        Results.Add(ResultSet(Reader))
                    End If
                Loop While Reader.NextResult()
                For Each Result As Byte() In Results
                    W.Write(Result)
                Next
                If Results.Count = 0 Then W.Write(Done(&H10, 0, CULng(Math.Max(Reader.RecordsAffected, 0))))
            End Using
        Catch ex As SqliteException
            W.Write(ErrorToken(ex.Message))
            W.Write(Done(&H2, 0, 0))
        End Try
        Return DirectCast(W.BaseStream, MemoryStream).ToArray()
    End Function

    Private Enum Wire
        Int
        Bit
        Float
        DateTime
        Text
        Binary
    End Enum

    Private Shared Function WireType(ByVal T As Type) As Wire
        Select Case Type.GetTypeCode(T)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.UInt16, TypeCode.UInt32 : Return Wire.Int
            Case TypeCode.Boolean : Return Wire.Bit
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return Wire.Float
            Case TypeCode.DateTime : Return Wire.DateTime
        End Select
        Return If(T Is GetType(Byte()), Wire.Binary, Wire.Text)
    End Function

    ''' <summary>COLMETADATA, one ROW per row and a counted DONE.</summary>
    Private Shared Function ResultSet(ByVal Reader As SqliteDataReader) As Byte()
        Dim W As New BinaryWriter(New MemoryStream())
        Dim Types(Reader.FieldCount - 1) As Wire
        W.Write(CByte(&H81))
        W.Write(CUShort(Reader.FieldCount))
        For i As Integer = 0 To Reader.FieldCount - 1
            Types(i) = WireType(Reader.GetFieldType(i))
            W.Write(0UI)               ' user type
            W.Write(CUShort(1))        ' nullable
            Select Case Types(i)
                ' Column types follow what SQLite's reader reports. Every integer column goes out
                ' as an 8-byte int, every real or decimal column as an 8-byte float, and other
                ' text as nvarchar(max). SQL Server would send each column's declared type and
                ' size.
                Case Wire.Int : W.Write(New Byte() {&H26, 8})
                Case Wire.Bit : W.Write(New Byte() {&H68, 1})
                Case Wire.Float : W.Write(New Byte() {&H6D, 8})
                Case Wire.DateTime : W.Write(New Byte() {&H6F, 8})
                Case Wire.Text : W.Write(CByte(&HE7)) : W.Write(&HFFFFUS) : W.Write(Collation)
                Case Wire.Binary : W.Write(CByte(&HA5)) : W.Write(&HFFFFUS)
            End Select
            W.Write(BVarChar(Reader.GetName(i)))
        Next
        Dim Rows As ULong = 0
        While Reader.Read()
            Rows += 1UL
            W.Write(CByte(&HD1))
            For i As Integer = 0 To Reader.FieldCount - 1
                WriteValue(W, Types(i), If(Reader.IsDBNull(i), Nothing, Reader.GetValue(i)))
            Next
        End While
        ' This DONE never carries the DONE_MORE bit, even when another result set follows, where
        ' SQL Server sets it on every DONE in a batch but the last.
        W.Write(Done(&H10, &HC1, Rows))
        Return DirectCast(W.BaseStream, MemoryStream).ToArray()
    End Function

    Private Shared Sub WriteValue(ByVal W As BinaryWriter, ByVal Kind As Wire, ByVal Value As Object)
        If Kind = Wire.Text OrElse Kind = Wire.Binary Then
            If Value Is Nothing Then
                W.Write(ULong.MaxValue)      ' PLP NULL
                Return
            End If
            Dim Bytes As Byte() = If(Kind = Wire.Text, Encoding.Unicode.GetBytes(Convert.ToString(Value)), DirectCast(Value, Byte()))
            W.Write(CULng(Bytes.Length))
            If Bytes.Length > 0 Then
                W.Write(CUInt(Bytes.Length))
                W.Write(Bytes)
            End If
            W.Write(0UI)
            Return
        End If
        If Value Is Nothing Then
            W.Write(CByte(0))
            Return
        End If
        Select Case Kind
            Case Wire.Int : W.Write(CByte(8)) : W.Write(Convert.ToInt64(Value))
            Case Wire.Bit : W.Write(CByte(1)) : W.Write(CByte(If(Convert.ToBoolean(Value), 1, 0)))
            Case Wire.Float : W.Write(CByte(8)) : W.Write(Convert.ToDouble(Value))
            Case Wire.DateTime
                Dim Stamp As Date = Convert.ToDateTime(Value)
                W.Write(CByte(8))
                W.Write(CInt((Stamp.Date - New Date(1900, 1, 1)).TotalDays))
                W.Write(CUInt(Math.Round(Stamp.TimeOfDay.TotalMilliseconds * 0.3)))
        End Select
    End Sub

    Private Shared Function Done(ByVal Status As UShort, ByVal Command As UShort, ByVal Rows As ULong) As Byte()
        Dim W As New BinaryWriter(New MemoryStream())
        W.Write(CByte(&HFD))
        W.Write(Status)
        W.Write(Command)
        W.Write(Rows)
        Return DirectCast(W.BaseStream, MemoryStream).ToArray()
    End Function

    Private Shared Function ErrorToken(ByVal Message As String) As Byte()
        Dim W As New BinaryWriter(New MemoryStream())
        W.Write(50000)                 ' number
        W.Write(CByte(1))              ' state
        W.Write(CByte(16))             ' class
        W.Write(CUShort(Message.Length))
        W.Write(Encoding.Unicode.GetBytes(Message))
        W.Write(BVarChar("GalaxyTRACKHost"))
        W.Write(BVarChar(""))
        W.Write(1)                     ' line
        Return Token(&HAA, DirectCast(W.BaseStream, MemoryStream).ToArray())
    End Function

    Private Shared Function EnvChange(ByVal Type As Byte, ByVal NewValue As Byte(), ByVal OldValue As Byte()) As Byte()
        Return Token(&HE3, New Byte() {Type}.Concat(NewValue).Concat(OldValue).ToArray())
    End Function

    ''' <summary>A token with a 2-byte length before its data.</summary>
    Private Shared Function Token(ByVal Type As Byte, ByVal Data As Byte()) As Byte()
        Return New Byte() {Type, CByte(Data.Length And &HFF), CByte(Data.Length >> 8)}.Concat(Data).ToArray()
    End Function

    Private Shared Function BVarChar(ByVal Text As String) As Byte()
        Return New Byte() {CByte(Text.Length)}.Concat(Encoding.Unicode.GetBytes(Text)).ToArray()
    End Function

    Private Shared Function BVarByte(ByVal Data As Byte()) As Byte()
        Return New Byte() {CByte(Data.Length)}.Concat(Data).ToArray()
    End Function
End Class
