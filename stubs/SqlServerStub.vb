' Stand-in for SQL Server, which can't be had here: a small TDS server on 127.0.0.1:1433 that speaks
' only what the site's SqlClient sends (pre-login, login, SQL batch, sp_executesql RPC) and runs each
' statement in SQLite. Usage: mono SqlServerStub.exe <schema script> <database file>
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Module SqlServerStub
    ' SQL collation Latin1 (code page 1252), sent at login and with every NVARCHAR column.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private db As SqliteConnection

    Sub Main(args As String())
        Dim isNew = Not File.Exists(args(1))
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        ' Attached as dbo, so that dbo.RSVP names the table as it does in SQL Server.
        Using attach As New SqliteCommand("ATTACH @file AS dbo", db)
            attach.Parameters.AddWithValue("@file", args(1))
            attach.ExecuteNonQuery()
        End Using
        If isNew Then Execute(File.ReadAllText(args(0)), New Dictionary(Of String, Object))
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Serve(client.GetStream()))
            session.Start()
        Loop
    End Sub

    Private Sub Serve(s As NetworkStream)
        Try
            Do
                Dim type As Byte
                Dim r As New BinaryReader(New MemoryStream(ReadMessage(s, type)), Encoding.Unicode)
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION and ENCRYPTION = 2 (not supported)
                        Send(s, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: any login is taken
                        Dim w As New BinaryWriter(New MemoryStream())
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                        w.Write(New Byte() {&HAD, 18, 0, 1, &H74, 0, 0, 4}) : WriteName(w, "stub") : w.Write(&H10)
                        Done(w, 0, 0)
                        Send(s, CType(w.BaseStream, MemoryStream).ToArray())
                    Case &H1, &H3 ' SQL batch, RPC
                        r.BaseStream.Position = r.ReadInt32() ' past ALL_HEADERS
                        Dim values As New Dictionary(Of String, Object)
                        Dim sql As String
                        If type = &H1 Then
                            sql = New String(r.ReadChars(CInt(r.BaseStream.Length - r.BaseStream.Position) \ 2))
                        Else
                            r.ReadBytes(6) ' 0xFFFF, proc id 10 (sp_executesql), option flags
                            ReadName(r) : sql = ReadValue(r)
                            ReadName(r) : ReadValue(r) ' @params: the declarations
                            While r.BaseStream.Position < r.BaseStream.Length
                                Dim name = ReadName(r)
                                values(name) = ReadValue(r)
                            End While
                        End If
                        Send(s, Execute(sql, values))
                End Select
            Loop
        Catch ex As IOException
        End Try
        s.Close()
    End Sub

    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header As Byte()
        Do
            header = ReadFull(s, 8)
            type = header(0)
            message.Write(ReadFull(s, header(2) * 256 + header(3) - 8), 0, header(2) * 256 + header(3) - 8)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFull(s As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = s.Read(buffer, done, count - done)
            If n = 0 Then Throw New EndOfStreamException()
            done += n
        End While
        Return buffer
    End Function

    ' Replies go out in packets of at most 4096 bytes, the packet size the site asks for.
    Private Sub Send(s As Stream, data As Byte())
        Dim offset = 0
        Dim id = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            s.Write(New Byte() {4, If(last, 1, 0), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, CByte(id Mod 256), 0}, 0, 8)
            s.Write(data, offset, size)
            offset += size : id += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Function ReadName(r As BinaryReader) As String
        Dim name = New String(r.ReadChars(r.ReadByte()))
        r.ReadByte() ' status flags
        Return name
    End Function

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26 ' INTN
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &HE7, &HA7 ' NVARCHAR, BIGVARCHAR (code page 1252)
                r.ReadBytes(7)
                Dim length = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return If(type = &HE7, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(r.ReadBytes(length))
            Case &H6F ' DATETIMN: days since 1900 and ticks of 1/300 s
                r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() * 10 / 3)
        End Select
        Throw New NotSupportedException("TDS type " & type)
    End Function

    ' Runs one statement; the reply is its result set as NVARCHAR columns and a row count, or an error.
    Private Function Execute(sql As String, values As Dictionary(Of String, Object)) As Byte()
        Dim o As New MemoryStream()
        Dim w As New BinaryWriter(o)
        SyncLock db
            Try
                Using cmd As New SqliteCommand(sql.Replace("ISNULL(", "IFNULL("), db)
                    For Each v In values
                        cmd.Parameters.AddWithValue(v.Key, v.Value)
                    Next
                    Using rd = cmd.ExecuteReader()
                        Dim rows = 0
                        If rd.FieldCount > 0 Then
                            w.Write(CByte(&H81)) : w.Write(CUShort(rd.FieldCount))
                            For i = 0 To rd.FieldCount - 1
                                w.Write(0) : w.Write(CUShort(1)) : w.Write(CByte(&HE7)) : w.Write(CUShort(8000))
                                w.Write(Collation) : WriteName(w, rd.GetName(i))
                            Next
                            While rd.Read()
                                w.Write(CByte(&HD1))
                                For i = 0 To rd.FieldCount - 1
                                    If rd.IsDBNull(i) Then w.Write(&HFFFFUS) : Continue For
                                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(rd.GetValue(i), CultureInfo.InvariantCulture))
                                    w.Write(CUShort(text.Length)) : w.Write(text)
                                Next
                                rows += 1
                            End While
                        Else
                            rows = rd.RecordsAffected
                        End If
                        Done(w, &H10, rows)
                    End Using
                End Using
            Catch ex As Exception
                o.SetLength(0)
                Dim text = Encoding.Unicode.GetBytes(ex.Message)
                w.Write(CByte(&HAA)) : w.Write(CUShort(14 + text.Length))
                w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                w.Write(CUShort(ex.Message.Length)) : w.Write(text) : w.Write(CUShort(0)) : w.Write(0)
                Done(w, 2, 0)
            End Try
        End SyncLock
        Return o.ToArray()
    End Function

    Private Sub WriteName(w As BinaryWriter, name As String)
        w.Write(CByte(name.Length)) : w.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Sub Done(w As BinaryWriter, status As UShort, rows As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub
End Module
