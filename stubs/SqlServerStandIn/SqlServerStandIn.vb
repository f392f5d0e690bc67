''' <summary>
''' Stand-in for Microsoft SQL Server, for this library's runs and tests only. It listens on
''' 127.0.0.1, answers the TDS requests that System.Data.SqlClient sends for this library's calls, and
''' hands every SQL batch as written to SQLite, one file &lt;database&gt;.db per database in its folder.
''' A login makes its database when missing; USE switches only to one that exists.
''' Any user name and password are accepted. Start: SqlServerStandIn &lt;port&gt; &lt;folder&gt;.
''' </summary>
Public Class SqlServerStandIn
    Private ReadOnly listener As TcpListener
    Private ReadOnly folder As String

    Public Sub New(ByVal port As Integer, ByVal folder As String)
        Me.folder = folder
        Directory.CreateDirectory(folder)
        listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim server As New SqlServerStandIn(CInt(args(0)), args(1))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & server.Port & ", databases in " & Path.GetFullPath(args(1)))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>The port listened on; the free one chosen when 0 was given.</summary>
    Public ReadOnly Property Port() As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        listener.Start()
        Dim accepting As New Thread(Sub()
                                        Do
                                            Dim client As TcpClient = listener.AcceptTcpClient()
                                            Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                            session.Start()
                                        Loop
                                    End Sub) With {.IsBackground = True}
        accepting.Start()
    End Sub

    ''' <summary>One client connection: reads each request and writes its reply, until the client goes.</summary>
    Private Sub Serve(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim loginDb As String = "master", currentDb As String = "master"
        Dim db As SqliteConnection = Nothing
        Dim tx As SqliteTransaction = Nothing
        Try
            Do
                Dim type, status As Integer
                Dim payload As Byte() = ReadMessage(stream, type, status)
                ' A reused pooled connection: back to the login database, an open transaction dropped.
                If (status And 8) <> 0 Then
                    If tx IsNot Nothing Then tx.Dispose() : tx = Nothing
                    db.Dispose()
                    db = Open(loginDb)
                    currentDb = loginDb
                End If
                Dim reply As New MemoryStream()
                Dim w As New BinaryWriter(reply)
                ' ALL_HEADERS, before the SQL text and the transaction request, holds its own length.
                Dim headers As Integer = If(payload.Length >= 4, BitConverter.ToInt32(payload, 0), 0)
                Select Case type
                    Case &H12 ' PRELOGIN: version, and no encryption
                        w.Write(New Byte() {0, 0, &HB, 0, 6, 1, 0, &H11, 0, 1, &HFF, &H10, 0, 3, &HE8, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        loginDb = Encoding.Unicode.GetString(payload, BitConverter.ToUInt16(payload, 68), BitConverter.ToUInt16(payload, 70) * 2)
                        If loginDb = "" Then loginDb = "master"
                        db = Open(loginDb)
                        Token(w, &HAD, Sub(t)
                                           t.Write(New Byte() {1, &H74, 0, 0, 4})
                                           BVarChar(t, "SQL Server stand-in")
                                           t.Write(New Byte() {16, 0, 3, &HE8})
                                       End Sub)
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                        DatabaseChange(w, loginDb, currentDb)
                        currentDb = loginDb
                        Done(w, 0, 0, 0)
                    Case 1 ' SQL batch
                        Dim sql As String = Encoding.Unicode.GetString(payload, headers, payload.Length - headers)
                        Dim use As Match = Regex.Match(sql, "^\s*use\s+\[(.+)\]\s*;?\s*$", RegexOptions.IgnoreCase)
                        If use.Success Then
                            ' Only to a database that exists; else an error, and the current one stays.
                            Try
                                Dim target As SqliteConnection = Open(use.Groups(1).Value, SqliteOpenMode.ReadWrite)
                                db.Dispose()
                                db = target
                                DatabaseChange(w, use.Groups(1).Value, currentDb)
                                currentDb = use.Groups(1).Value
                                Done(w, 0, 0, 0)
                            Catch ex As SqliteException
                                Failed(w, ex)
                            End Try
                        Else
                            RunBatch(w, db, tx, sql)
                        End If
                    Case &HE ' transaction request: 5 begin, 7 commit, 8 rollback
                        Dim request As Integer = BitConverter.ToUInt16(payload, headers)
                        Dim descriptor As Byte() = BitConverter.GetBytes(1L)
                        If request = 5 Then
                            tx = db.BeginTransaction()
                            w.Write(New Byte() {&HE3, &HB, 0, 8, 8}) : w.Write(descriptor) : w.Write(CByte(0))
                        Else
                            If request = 7 Then tx.Commit() Else tx.Rollback()
                            tx.Dispose()
                            tx = Nothing
                            w.Write(New Byte() {&HE3, &HB, 0, If(request = 7, 9, &HA), 0, 8}) : w.Write(descriptor)
                        End If
                        Done(w, 0, 0, 0)
                    Case 6 ' ATTENTION
                        Done(w, &H20, 0, 0)
                End Select
                Send(stream, reply.ToArray())
            Loop
        Catch ex As Exception
            ' The client closed the connection, or sent what this stand-in does not answer.
        Finally
            If tx IsNot Nothing Then tx.Dispose()
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function Open(ByVal database As String, Optional ByVal mode As SqliteOpenMode = SqliteOpenMode.ReadWriteCreate) As SqliteConnection
        Dim db As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = Path.Combine(folder, database & ".db"), .Mode = mode}.ToString())
        db.Open()
        Return db
    End Function

    ''' <summary>
    ''' Runs the batch in SQLite: each result set as columns, rows and a DONE, then a DONE with the
    ''' rows affected; a SQLite error as an ERROR token and a DONE with the error bit.
    ''' </summary>
    Private Shared Sub RunBatch(ByVal w As BinaryWriter, ByVal db As SqliteConnection, ByVal tx As SqliteTransaction, ByVal sql As String)
        Try
            Using cmd As SqliteCommand = db.CreateCommand()
                cmd.CommandText = sql
                cmd.Transaction = tx
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then WriteResult(w, r)
                    Loop While r.NextResult()
                    Done(w, If(r.RecordsAffected >= 0, &H10, 0), &HC3, Math.Max(r.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            Failed(w, ex)
        End Try
    End Sub

    ''' <summary>An ERROR token with the exception's message, and a DONE with the error bit.</summary>
    Private Shared Sub Failed(ByVal w As BinaryWriter, ByVal ex As Exception)
        Token(w, &HAA, Sub(t)
                           t.Write(If(TypeOf ex Is SqliteException, CType(ex, SqliteException).SqliteErrorCode, 0))
                           t.Write(New Byte() {1, 16})
                           t.Write(CUShort(ex.Message.Length)) : t.Write(Encoding.Unicode.GetBytes(ex.Message))
                           BVarChar(t, "") : BVarChar(t, "") : t.Write(1)
                       End Sub)
        Done(w, 2, 0, 0)
    End Sub

    ''' <summary>
    ''' A column's type is that of its values: integer bigint, real float, blob varbinary, text (or
    ''' mixed, or only NULLs) nvarchar.
    ''' </summary>
    Private Shared Sub WriteResult(ByVal w As BinaryWriter, ByVal r As SqliteDataReader)
        Dim rows As New List(Of Object())
        While r.Read()
            Dim values(r.FieldCount - 1) As Object
            r.GetValues(values)
            rows.Add(values)
        End While
        Dim types(r.FieldCount - 1) As Type
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For i As Integer = 0 To r.FieldCount - 1
            For Each values As Object() In rows
                If Not IsDBNull(values(i)) AndAlso types(i) IsNot values(i).GetType() Then
                    types(i) = If(types(i) Is Nothing, values(i).GetType(), GetType(String))
                End If
            Next
            w.Write(0) : w.Write(CUShort(1))
            If types(i) Is GetType(Long) Then
                w.Write(New Byte() {&H26, 8})
            ElseIf types(i) Is GetType(Double) Then
                w.Write(New Byte() {&H6D, 8})
            ElseIf types(i) Is GetType(Byte()) Then
                w.Write(New Byte() {&HA5, &H40, &H1F})
            Else
                types(i) = GetType(String)
                w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            BVarChar(w, r.GetName(i))
        Next
        For Each values As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To values.Length - 1
                Dim fixed As Boolean = types(i) Is GetType(Long) OrElse types(i) Is GetType(Double)
                If IsDBNull(values(i)) Then
                    w.Write(If(fixed, New Byte() {0}, New Byte() {&HFF, &HFF}))
                ElseIf types(i) Is GetType(Long) Then
                    w.Write(CByte(8)) : w.Write(CLng(values(i)))
                ElseIf types(i) Is GetType(Double) Then
                    w.Write(CByte(8)) : w.Write(CDbl(values(i)))
                Else
                    Dim bytes As Byte() = If(types(i) Is GetType(String), Encoding.Unicode.GetBytes(Convert.ToString(values(i), CultureInfo.InvariantCulture)), CType(values(i), Byte()))
                    w.Write(CUShort(bytes.Length)) : w.Write(bytes)
                End If
            Next
        Next
        Done(w, &H11, &HC1, rows.Count)
    End Sub

    ''' <summary>Reads one client message, which may span several packets.</summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        stream.ReadExactly(header)
        type = header(0)
        status = header(1)
        Do
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
            stream.ReadExactly(header)
        Loop
    End Function

    ''' <summary>Writes a reply in packets of at most 4096 bytes, the last one marked end of message.</summary>
    Private Shared Sub Send(ByVal stream As Stream, ByVal reply As Byte())
        Dim offset As Integer = 0, id As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, reply.Length - offset)
            Dim last As Boolean = offset + size = reply.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, id And 255, 0})
            stream.Write(reply, offset, size)
            offset += size
            id += 1
        Loop Until offset = reply.Length
    End Sub

    ''' <summary>A token whose body follows its 2-byte length.</summary>
    Private Shared Sub Token(ByVal w As BinaryWriter, ByVal type As Byte, ByVal body As Action(Of BinaryWriter))
        Dim content As New MemoryStream()
        body(New BinaryWriter(content))
        w.Write(type) : w.Write(CUShort(content.Length)) : w.Write(content.ToArray())
    End Sub

    Private Shared Sub BVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Shared Sub DatabaseChange(ByVal w As BinaryWriter, ByVal newDb As String, ByVal oldDb As String)
        Token(w, &HE3, Sub(t)
                           t.Write(CByte(1)) : BVarChar(t, newDb) : BVarChar(t, oldDb)
                       End Sub)
    End Sub

    Private Shared Sub Done(ByVal w As BinaryWriter, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        w.Write(CByte(&HFD)) : w.Write(CUShort(status)) : w.Write(CUShort(command)) : w.Write(count)
    End Sub
End Class
