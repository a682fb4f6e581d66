' SqlServerStandIn: a stand-in for Microsoft SQL Server that speaks just enough TDS 7.4 (as Mono's
' System.Data.SqlClient sends it) for the DAL, and hands every stored-procedure call to MariaDB.
' Usage: SqlServerStandIn "<MariaDB connection string>" [port, default 1433]; listens on 127.0.0.1.
' Understood: PRELOGIN (never TLS), LOGIN7 (content ignored), RPC with int, nvarchar and varchar
' parameters, ATTENTION; anything else gets an error. Integer columns go back as INTN, every other
' column as NVARCHAR(MAX) text (invariant culture).
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MySqlConnector

Module SqlServerStandIn

    Private ConnStr As String
    ' Latin1_General_CI_AS: LCID 0x0409, flags 0xD0, version 0, sort id 52 (code page 1252).
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Class Param
        Public Name As String, Status, Type As Byte, MaxLen As Integer, Coll As Byte(), Value As Object
    End Class

    Sub Main(args As String())
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: SqlServerStandIn ""<MariaDB connection string>"" [port]")
            Environment.Exit(2)
        End If
        ConnStr = args(0)
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 1433))
        listener.Start()
        Console.WriteLine("SqlServerStandIn listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
            t.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    ' One client connection: answer each request message in turn until the client hangs up.
    Private Sub Serve(client As Object)
        Using tcp As TcpClient = client
            Dim s = tcp.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim msg = ReadMessage(s, type)
                    Dim w As New BinaryWriter(New MemoryStream)
                    Select Case type
                        Case &H12 : PreLogin(w)
                        Case &H10 : Login(w)
                        Case &H3 : Rpc(msg, w)
                        Case &H6 : Done(w, &HFD, &H20, 0, 0) ' attention acknowledged
                        Case Else
                            WriteError(w, 50000, "only stored procedures are supported", "")
                            Done(w, &HFD, 2, 0, 0)
                    End Select
                    Send(s, DirectCast(w.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
            End Try
        End Using
    End Sub

    ' A message is one or more packets: an 8-byte header (type, status, big-endian length, spid,
    ' packet id, window) and data; status bit 0x01 marks the last. Other status bits are ignored.
    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim msg As New MemoryStream, head(7) As Byte
        Do
            s.ReadExactly(head, 0, 8)
            type = head(0)
            Dim data(head(2) * 256 + head(3) - 9) As Byte
            s.ReadExactly(data, 0, data.Length)
            msg.Write(data, 0, data.Length)
        Loop Until (head(1) And 1) = 1
        Return msg.ToArray()
    End Function

    ' Every answer goes out as tabular-result packets (type 0x04) of at most 4096 bytes.
    Private Sub Send(s As Stream, data As Byte())
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(4088, data.Length - pos)
            Dim pkt(n + 7) As Byte
            pkt(0) = 4 : pkt(1) = If(pos + n = data.Length, 1, 0)
            pkt(2) = (n + 8) >> 8 : pkt(3) = (n + 8) And &HFF : pkt(6) = id And &HFF
            Array.Copy(data, pos, pkt, 8, n)
            s.Write(pkt, 0, pkt.Length)
            pos += n : id += 1
        Loop While pos < data.Length
    End Sub

    ' PRELOGIN answer: option table (token, big-endian offset and length), 0xFF, then the data:
    ' VERSION 15.0.2000.0, ENCRYPTION 2 (not supported, so no TLS), INSTOPT 0, THREADID, MARS 0.
    Private Sub PreLogin(w As BinaryWriter)
        w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                            15, 0, 7, &HD0, 0, 0, 2, 0})
        w.Write(Thread.CurrentThread.ManagedThreadId)
        w.Write(CByte(0))
    End Sub

    ' LOGIN7 answer: database, default collation, LOGINACK, packet size, DONE.
    Private Sub Login(w As BinaryWriter)
        Dim p = StartToken(w, &HE3)
        w.Write(CByte(1)) : BVar(w, New MySqlConnectionStringBuilder(ConnStr).Database) : BVar(w, "")
        EndToken(w, p)
        p = StartToken(w, &HE3)
        w.Write(New Byte() {7, 5}) : w.Write(Collation) : w.Write(CByte(0))
        EndToken(w, p)
        p = StartToken(w, &HAD)
        w.Write(New Byte() {1, &H74, 0, 0, 4}) ' interface T-SQL, TDS 7.4
        BVar(w, "SqlServerStandIn") : w.Write(New Byte() {15, 0, 7, &HD0})
        EndToken(w, p)
        p = StartToken(w, &HE3)
        w.Write(CByte(4)) : BVar(w, "4096") : BVar(w, "4096")
        EndToken(w, p)
        Done(w, &HFD, 0, 0, 0)
    End Sub

    ' RPC: ALL_HEADERS (skipped), procedure name, option flags, parameters. The procedure of the
    ' same name (schema dropped) runs on MariaDB; its result sets and output parameters come back.
    Private Sub Rpc(msg As Byte(), w As BinaryWriter)
        Dim proc = "", pars As New List(Of Param), mark = -1L
        Try
            Dim r As New BinaryReader(New MemoryStream(msg))
            r.BaseStream.Position = r.ReadUInt32()
            Dim len = r.ReadUInt16()
            proc = If(len = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(len * 2)))
            r.ReadUInt16()
            While r.BaseStream.Position < msg.Length
                Dim p As New Param With {.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)),
                                         .Status = r.ReadByte(), .Type = r.ReadByte()}
                Select Case p.Type
                    Case &H26 ' INTN
                        p.MaxLen = r.ReadByte()
                        Select Case r.ReadByte()
                            Case 1 : p.Value = r.ReadByte()
                            Case 2 : p.Value = r.ReadInt16()
                            Case 4 : p.Value = r.ReadInt32()
                            Case 8 : p.Value = r.ReadInt64()
                        End Select
                    Case &HE7, &HA7 ' NVARCHAR, VARCHAR
                        p.MaxLen = r.ReadUInt16() : p.Coll = r.ReadBytes(5)
                        Dim data = ReadText(r, p.MaxLen)
                        If data IsNot Nothing Then p.Value = If(p.Type = &HE7, Encoding.Unicode, Encoding.Latin1).GetString(data)
                    Case Else
                        Throw New NotSupportedException("unsupported parameter type 0x" & Hex(p.Type))
                End Select
                pars.Add(p)
            End While

            Dim affected As Integer
            Using con As New MySqlConnection(ConnStr),
                  cmd As New MySqlCommand(proc.Substring(proc.LastIndexOf("."c) + 1).Replace("[", "").Replace("]", ""), con)
                cmd.CommandType = CommandType.StoredProcedure
                For Each p In pars
                    cmd.Parameters.AddWithValue(p.Name.TrimStart("@"c), If(p.Value, DBNull.Value)).Direction =
                        If((p.Status And 1) = 1, ParameterDirection.InputOutput, ParameterDirection.Input)
                Next
                con.Open()
                Using rd = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount = 0 Then Continue Do
                        Dim n = rd.FieldCount, size(n - 1) As Integer, vals(n - 1) As Object, rows = 0L
                        w.Write(CByte(&H81)) : w.Write(CUShort(n))
                        For i = 0 To n - 1
                            Select Case Type.GetTypeCode(rd.GetFieldType(i))
                                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : size(i) = 4
                                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : size(i) = 8
                            End Select
                            w.Write(0) : w.Write(CUShort(9)) ' user type, flags: nullable
                            If size(i) > 0 Then
                                w.Write(CByte(&H26)) : w.Write(CByte(size(i))) ' INTN
                            Else
                                w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation) ' NVARCHAR(MAX)
                            End If
                            BVar(w, rd.GetName(i))
                        Next
                        While rd.Read()
                            rd.GetValues(vals)
                            w.Write(CByte(&HD1))
                            For i = 0 To n - 1
                                WriteValue(w, If(size(i) > 0, &H26, &HE7), If(size(i) > 0, size(i), &HFFFF), vals(i))
                            Next
                            rows += 1
                        End While
                        Done(w, &HFF, &H11, &HC1, rows) ' DONEINPROC: more, count; SELECT
                    Loop While rd.NextResult()
                    affected = rd.RecordsAffected
                End Using
                mark = w.BaseStream.Position
                w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS 0
                For i = 0 To pars.Count - 1
                    Dim p = pars(i)
                    If (p.Status And 1) = 0 Then Continue For
                    w.Write(CByte(&HAC)) : w.Write(CUShort(i)) : BVar(w, p.Name)
                    w.Write(CByte(1)) : w.Write(0) : w.Write(CUShort(0)) : w.Write(p.Type)
                    If p.Type = &H26 Then w.Write(CByte(p.MaxLen)) Else w.Write(CUShort(p.MaxLen)) : w.Write(p.Coll)
                    WriteValue(w, p.Type, p.MaxLen, cmd.Parameters(i).Value)
                Next
            End Using
            Done(w, &HFE, If(affected >= 0, &H10, 0), &HE0, Math.Max(affected, 0))
        Catch ex As Exception
            If mark >= 0 Then w.BaseStream.SetLength(mark) : w.BaseStream.Position = mark
            WriteError(w, If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000), ex.Message, proc)
            Done(w, &HFE, 2, &HE0, 0)
        End Try
    End Sub

    ' A text value: USHORT length (0xFFFF null) and bytes, or PLP when the maximum length is 0xFFFF.
    Private Function ReadText(r As BinaryReader, maxLen As Integer) As Byte()
        If maxLen <> &HFFFF Then
            Dim len = r.ReadUInt16()
            Return If(len = &HFFFF, Nothing, r.ReadBytes(len))
        End If
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    ' A value as INTN of maxLen bytes, or as NVARCHAR/VARCHAR text (PLP when maxLen is 0xFFFF).
    Private Sub WriteValue(w As BinaryWriter, type As Byte, maxLen As Integer, v As Object)
        Dim isNull = v Is Nothing OrElse v Is DBNull.Value
        If type = &H26 Then
            If isNull Then w.Write(CByte(0)) : Return
            w.Write(CByte(maxLen))
            Select Case maxLen
                Case 1 : w.Write(Convert.ToByte(v))
                Case 2 : w.Write(Convert.ToInt16(v))
                Case 4 : w.Write(Convert.ToInt32(v))
                Case Else : w.Write(Convert.ToInt64(v))
            End Select
        ElseIf isNull Then
            If maxLen = &HFFFF Then w.Write(ULong.MaxValue) Else w.Write(UShort.MaxValue)
        Else
            Dim text = Convert.ToString(v, CultureInfo.InvariantCulture)
            Dim data = If(type = &HE7, Encoding.Unicode, Encoding.Latin1).GetBytes(text)
            If maxLen <> &HFFFF Then
                w.Write(CUShort(data.Length)) : w.Write(data)
            Else
                w.Write(CULng(data.Length))
                If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                w.Write(0)
            End If
        End If
    End Sub

    ' ERROR token: number, state 1, class 16 (the client raises SqlException), message, server, proc, line.
    Private Sub WriteError(w As BinaryWriter, number As Integer, message As String, proc As String)
        Dim p = StartToken(w, &HAA)
        w.Write(number) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        BVar(w, "SqlServerStandIn") : BVar(w, proc) : w.Write(0)
        EndToken(w, p)
    End Sub

    ' DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF): status, current command, 8-byte row count.
    Private Sub Done(w As BinaryWriter, token As Byte, status As Integer, curCmd As Integer, rows As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(rows)
    End Sub

    ' B_VARCHAR: length in characters as one byte, then UCS-2.
    Private Sub BVar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' Tokens with a USHORT length: write the token and a place for the length, patched by EndToken.
    Private Function StartToken(w As BinaryWriter, token As Byte) As Long
        w.Write(token) : w.Write(CUShort(0))
        Return w.BaseStream.Position
    End Function

    Private Sub EndToken(w As BinaryWriter, start As Long)
        Dim e = w.BaseStream.Position
        w.BaseStream.Position = start - 2 : w.Write(CUShort(e - start)) : w.BaseStream.Position = e
    End Sub

End Module
