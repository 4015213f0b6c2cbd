' Stand-in for SQL Server: listens on 127.0.0.1 and speaks as much TDS as the project's SqlClient
' calls need (PRELOGIN without encryption, LOGIN7 with any login, RPC requests by procedure name),
' each connection on its own thread. The procedures themselves are in Procedures.vb.
' Usage: mono bin/SqlServer.exe <port> <data folder> <config.tsv>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Tds
    Private Class TypeInfo
        Public Id As Byte
        Public Size As Integer
        Public Columns As List(Of TypeInfo)
    End Class

    Sub Main(args As String())
        Procedures.DataFolder = args(1)
        Procedures.ConfigFile = args(2)
        Directory.CreateDirectory(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                While message IsNot Nothing
                    Select Case type
                        Case &H12 : Send(stream, PreloginReply())
                        Case &H10 : Send(stream, LoginReply())
                        Case &H3 : Send(stream, RpcReply(message))
                        Case &H6 : Send(stream, Done(&HFD, &H20, 0))
                        ' Only PRELOGIN, LOGIN7, RPC and attention are handled. A SQL batch (type
                        ' 1) gets this error, where SQL Server would run it.
                        Case Else : Send(stream, ErrorReply(0, "Unsupported request type " & type))
                    End Select
                    message = ReadMessage(stream, type)
                End While
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' A message may span several packets; the last one has the end-of-message status bit.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            Dim part(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(stream, part) Then Return Nothing
            body.Write(part, 0, part.Length)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Function ReadFull(stream As Stream, buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ' Replies go out as tabular-result packets of at most 4096 bytes.
    Private Sub Send(stream As Stream, payload As Byte())
        Dim pos As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim n As Integer = Math.Min(4088, payload.Length - pos)
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(pos + n = payload.Length, 1, 0)
            packet(2) = (n + 8) >> 8
            packet(3) = (n + 8) And 255
            ' Bytes 4 and 5, the session id, stay 0, where SQL Server puts the connection's SPID
            ' in every reply packet.
            packet(6) = packetId And 255
            Array.Copy(payload, pos, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            pos += n
            packetId += 1
        Loop Until pos = payload.Length
    End Sub

    ' Options VERSION, ENCRYPTION (2: not supported, so nothing is encrypted), INSTOPT and MARS.
    Private Function PreloginReply() As Byte()
        Return New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                           15, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    Private Function LoginReply() As Byte()
        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m, Encoding.Unicode)
        Const server As String = "SqlServerStandIn"
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + 2 * server.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarChar(w, server)
        w.Write(New Byte() {15, 0, 0, 0})
        ' Environment changes: the default collation (Latin1_General_CI_AS), which string
        ' parameters are written with, and the packet size of 4096 that Send uses.
        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        ' No database or language change is sent, and the database named in LOGIN7 is never looked
        ' at; SQL Server reports both in its login reply.
        w.Write(New Byte() {&HE3, 19, 0, 4})
        WriteBVarChar(w, "4096")
        WriteBVarChar(w, "4096")
        w.Write(Done(&HFD, 0, 0))
        Return m.ToArray()
    End Function

    Private Function RpcReply(message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        Dim name As String = ""
        Try
            r.ReadBytes(r.ReadInt32() - 4)
            Dim nameLength As Integer = r.ReadUInt16()
            If nameLength = &HFFFF Then Return ErrorReply(2812, "Procedure ids are not supported.")
            name = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
            r.ReadUInt16()
            Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim argName As String = ReadBVarChar(r)
                ' The parameter's status byte is skipped, so output parameters are treated as
                ' inputs and never sent back, where SQL Server returns their values as RETURNVALUE
                ' tokens.
                r.ReadByte()
                args(argName) = ReadValue(r, ReadType(r))
            End While
            Dim m As New MemoryStream
            Dim w As New BinaryWriter(m, Encoding.Unicode)
            Dim table As DataTable = Procedures.Run(name, args)
            If table IsNot Nothing Then
                WriteTable(w, table)
                w.Write(Done(&HFF, &H11, table.Rows.Count))
            End If
            w.Write(CByte(&H79))
            ' The return status is always 0, not the value a procedure would return on SQL Server.
            w.Write(0)
            w.Write(Done(&HFE, 0, 0))
            Return m.ToArray()
        Catch ex As ProcedureException
            Return ErrorReply(ex.Number, ex.Message, name)
        Catch ex As Exception
            Return ErrorReply(50000, ex.Message, name)
        End Try
    End Function

    Private Function ReadType(r As BinaryReader) As TypeInfo
        Dim t As New TypeInfo With {.Id = r.ReadByte()}
        Select Case t.Id
            Case &H26, &H6F ' INTN, DATETIMN
                t.Size = r.ReadByte()
            Case &HA7, &HE7 ' VARCHAR, NVARCHAR; 0xFFFF means (max), sent in chunks
                t.Size = r.ReadUInt16()
                r.ReadBytes(5)
            Case &HF3 ' table-valued parameter
                ReadBVarChar(r)
                ReadBVarChar(r)
                ReadBVarChar(r)
                t.Columns = New List(Of TypeInfo)
                Dim count As Integer = r.ReadUInt16()
                If count = &HFFFF Then count = 0
                For i As Integer = 1 To count
                    r.ReadBytes(6)
                    t.Columns.Add(ReadType(r))
                    ReadBVarChar(r)
                Next
                Dim token As Byte = r.ReadByte()
                While token <> 0
                    Dim entries As Integer = r.ReadUInt16()
                    r.ReadBytes(entries * If(token = &H10, 3, 2))
                    token = r.ReadByte()
                End While
            ' Parameters of any other TDS type, such as bit, decimal, float or varbinary, are
            ' refused with error 206, though SQL Server accepts them.
            Case Else
                Throw New ProcedureException(206, "Unsupported parameter type 0x" & Hex(t.Id) & ".")
        End Select
        Return t
    End Function

    Private Function ReadValue(r As BinaryReader, t As TypeInfo) As Object
        Select Case t.Id
            Case &H26
                Select Case r.ReadByte()
                    Case 1 : Return CInt(r.ReadByte())
                    Case 2 : Return CInt(r.ReadInt16())
                    Case 4 : Return r.ReadInt32()
                    Case 8 : Return r.ReadInt64()
                End Select
                Return Nothing
            Case &H6F
                If r.ReadByte() = 0 Then Return Nothing
                Dim days As Integer = r.ReadInt32()
                Return New Date(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3))
            Case &HA7, &HE7
                Dim bytes As Byte()
                If t.Size = &HFFFF Then
                    bytes = ReadChunks(r)
                Else
                    Dim length As Integer = r.ReadUInt16()
                    bytes = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If bytes Is Nothing Then Return Nothing
                ' VARCHAR bytes are decoded as UTF-8, while SQL Server reads them in the code page
                ' of their collation, so non-ASCII text can come out differently.
                Return If(t.Id = &HE7, Encoding.Unicode, Encoding.UTF8).GetString(bytes)
            Case Else
                Dim rows As New List(Of Object())
                While r.ReadByte() = 1
                    rows.Add(t.Columns.Select(Function(c) ReadValue(r, c)).ToArray())
                End While
                Return rows
        End Select
    End Function

    Private Function ReadChunks(r As BinaryReader) As Byte()
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim m As New MemoryStream
        Dim length As Integer = r.ReadInt32()
        While length > 0
            m.Write(r.ReadBytes(length), 0, length)
            length = r.ReadInt32()
        End While
        Return m.ToArray()
    End Function

    ' Columns go out as INTN, DATETIMN or NVARCHAR(4000), all nullable.
    Private Sub WriteTable(w As BinaryWriter, table As DataTable)
        w.Write(CByte(&H81))
        w.Write(CUShort(table.Columns.Count))
        For Each column As DataColumn In table.Columns
            w.Write(0)
            w.Write(CUShort(1))
            If column.DataType Is GetType(Integer) Then
                w.Write(New Byte() {&H26, 4})
            ElseIf column.DataType Is GetType(Date) Then
                w.Write(New Byte() {&H6F, 8})
            Else
                w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            WriteBVarChar(w, column.ColumnName)
        Next
        For Each row As DataRow In table.Rows
            w.Write(CByte(&HD1))
            For Each column As DataColumn In table.Columns
                Dim value As Object = row(column)
                If column.DataType Is GetType(Integer) Then
                    If IsDBNull(value) Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(CInt(value))
                ElseIf column.DataType Is GetType(Date) Then
                    If IsDBNull(value) Then
                        w.Write(CByte(0))
                    Else
                        Dim since As TimeSpan = CDate(value) - New Date(1900, 1, 1)
                        w.Write(CByte(8))
                        w.Write(CInt(Math.Floor(since.TotalDays)))
                        w.Write(CUInt(Math.Round((since.TotalMilliseconds Mod 86400000) * 3 / 10)))
                    End If
                ElseIf IsDBNull(value) Then
                    w.Write(UShort.MaxValue)
                Else
                    Dim bytes As Byte() = Encoding.Unicode.GetBytes(CStr(value))
                    w.Write(CUShort(bytes.Length))
                    w.Write(bytes)
                End If
            Next
        Next
    End Sub

    Private Function ErrorReply(number As Integer, text As String, Optional procedure As String = "") As Byte()
        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m, Encoding.Unicode)
        Const server As String = "SqlServerStandIn"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + procedure.Length * 2 + 4))
        w.Write(number)
        ' State is always 1, severity class always 16 and the line number below always 1, whatever
        ' the error; SQL Server sends each message's own values.
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
        WriteBVarChar(w, server)
        WriteBVarChar(w, procedure)
        w.Write(1)
        w.Write(Done(&HFE, 2, 0))
        Return m.ToArray()
    End Function

    Private Function Done(token As Byte, status As Integer, rows As Long) As Byte()
        Dim bytes(12) As Byte
        bytes(0) = token
        bytes(1) = status
        BitConverter.GetBytes(rows).CopyTo(bytes, 5)
        Return bytes
    End Function

    Private Function ReadBVarChar(r As BinaryReader) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
    End Function

    Private Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Module
