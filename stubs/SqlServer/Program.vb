' Stand-in for Microsoft SQL Server (no registry serves one): listens on 127.0.0.1 at the port it is given,
' speaks enough TDS for Mono's System.Data.SqlClient, and runs each batch on the SQLite file it is given,
' returning every value as text, or SQLite's error as a SQL error.
' Usage: dotnet SqlServer.dll <port> <SQLite file>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Module Program
    Private Database As String
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(ByVal args As String())
        Database = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client)).Start()
        Loop
    End Sub

    ' One connection: each client message gets its reply, until the client closes the socket.
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte, message = ReadMessage(stream, type)
                    Dim reply As New MemoryStream, w As New BinaryWriter(reply)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION not supported, no MARS
                            w.Write(New Byte() {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0})
                        Case &H10 ' LOGIN7
                            w.Write(CByte(&HAD)) : w.Write(CUShort(22)) : w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
                            WriteText(w, "SQLite", False) : w.Write(New Byte() {16, 0, 0, 0})
                            WriteDone(w, 0, 0)
                        Case 1 ' SQL_BATCH: ALL_HEADERS, then the query
                            Dim skip = BitConverter.ToInt32(message, 0)
                            RunBatch(Encoding.Unicode.GetString(message, skip, message.Length - skip), reply, w)
                        Case Else
                            Continue Do
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Packets up to the one whose status has bit 0x01.
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim part(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(part)
            message.Write(part)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal message As Byte())
        Dim offset = 0
        Do
            Dim size = Math.Min(4088, message.Length - offset)
            Dim last As Byte = If(offset + size = message.Length, 1, 0)
            stream.Write(New Byte() {4, last, CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, 1, 0})
            stream.Write(message, offset, size)
            offset += size
        Loop Until offset = message.Length
    End Sub

    ' Columns as NVARCHAR(MAX) and the rows, or SQLite's error.
    Private Sub RunBatch(ByVal sql As String, ByVal reply As MemoryStream, ByVal w As BinaryWriter)
        Try
            Using connection As New SqliteConnection("Data Source=" & Database), command As New SqliteCommand(sql, connection)
                connection.Open()
                Using reader = command.ExecuteReader()
                    If reader.FieldCount > 0 Then
                        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
                        For i = 0 To reader.FieldCount - 1
                            w.Write(0UI) : w.Write(CUShort(1)) : w.Write(CByte(&HE7)) : w.Write(UShort.MaxValue) : w.Write(Collation)
                            WriteText(w, reader.GetName(i), False)
                        Next
                    End If
                    Dim rows As Long
                    While reader.Read()
                        rows += 1
                        w.Write(CByte(&HD1))
                        For i = 0 To reader.FieldCount - 1
                            If reader.IsDBNull(i) Then
                                w.Write(-1L)
                            Else
                                ' Total length, one chunk (none for an empty text), then the 0 that ends the chunks.
                                Dim value = Encoding.Unicode.GetBytes(reader.GetString(i))
                                w.Write(CLng(value.Length))
                                If value.Length > 0 Then w.Write(value.Length) : w.Write(value)
                                w.Write(0)
                            End If
                        Next
                    End While
                    WriteDone(w, &H10, If(reader.FieldCount > 0, rows, reader.RecordsAffected))
                End Using
            End Using
        Catch ex As SqliteException
            reply.SetLength(0)
            w.Write(CByte(&HAA)) : w.Write(CUShort(14 + 2 * ex.Message.Length)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            WriteText(w, ex.Message, True) : w.Write(New Byte() {0, 0}) : w.Write(0)
            WriteDone(w, 2, 0)
        End Try
    End Sub

    ' UCS-2 text after its length in characters: a USHORT when wide, else a BYTE.
    Private Sub WriteText(ByVal w As BinaryWriter, ByVal text As String, ByVal wide As Boolean)
        If wide Then w.Write(CUShort(text.Length)) Else w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal status As UShort, ByVal rows As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub
End Module
