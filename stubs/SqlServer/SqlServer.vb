' A stand-in for Microsoft SQL Server, which can't be had on these machines. It listens on
' 127.0.0.1, speaks enough TDS for SqlClient to log in and run batches, and keeps one database
' in SQLite (see Database.vb), loaded from a SQL script.
'
'   mono SqlServerStandIn.exe <port> <login> <password> <script.sql>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Serves SQL Server's TDS protocol on loopback from one shared Database. Each accepted client gets
''' a background thread that answers prelogin, then login, then SQL batches, and each reply is sent
''' split into packets.
''' </summary>
Module SqlServer

    ''' <summary>
    ''' This size is fixed and echoed back in the login as both the old and the new packet size,
    ''' whatever size the client asks for, whereas SQL Server grants the size requested.
    ''' </summary>
    Private Const PACKET_SIZE As Integer = 4096
    Private Const SERVER_NAME As String = "SqlServerStandIn"

    Private _login As String
    Private _password As String
    Private _database As Database

    Sub Main(ByVal args() As String)
        If args.Length < 4 Then
            Console.WriteLine("Usage: SqlServerStandIn.exe <port> <login> <password> <script.sql>")
            Environment.Exit(2)
        End If
        _login = args(1)
        _password = args(2)
        _database = New Database(args(3))

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Serving database " & _database.Name & " on 127.0.0.1," & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Answers one connection's messages until the client closes it.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Integer
                    Dim payload As Byte() = ReadMessage(stream, type)
                    If payload Is Nothing Then Exit Do
                    Select Case type
                        Case &H12
                            SendMessage(stream, PreloginReply())
                        Case &H10
                            Dim reply As New MemoryStream
                            Dim accepted As Boolean = Login(payload, reply)
                            SendMessage(stream, reply.ToArray())
                            If Not accepted Then Exit Do
                        Case &H1
                            Dim headers As Integer = BitConverter.ToInt32(payload, 0)
                            Dim sql As String = Encoding.Unicode.GetString(payload, headers, payload.Length - headers)
                            SendMessage(stream, BatchReply(sql))
                        ' Remote procedure calls and every other message type get an error here,
                        ' where SQL Server would execute them. So SqlClient commands that carry
                        ' parameters, which it sends as such calls, fail against this stub.
                        Case Else
                            Dim reply As New MemoryStream
                            WriteError(reply, 40000, "The stand-in does not take TDS messages of type " & type & ".")
                            SendMessage(stream, reply.ToArray())
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the packets of one message and returns their joined payloads, or Nothing at the end
    ''' of the stream.
    ''' </summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Integer) As Byte()
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header, 8) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body, body.Length) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte(), ByVal count As Integer) As Boolean
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a reply in packets of at most PACKET_SIZE bytes, the last one marked as such.
    ''' </summary>
    Private Sub SendMessage(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(PACKET_SIZE - 8, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) \ 256)
            packet(3) = CByte((size + 8) Mod 256)
            packet(6) = CByte(packetId Mod 256)
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' VERSION 10.0.1600 and ENCRYPTION not supported, so the login comes in the clear.
    ''' </summary>
    Private Function PreloginReply() As Byte()
        Return New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, &HA, 0, 6, &H40, 0, 0, 2}
    End Function

    ''' <summary>
    ''' Checks LOGIN7's user, password and database, and writes the acknowledgement or the refusal.
    ''' </summary>
    Private Function Login(ByVal payload As Byte(), ByVal reply As Stream) As Boolean
        Dim user As String = LoginField(payload, 40)
        Dim password As Byte() = Encoding.Unicode.GetBytes(LoginField(payload, 44))
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = password(i) Xor &HA5
            password(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim database As String = LoginField(payload, 68)

        If user <> _login OrElse Encoding.Unicode.GetString(password) <> _password Then
            WriteError(reply, 18456, "Login failed for user '" & user & "'.", 14)
            Return False
        End If
        If database <> "" AndAlso Not String.Equals(database, _database.Name, StringComparison.OrdinalIgnoreCase) Then
            WriteError(reply, 4060, "Cannot open database """ & database & """ requested by the login. The login failed.", 11)
            Return False
        End If

        Dim w As New BinaryWriter(reply, Encoding.Unicode)
        w.Write(CByte(&HAD))
        w.Write(CShort(1 + 4 + 1 + SERVER_NAME.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarChar(w, SERVER_NAME)
        w.Write(New Byte() {&HA, 0, 6, &H40})
        WriteEnvChange(w, 1, _database.Name, "master")
        WriteEnvChange(w, 4, PACKET_SIZE.ToString(), PACKET_SIZE.ToString())
        WriteDone(w, 0, 0, 0)
        Return True
    End Function

    ''' <summary>
    ''' A LOGIN7 string: its offset and length in characters stand at the given place.
    ''' </summary>
    Private Function LoginField(ByVal payload As Byte(), ByVal place As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(payload, place)
        Dim length As Integer = BitConverter.ToUInt16(payload, place + 2)
        Return Encoding.Unicode.GetString(payload, offset, length * 2)
    End Function

    ''' <summary>
    ''' Result sets as COLMETADATA, ROWs and DONE; a failure anywhere as one ERROR.
    ''' </summary>
    Private Function BatchReply(ByVal sql As String) As Byte()
        Dim reply As New MemoryStream
        Try
            Dim results As List(Of ResultSet) = _database.Execute(sql)
            Dim w As New BinaryWriter(reply, Encoding.Unicode)
            If results.Count = 0 Then WriteDone(w, 0, 0, 0)
            For r As Integer = 0 To results.Count - 1
                Dim result As ResultSet = results(r)
                w.Write(CByte(&H81))
                w.Write(CShort(result.Names.Count))
                For c As Integer = 0 To result.Names.Count - 1
                    w.Write(0)
                    w.Write(CShort(1))
                    WriteTypeInfo(w, result.Types(c))
                    WriteBVarChar(w, result.Names(c))
                Next
                For Each row As Object() In result.Rows
                    w.Write(CByte(&HD1))
                    For c As Integer = 0 To row.Length - 1
                        WriteValue(w, result.Types(c), row(c))
                    Next
                Next
                WriteDone(w, If(r < results.Count - 1, &H11, &H10), &HC1, result.Rows.Count)
            Next
        Catch ex As Exception
            reply = New MemoryStream
            ' Every failure becomes error 50000 carrying the SQLite message, where SQL Server
            ' would report the error's own number and text.
            WriteError(reply, 50000, ex.Message)
        End Try
        Return reply.ToArray()
    End Function

    Private Sub WriteTypeInfo(ByVal w As BinaryWriter, ByVal type As String)
        Select Case type
            Case "int" : w.Write(New Byte() {&H26, 4})
            Case "bigint" : w.Write(New Byte() {&H26, 8})
            Case "bit" : w.Write(New Byte() {&H68, 1})
            ' Decimal, numeric and money columns arrive as float through Database's type mapping,
            ' where SQL Server sends them with their own types.
            Case "float" : w.Write(New Byte() {&H6D, 8})
            Case "datetime" : w.Write(New Byte() {&H6F, 8})
            Case "uniqueidentifier" : w.Write(New Byte() {&H24, 16})
            Case "varbinary"
                w.Write(CByte(&HA5))
                w.Write(CShort(8000))
            Case Else
                w.Write(CByte(&HE7))
                w.Write(CShort(8000))
                w.Write(New Byte() {9, 4, &HD0, 0, &H34})
        End Select
    End Sub

    Private Sub WriteValue(ByVal w As BinaryWriter, ByVal type As String, ByVal value As Object)
        If value Is Nothing OrElse IsDBNull(value) Then
            If type = "nvarchar" OrElse type = "varbinary" Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
            Return
        End If
        Select Case type
            Case "int"
                w.Write(CByte(4))
                w.Write(CInt(value))
            Case "bigint"
                w.Write(CByte(8))
                w.Write(CLng(value))
            Case "bit"
                w.Write(CByte(1))
                w.Write(CByte(If(CBool(value), 1, 0)))
            Case "float"
                w.Write(CByte(8))
                w.Write(CDbl(value))
            Case "datetime"
                Dim moment As DateTime = CDate(value)
                w.Write(CByte(8))
                w.Write((moment.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CUInt(Math.Round(moment.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)))
            Case "uniqueidentifier"
                w.Write(CByte(16))
                w.Write(CType(value, Guid).ToByteArray())
            Case "varbinary"
                Dim bytes As Byte() = CType(value, Byte())
                ' Values over 8000 bytes are refused, whereas SQL Server streams longer
                ' varbinary(max) and nvarchar(max) values.
                If bytes.Length > 8000 Then Throw New InvalidDataException("The stand-in serves at most 8000 bytes a value.")
                w.Write(CUShort(bytes.Length))
                w.Write(bytes)
            Case Else
                Dim bytes As Byte() = Encoding.Unicode.GetBytes(CStr(value))
                If bytes.Length > 8000 Then Throw New InvalidDataException("The stand-in serves at most 4000 characters a value.")
                w.Write(CUShort(bytes.Length))
                w.Write(bytes)
        End Select
    End Sub

    Private Sub WriteError(ByVal reply As Stream, ByVal number As Integer, ByVal message As String, Optional ByVal severity As Byte = 16)
        Dim w As New BinaryWriter(reply, Encoding.Unicode)
        w.Write(CByte(&HAA))
        w.Write(CShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + SERVER_NAME.Length * 2 + 1 + 4))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(severity)
        w.Write(CShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(w, SERVER_NAME)
        WriteBVarChar(w, "")
        w.Write(1)
        WriteDone(w, 2, 0, 0)
    End Sub

    Private Sub WriteEnvChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CShort(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2))
        w.Write(type)
        WriteBVarChar(w, newValue)
        WriteBVarChar(w, oldValue)
    End Sub

    Private Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(CShort(status))
        w.Write(CShort(command))
        w.Write(count)
    End Sub

End Module
