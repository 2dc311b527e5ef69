' Stand-in for SQL Server: listens on 127.0.0.1:1433, speaks the part of TDS that Mono's SqlClient
' uses (pre-login, login, SQL batch, RPC sp_executesql with nvarchar parameters) and runs each
' statement on SQLite in memory, loaded at start from the .sql file named as its argument.
' Any login is taken.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Accepts TDS clients one task each, reassembles each message from its packets, answers pre-login
''' and login with fixed tokens, and answers batches and sp_executesql calls with a result set from
''' running the SQL on one shared in-memory SQLite connection under a lock. Unlike SQL Server, it
''' offers no encryption and treats every column as nvarchar.
''' </summary>
Module Program
    Private ReadOnly Db As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(args As String())
        Db.Open()
        Using load = Db.CreateCommand()
            ' SQL Server's = ignores trailing spaces; SQLite's RTRIM collation does the same.
            load.CommandText = Regex.Replace(File.ReadAllText(args(0)), "nvarchar\(\d+\)", "$0 COLLATE RTRIM", RegexOptions.IgnoreCase)
            load.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = Receive(stream, type)
                    Dim r As New BinaryReader(New MemoryStream(message))
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION 15.0, ENCRYPTION 2 (not supported)
                            Send(stream, {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: LOGINACK, ENVCHANGE of the collation, DONE
                            Dim name = Encoding.Unicode.GetBytes("SQL Server stand-in")
                            Dim w As New BinaryWriter(New MemoryStream())
                            w.Write(CByte(&HAD)) : w.Write(CUShort(10 + name.Length))
                            w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)}) : w.Write(name) : w.Write(New Byte() {15, 0, 0, 0})
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                            Done(w, &HFD, 0)
                            Send(stream, CType(w.BaseStream, MemoryStream).ToArray())
                        Case &H1 ' SQL batch
                            r.ReadBytes(r.ReadInt32() - 4)
                            Send(stream, Run(Encoding.Unicode.GetString(r.ReadBytes(message.Length - r.BaseStream.Position)), New Dictionary(Of String, String), &HFD))
                        Case &H3 ' RPC sp_executesql: statement, declarations, then one value per parameter
                            r.ReadBytes(r.ReadInt32() - 4 + 6)
                            Dim values As New List(Of KeyValuePair(Of String, String))
                            While r.BaseStream.Position < message.Length
                                Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                                r.ReadBytes(9) ' status, type 0xE7, max length, collation
                                Dim length = r.ReadUInt16()
                                Dim value = If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
                                values.Add(New KeyValuePair(Of String, String)(name, value))
                            End While
                            Send(stream, Run(values(0).Value, values.Skip(2), &HFE))
                    End Select
                Loop
            Catch ex As EndOfStreamException
            End Try
        End Using
    End Sub

    ' Runs the statement on SQLite and answers with its rows as nvarchar columns.
    Function Run(sql As String, parameters As IEnumerable(Of KeyValuePair(Of String, String)), doneToken As Byte) As Byte()
        sql = Regex.Replace(sql, "\bdbo\.", "", RegexOptions.IgnoreCase)
        ' Only a leading SELECT TOP n becomes SQLite's LIMIT; TOP (n), TOP n PERCENT or a TOP
        ' inside a subquery reaches SQLite unchanged and fails there, while SQL Server accepts
        ' them.
        sql = Regex.Replace(sql, "^(\s*select\s+)top\s+(\d+)\s+(.*)$", "$1$3 LIMIT $2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim w As New BinaryWriter(New MemoryStream())
        SyncLock Db
            Using command = Db.CreateCommand()
                command.CommandText = sql
                For Each parameter In parameters
                    command.Parameters.AddWithValue(parameter.Key, If(parameter.Value, DBNull.Value))
                Next
                ' A statement SQLite rejects throws out of Serve, which closes the connection
                ' instead of sending an ERROR token as SQL Server does.
                Using reader = command.ExecuteReader()
                    w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
                    For i = 0 To reader.FieldCount - 1
                        w.Write(0) : w.Write(CUShort(1)) : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
                        Dim name = Encoding.Unicode.GetBytes(reader.GetName(i))
                        w.Write(CByte(name.Length \ 2)) : w.Write(name)
                    Next
                    Dim count = 0L
                    While reader.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To reader.FieldCount - 1
                            If reader.IsDBNull(i) Then
                                w.Write(UShort.MaxValue)
                            Else
                                Dim text = Encoding.Unicode.GetBytes(reader.GetValue(i).ToString())
                                w.Write(CUShort(text.Length)) : w.Write(text)
                            End If
                        Next
                        count += 1
                    End While
                    Done(w, doneToken, count)
                End Using
            End Using
        End SyncLock
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    Sub Done(w As BinaryWriter, token As Byte, count As Long)
        w.Write(token) : w.Write(CUShort(&H10)) : w.Write(CUShort(&HC1)) : w.Write(count)
    End Sub

    ' Reads one message, which may span several packets.
    Function Receive(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(data)
            message.Write(data)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ' Sends one reply message in packets of at most 4096 bytes.
    Sub Send(stream As Stream, payload As Byte())
        Dim position = 0
        Do
            Dim size = Math.Min(4088, payload.Length - position)
            stream.Write(New Byte() {4, If(position + size = payload.Length, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0})
            stream.Write(payload, position, size)
            position += size
        Loop Until position = payload.Length
    End Sub
End Module
