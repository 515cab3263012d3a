' Stand-in for SQL Server, for tests and tries only: a TDS 7.4 listener on 127.0.0.1 that runs the
' statements on one in-memory SQLite database. Arguments: PORT SCHEMA-FILE
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Encoding
Imports Microsoft.Data.Sqlite

Module SqlServer
    Const Base = "Data Source=choferes;Mode=Memory;Cache=Shared"
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    ReadOnly Transaction As Byte() = {1, 0, 0, 0, 0, 0, 0, 0}

    Sub Main(args As String())
        Dim keep As New SqliteConnection(Base)
        keep.Open()
        Call New SqliteCommand(File.ReadAllText(args(1)), keep).ExecuteNonQuery()
        Dim listener As New TcpListener(IPAddress.Loopback, args(0))
        listener.Start()
        Do
            Call New Threading.Thread(AddressOf Serve).Start(listener.AcceptTcpClient())
        Loop
    End Sub

    Sub Serve(client As Object)
        Using s As NetworkStream = client.GetStream(), db As New SqliteConnection(Base)
            db.Open()
            ' GETDATE returns text to the second in local time here, where SQL Server returns a
            ' datetime.
            db.CreateFunction("GETDATE", New Func(Of String)(Function() Date.Now.ToString("yyyy-MM-dd HH:mm:ss")))
            Try
                Do
                    Dim h(7) As Byte, body As New MemoryStream(), m As New MemoryStream(), w As New BinaryWriter(m)
                    Do
                        s.ReadExactly(h)
                        Dim part(h(2) * 256 + h(3) - 9) As Byte
                        s.ReadExactly(part)
                        body.Write(part)
                    Loop Until (h(1) And 1) = 1
                    Dim b = body.ToArray(), p = BitConverter.ToInt32(b, 0)
                    Select Case h(0)
                        Case &H12
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        ' Any login is accepted: the request body goes unread, where SQL Server
                        ' checks user, password and database.
                        Case &H10
                            EnvChange(w, 7, Collation, {})
                            w.Write(New Byte() {&HAD, 20, 0, 1, &H74, 0, 0, 4}) : Name(w, "Stubs") : w.Write(0)
                            Done(w, 0, 0)
                        Case 1
                            Run(db, w, Unicode.GetString(b, p, b.Length - p), {})
                        Case 3
                            ' sp_executesql: names and NVARCHAR values of the statement, the declarations and each parameter.
                            Dim values As New List(Of String)
                            p += 6
                            Do While p < b.Length
                                values.Add(Unicode.GetString(b, p + 1, 2 * b(p)))
                                p += 2 * b(p) + 10
                                Dim size = BitConverter.ToUInt16(b, p)
                                values.Add(If(size = &HFFFF, Nothing, Unicode.GetString(b, p + 2, size)))
                                p += 2 + size Mod &HFFFF
                            Loop
                            Run(db, w, values(1), values.Skip(4).ToArray())
                        Case &HE
                            ' Transaction manager: 5 begin, 7 commit, 8 rollback.
                            Dim request = BitConverter.ToUInt16(b, p)
                            If request = 5 Then EnvChange(w, 8, Transaction, {}) Else EnvChange(w, request + 2, {}, Transaction)
                            Run(db, w, If(request = 5, "BEGIN", If(request = 7, "COMMIT", "ROLLBACK")), {})
                    End Select
                    Dim data = m.ToArray(), i = 0
                    Do
                        Dim n = Math.Min(4088, data.Length - i)
                        s.Write(New Byte() {4, If(i + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0})
                        s.Write(data, i, n)
                        i += n
                    Loop While i < data.Length
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Sub Run(db As SqliteConnection, w As BinaryWriter, sql As String, values As String())
        Try
            ' SQL Server's lock to the transaction's end: SQLite's write lock, one connection's at a time.
            If sql.Contains("UPDLOCK") Then sql = sql.Split(" WITH (")(0) : Call New SqliteCommand("PRAGMA user_version = 0", db).ExecuteNonQuery()
            Using c As New SqliteCommand(sql, db)
                For i = 0 To values.Length - 1 Step 2
                    c.Parameters.AddWithValue(values(i), If(values(i + 1), DBNull.Value))
                Next
                ' Only the statement's first result set is sent back, unlike SQL Server, which
                ' returns every one.
                Using r = c.ExecuteReader()
                    Dim count = r.FieldCount, rows = 0L, isInt(count) As Boolean
                    If count = 0 Then Done(w, &H10, r.RecordsAffected) : Return
                    w.Write(CByte(&H81)) : w.Write(CShort(count))
                    For i = 0 To count - 1
                        ' Only columns whose SQLite type name contains INT go out as integers;
                        ' every other column, whatever its type, is sent as NVARCHAR text.
                        isInt(i) = r.GetDataTypeName(i).ToUpper().Contains("INT")
                        w.Write(0) : w.Write(1S)
                        If isInt(i) Then w.Write(New Byte() {&H26, 8}) Else w.Write(New Byte() {&HE7, &H40, &H1F}) : w.Write(Collation)
                        Name(w, r.GetName(i))
                    Next
                    Do While r.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To count - 1
                            If r.IsDBNull(i) Then
                                w.Write(If(isInt(i), New Byte() {0}, New Byte() {255, 255}))
                            ElseIf isInt(i) Then
                                w.Write(CByte(8)) : w.Write(r.GetInt64(i))
                            Else
                                Dim text = Unicode.GetBytes(r.GetString(i))
                                w.Write(CShort(text.Length)) : w.Write(text)
                            End If
                        Next
                        rows += 1
                    Loop
                    Done(w, &H10, rows)
                End Using
            End Using
        Catch ex As SqliteException
            w.BaseStream.SetLength(0)
            Fail(w, ex.Message)
        End Try
    End Sub

    Sub Name(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Unicode.GetBytes(text))
    End Sub

    Sub EnvChange(w As BinaryWriter, type As Byte, value As Byte(), old As Byte())
        w.Write(CByte(&HE3)) : w.Write(CShort(3 + value.Length + old.Length)) : w.Write(type)
        w.Write(CByte(value.Length)) : w.Write(value) : w.Write(CByte(old.Length)) : w.Write(old)
    End Sub

    Sub Done(w As BinaryWriter, status As Short, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(0S) : w.Write(count)
    End Sub

    ' Class 16: SqlClient throws a SqlException.
    Sub Fail(w As BinaryWriter, message As String)
        ' Every error carries number 50000 and SQLite's message, in place of SQL Server's own
        ' error numbers and texts.
        w.Write(CByte(&HAA)) : w.Write(CShort(14 + 2 * message.Length)) : w.Write(50000)
        w.Write(New Byte() {1, 16}) : w.Write(CShort(message.Length)) : w.Write(Unicode.GetBytes(message))
        w.Write(New Byte() {0, 0, 0, 0, 0, 0})
        Done(w, 2, 0)
    End Sub
End Module
