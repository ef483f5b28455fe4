' Stand-in for SQL Server, which can't be had here: a small TDS server on 127.0.0.1:1433 that speaks
' only what the site's SqlClient sends (pre-login, login, SQL batch, sp_executesql RPC) and runs each
' statement in SQLite. Usage: mono SqlServerStub.exe <schema script> <database file>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Module SqlServerStub
    ' SQL collation Latin1 (code page 1252), sent at login and with each column.
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private db As SqliteConnection

    Sub Main(args As String())
        Dim isNew = Not File.Exists(args(1))
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        ' Attached as dbo, so that dbo.RSVP names the table.
        Dim attach As New SqliteCommand("ATTACH @file AS dbo", db)
        attach.Parameters.AddWithValue("@file", args(1))
        attach.ExecuteNonQuery()
        If isNew Then Call New SqliteCommand(File.ReadAllText(args(0)), db).ExecuteNonQuery()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client.GetStream())).Start()
        Loop
    End Sub

    Private Sub Serve(s As NetworkStream)
        Dim net As New BinaryReader(s)
        Try
            Do
                Dim message As New MemoryStream(), header As Byte()
                Do ' a message may span packets; status bit 0 marks the last
                    header = net.ReadBytes(8)
                    Dim body = net.ReadBytes(header(2) * 256 + header(3) - 8)
                    message.Write(body, 0, body.Length)
                Loop Until (header(1) And 1) = 1
                message.Position = 0
                Dim r As New BinaryReader(message, Encoding.Unicode)
                Dim reply As New MemoryStream(), w As New BinaryWriter(reply)
                Select Case header(0)
                    Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION = 2 (not supported)
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: any login is taken
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                        w.Write(New Byte() {&HAD, 18, 0, 1, &H74, 0, 0, 4}) : WriteName(w, "stub") : w.Write(&H10)
                        Done(w, 0, 0)
                    Case &H1, &H3 ' SQL batch, RPC
                        message.Position = r.ReadInt32() ' past ALL_HEADERS
                        Dim cmd As New SqliteCommand(db)
                        If header(0) = &H1 Then
                            cmd.CommandText = New String(r.ReadChars(CInt(message.Length - message.Position) \ 2))
                        Else
                            r.ReadBytes(6) ' 0xFFFF, proc id 10 (sp_executesql), option flags
                            ReadName(r) : cmd.CommandText = ReadValue(r)
                            ReadName(r) : ReadValue(r) ' @params: the declarations
                            While message.Position < message.Length
                                cmd.Parameters.AddWithValue(ReadName(r), ReadValue(r))
                            End While
                        End If
                        cmd.CommandText = cmd.CommandText.Replace("ISNULL(", "IFNULL(")
                        Execute(w, cmd)
                End Select
                Dim size = reply.Length + 8 ' one reply packet: type 4, status 1 (last)
                s.Write(New Byte() {4, 1, CByte(size \ 256), CByte(size Mod 256), 0, 0, 1, 0}, 0, 8)
                reply.WriteTo(s)
            Loop
        Catch ' the client has gone
        End Try
        s.Close()
    End Sub

    Private Function ReadName(r As BinaryReader) As String
        ReadName = New String(r.ReadChars(r.ReadByte()))
        r.ReadByte() ' status flags
    End Function

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26 ' INTN, as int
                r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Return r.ReadInt32()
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

    ' Replies with the result set as NVARCHAR columns and the row count, or with the error.
    Private Sub Execute(w As BinaryWriter, cmd As SqliteCommand)
        SyncLock db
            Try
                Using rd = cmd.ExecuteReader()
                    Dim rows = rd.RecordsAffected
                    If rd.FieldCount > 0 Then
                        rows = 0
                        w.Write(CByte(&H81)) : w.Write(CUShort(rd.FieldCount))
                        For i = 0 To rd.FieldCount - 1
                            w.Write(0) : w.Write(CUShort(1)) : w.Write(CByte(&HE7)) : w.Write(CUShort(8000))
                            w.Write(Collation) : WriteName(w, rd.GetName(i))
                        Next
                    End If
                    While rd.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To rd.FieldCount - 1
                            If rd.IsDBNull(i) Then w.Write(&HFFFFUS) : Continue For
                            Dim text = Encoding.Unicode.GetBytes(CStr(rd.GetValue(i)))
                            w.Write(CUShort(text.Length)) : w.Write(text)
                        Next
                        rows += 1
                    End While
                    Done(w, &H10, rows)
                End Using
            Catch ex As Exception
                w.BaseStream.SetLength(0)
                Dim text = Encoding.Unicode.GetBytes(ex.Message)
                w.Write(CByte(&HAA)) : w.Write(CUShort(14 + text.Length))
                w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                w.Write(CUShort(ex.Message.Length)) : w.Write(text) : w.Write(CUShort(0)) : w.Write(0)
                Done(w, 2, 0)
            End Try
        End SyncLock
    End Sub

    Private Sub WriteName(w As BinaryWriter, name As String)
        w.Write(CByte(name.Length)) : w.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Sub Done(w As BinaryWriter, status As UShort, rows As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub
End Module
