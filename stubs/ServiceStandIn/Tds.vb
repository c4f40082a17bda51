Imports System.Net.Sockets
Imports System.Text.RegularExpressions

' Stand-in for the outside card database, a SQL Server: a TDS listener on 127.0.0.1 that answers only
' what the card sync sends. Pre-login gets "encryption not supported", login is accepted without a
' check, and a SQL batch "SELECT a, b FROM t" or "SELECT count(a) as n FROM t" is answered from
' DIR/t.tsv (a header line naming the columns, then one row a line), read again on each batch; any
' other text gets an error, as there is no SQL engine behind it.
Public Class Tds
    Inherits Listener
    Private ReadOnly dataDir As String

    Public Sub New(port As Integer, dataDir As String)
        MyBase.New(port)
        Me.dataDir = dataDir
    End Sub

    Protected Overrides Sub Serve(client As TcpClient)
        Using stream As NetworkStream = client.GetStream(), owner As TcpClient = client
            Do
                Dim type As Integer
                Dim message = Receive(stream, type)
                If message Is Nothing Then Return
                Dim reply As New MemoryStream
                Select Case type
                    Case &H12 ' pre-login: VERSION, then ENCRYPTION = not supported
                        reply.Write({0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2}, 0, 18)
                    Case &H10 ' login: LOGINACK (TDS 7.4) and DONE
                        Dim name = Encoding.Unicode.GetBytes("standin")
                        reply.WriteByte(&HAD)
                        Write(reply, BitConverter.GetBytes(CShort(10 + name.Length)))
                        Write(reply, {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
                        Write(reply, name)
                        Write(reply, {16, 0, 0, 0})
                        Done(reply, 0, 0)
                    Case &H1 ' SQL batch: the text after the ALL_HEADERS block, in UTF-16
                        Dim skip = BitConverter.ToInt32(message, 0)
                        Answer(reply, Encoding.Unicode.GetString(message, skip, message.Length - skip))
                    Case Else
                        Return
                End Select
                Send(stream, reply.ToArray())
            Loop
        End Using
    End Sub

    Private Sub Answer(reply As MemoryStream, sql As String)
        Dim count = Regex.Match(sql, "^\s*SELECT\s+count\((\w+)\)\s+as\s+(\w+)\s+FROM\s+(\w+)\s*$", RegexOptions.IgnoreCase)
        Dim plain = Regex.Match(sql, "^\s*SELECT\s+(\w+(?:\s*,\s*\w+)*)\s+FROM\s+(\w+)\s*$", RegexOptions.IgnoreCase)
        Dim file = Path.Combine(dataDir, If(count.Success, count.Groups(3), plain.Groups(2)).Value & ".tsv")
        If Not (count.Success OrElse plain.Success) OrElse Not IO.File.Exists(file) Then
            Dim text = Encoding.Unicode.GetBytes("SQL Server stand-in: no SQL engine for: " & sql)
            Dim server = Encoding.Unicode.GetBytes("standin")
            reply.WriteByte(&HAA)
            Write(reply, BitConverter.GetBytes(CShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4)))
            Write(reply, BitConverter.GetBytes(50000))
            Write(reply, {1, 16})
            Write(reply, BitConverter.GetBytes(CShort(text.Length \ 2)))
            Write(reply, text)
            reply.WriteByte(CByte(server.Length \ 2))
            Write(reply, server)
            Write(reply, {0, 0, 0, 0, 0})
            Done(reply, 2, 0)
            Return
        End If
        Dim lines = IO.File.ReadAllLines(file, Encoding.UTF8).Where(Function(l) l <> "").ToList()
        Dim header = lines(0).Split(ControlChars.Tab).ToList()
        Dim rows = lines.Skip(1).Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        Dim columns As String(), values As List(Of String())
        If count.Success Then
            Dim i = header.IndexOf(count.Groups(1).Value)
            columns = {count.Groups(2).Value}
            values = New List(Of String()) From {New String() {rows.Where(Function(r) i < r.Length AndAlso r(i) <> "").Count().ToString()}}
        Else
            columns = plain.Groups(1).Value.Split(","c).Select(Function(c) c.Trim()).ToArray()
            Dim at = columns.Select(Function(c) header.IndexOf(c)).ToArray()
            values = rows.Select(Function(r) at.Select(Function(i) If(i >= 0 AndAlso i < r.Length, r(i), Nothing)).ToArray()).ToList()
        End If
        ' COLMETADATA: every column an NVARCHAR(4000), collation Latin1_General_CI_AS
        reply.WriteByte(&H81)
        Write(reply, BitConverter.GetBytes(CShort(columns.Length)))
        For Each c In columns
            Write(reply, {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34, CByte(c.Length)})
            Write(reply, Encoding.Unicode.GetBytes(c))
        Next
        For Each row In values
            reply.WriteByte(&HD1)
            For Each v In row
                Dim bytes = If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(v))
                Write(reply, BitConverter.GetBytes(If(bytes Is Nothing, CShort(-1), CShort(bytes.Length))))
                If bytes IsNot Nothing Then Write(reply, bytes)
            Next
        Next
        Done(reply, &H10, values.Count)
    End Sub

    Private Shared Sub Done(reply As MemoryStream, status As Short, rows As Long)
        reply.WriteByte(&HFD)
        Write(reply, BitConverter.GetBytes(status))
        Write(reply, {&HC1, 0})
        Write(reply, BitConverter.GetBytes(rows))
    End Sub

    Private Shared Sub Write(s As Stream, bytes As Byte())
        s.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>A whole message, its packets joined; Nothing when the client has gone.</summary>
    Private Shared Function Receive(stream As NetworkStream, ByRef type As Integer) As Byte()
        Dim message As New MemoryStream
        Do
            Dim head = ReadExactly(stream, 8)
            If head Is Nothing Then Return Nothing
            type = head(0)
            Dim body = ReadExactly(stream, (head(2) * 256 + head(3)) - 8)
            If body Is Nothing Then Return Nothing
            Write(message, body)
            If (head(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(stream As NetworkStream, n As Integer) As Byte()
        Dim buffer(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim r = stream.Read(buffer, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return buffer
    End Function

    ''' <summary>The reply as tabular-result packets of at most 4096 bytes.</summary>
    Private Shared Sub Send(stream As NetworkStream, payload As Byte())
        Dim offset = 0, id = 1
        Do
            Dim size = Math.Min(4096 - 8, payload.Length - offset)
            Dim last = offset + size >= payload.Length
            Dim length = size + 8
            Write(stream, {4, CByte(If(last, 1, 0)), CByte(length \ 256), CByte(length Mod 256), 0, 0, CByte(id Mod 256), 0})
            stream.Write(payload, offset, size)
            offset += size
            id += 1
            If last Then Return
        Loop
    End Sub
End Class
