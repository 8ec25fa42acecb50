' Stand-in for SQL Server, not the real server: it listens on 127.0.0.1:1433 for the TDS that
' System.Data.SqlClient speaks, accepts any login, and runs each SQL batch unchanged on one in-memory
' SQLite database. The SQL files named on the command line are run when it starts.
Public Module SqlServer
    Private db As New SqliteConnection("Data Source=:memory:")

    Sub Main(args As String())
        Serve(args)
        Threading.Thread.Sleep(-1)
    End Sub

    ''' <summary>Runs the files and starts listening; the clients are served on other threads.</summary>
    Public Sub Serve(files As String())
        db.Open()
        For Each f In files
            Dim c = db.CreateCommand()
            c.CommandText = File.ReadAllText(f)
            c.ExecuteNonQuery()
        Next
        Dim l As New TcpListener(IPAddress.Loopback, 1433)
        l.Start()
        Start(Sub()
                  Do
                      Dim s = l.AcceptTcpClient().GetStream()
                      Start(Sub() Client(s))
                  Loop
              End Sub)
    End Sub

    Private Sub Start(work As Threading.ThreadStart)
        Dim t As New Threading.Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Client(s As NetworkStream)
        Using s
            Do
                Dim type As Byte, body As New MemoryStream, h(7) As Byte
                Do
                    If Not Fill(s, h) Then Return
                    Dim b((h(2) * 256 + h(3)) - 9) As Byte
                    If Not Fill(s, b) Then Return
                    type = h(0)
                    body.Write(b, 0, b.Length)
                Loop Until (h(1) And 1) = 1
                Dim m As New MemoryStream, w As New BinaryWriter(m, Encoding.Unicode)
                ' Other packet types, such as the RPC requests SqlClient uses for commands with
                ' parameters, get an empty reply here; real SQL Server executes them.
                Select Case type
                    Case &H12
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 10, 0, 0, 0, 0, 0, 2})
                    Case &H10
                        w.Write(New Byte() {&HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 0, 0, 0, 0})
                        Done(w, 0, 0)
                    Case &H1
                        Dim a = body.ToArray()
                        Dim skip = BitConverter.ToInt32(a, 0)
                        Batch(Encoding.Unicode.GetString(a, skip, a.Length - skip), w)
                End Select
                Dim r = m.ToArray(), p = 0
                Do
                    Dim n = Math.Min(4088, r.Length - p)
                    Dim last As Byte = If(p + n = r.Length, 1, 0)
                    s.Write(New Byte() {4, last, CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 1, 0}, 0, 8)
                    s.Write(r, p, n)
                    p += n
                Loop While p < r.Length
            Loop
        End Using
    End Sub

    Private Function Fill(s As Stream, b As Byte()) As Boolean
        Dim p = 0
        While p < b.Length
            Dim n = s.Read(b, p, b.Length - p)
            If n = 0 Then Return False
            p += n
        End While
        Return True
    End Function

    Private Sub Done(w As BinaryWriter, status As Short, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(0S) : w.Write(count)
    End Sub

    Private Sub Batch(sql As String, w As BinaryWriter)
        Dim rows As New List(Of Object()), names As New List(Of String), affected = 0
        SyncLock db
            Try
                Dim c = db.CreateCommand()
                c.CommandText = sql
                ' Only the first result set is returned; real SQL Server returns every result set
                ' of a batch.
                Using r = c.ExecuteReader()
                    For i = 0 To r.FieldCount - 1
                        names.Add(r.GetName(i))
                    Next
                    While r.Read()
                        Dim v(r.FieldCount - 1) As Object
                        r.GetValues(v)
                        rows.Add(v)
                    End While
                    affected = r.RecordsAffected
                End Using
            Catch e As SqliteException
                Dim msg = e.Message
                ' Every failure gets error number 50000 and class 16 here; real SQL Server sends
                ' each error's own number.
                w.Write(CByte(&HAA)) : w.Write(CShort(msg.Length * 2 + 14)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                w.Write(CShort(msg.Length)) : w.Write(msg.ToCharArray()) : w.Write(0S) : w.Write(0)
                Done(w, 2, 0)
                Return
            End Try
        End SyncLock
        If names.Count = 0 Then Done(w, &H10, Math.Max(affected, 0)) : Return
        ' Columns go out only as 8-byte integers or as strings, and when there are no rows every
        ' column is an integer; real SQL Server sends each column's declared type.
        Dim isInt = names.Select(Function(n, i) rows.All(Function(v) TypeOf v(i) Is Long OrElse v(i) Is DBNull.Value)).ToArray()
        w.Write(CByte(&H81)) : w.Write(CShort(names.Count))
        For i = 0 To names.Count - 1
            w.Write(0) : w.Write(1S)
            If isInt(i) Then w.Write(New Byte() {&H26, 8}) Else w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            w.Write(CByte(names(i).Length)) : w.Write(names(i).ToCharArray())
        Next
        For Each v In rows
            w.Write(CByte(&HD1))
            For i = 0 To v.Length - 1
                If isInt(i) Then
                    If v(i) Is DBNull.Value Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CLng(v(i)))
                ElseIf v(i) Is DBNull.Value Then
                    w.Write(&HFFFFUS)
                Else
                    Dim t = Convert.ToString(v(i), Globalization.CultureInfo.InvariantCulture)
                    w.Write(CUShort(t.Length * 2)) : w.Write(t.ToCharArray())
                End If
            Next
        Next
        Done(w, &H10, rows.Count)
    End Sub
End Module
