' STAND-IN FOR SQL SERVER, not SQL Server itself: it speaks just enough TDS 7.4 for the
' System.Data.SqlClient of Mono, and runs the statements it is sent on a SQLite file, mapping only
' the T-SQL that the project uses. Usage: SqlServer PORT DBFILE [FILE.sql ...] (the files run at start).
Module Program
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Dim database As String

    Sub Main(args As String())
        database = "Data Source=" & If(args.Length > 1, args(1), "sent.db")
        Using db As New SqliteConnection(database), command = db.CreateCommand()
            db.Open()
            For Each f In args.Skip(2)
                command.CommandText = TSql(File.ReadAllText(f))
                command.ExecuteNonQuery()
            Next
        End Using
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 1433))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client = listener.AcceptTcpClient()
            Threading.Tasks.Task.Run(Sub() Serve(client))
        Loop
    End Sub

    ''' <summary>One client connection, with its own SQLite connection, until the client closes it.</summary>
    Sub Serve(client As Net.Sockets.TcpClient)
        Dim descriptor As Long = 0
        Using db As New SqliteConnection(database), ns = client.GetStream()
            db.Open()
            Try
                Do
                    Dim type As Byte, msg = Receive(ns, type)
                    If msg Is Nothing Then Exit Do
                    Dim ms As New MemoryStream, o As New BinaryWriter(ms, Encoding.Unicode)
                    Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
                    Select Case type
                        Case &H12 ' PRELOGIN: a version, and no encryption
                            o.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: taken as it is; collation, LOGINACK, DONE
                            Dim name = "SQL Server stand-in"
                            o.Write(New Byte() {&HE3, 8, 0, 7, 5}) : o.Write(Collation) : o.Write(CByte(0))
                            o.Write(CByte(&HAD)) : o.Write(CShort(10 + name.Length * 2)) : o.Write(New Byte() {1, &H74, 0, 0, 4})
                            o.Write(CByte(name.Length)) : o.Write(name.ToCharArray()) : o.Write(New Byte() {12, 0, 15, &HA0})
                            Done(o, &HFD, 0, 0, 0)
                        Case &H1 ' SQL batch: ALL_HEADERS, then the text
                            Dim start = r.ReadInt32()
                            Execute(db, Encoding.Unicode.GetString(msg, start, msg.Length - start), Nothing, o, &HFD)
                        Case &H3 ' RPC sp_executesql: ALL_HEADERS, FF FF 0A 00, flags, then the parameters
                            r.BaseStream.Position = r.ReadInt32() + 6
                            Dim sql As String = Nothing, ps As New List(Of SqliteParameter)
                            Do While r.BaseStream.Position < msg.Length
                                Dim pname = New String(r.ReadChars(r.ReadByte()))
                                r.ReadByte()
                                Dim v = ReadValue(r)
                                If pname <> "" Then
                                    ps.Add(New SqliteParameter(pname, If(v, DBNull.Value)))
                                ElseIf sql Is Nothing Then
                                    sql = v ' the statement; the declarations that follow it are not needed
                                End If
                            Loop
                            Execute(db, sql, ps, o, &HFE)
                        Case &HE ' transaction manager: 5 begin, 7 commit, 8 rollback (any name: the whole transaction)
                            r.BaseStream.Position = r.ReadInt32()
                            Dim request = r.ReadInt16()
                            If request = 5 Then
                                descriptor += 1
                                o.Write(New Byte() {&HE3, 11, 0, 8, 8}) : o.Write(descriptor) : o.Write(CByte(0))
                            Else
                                o.Write(New Byte() {&HE3, 11, 0, request + 2, 0, 8}) : o.Write(descriptor)
                            End If
                            Execute(db, If(request = 5, "BEGIN", If(request = 7, "COMMIT", "ROLLBACK")), Nothing, o, &HFD)
                    End Select
                    Send(ns, ms.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>A whole message, from packets whose status has the end-of-message bit.</summary>
    Function Receive(ns As Stream, ByRef type As Byte) As Byte()
        Dim r As New BinaryReader(ns), m As New List(Of Byte)
        Do
            Dim h = r.ReadBytes(8)
            If h.Length < 8 Then Return Nothing
            type = h(0)
            m.AddRange(r.ReadBytes(h(2) * 256 + h(3) - 8))
            If (h(1) And 1) = 1 Then Return m.ToArray()
        Loop
    End Function

    Sub Send(ns As Stream, data As Byte())
        For p = 0 To data.Length - 1 Step 4088
            Dim n = Math.Min(4088, data.Length - p)
            ns.Write(New Byte() {4, If(p + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
            ns.Write(data, p, n)
        Next
    End Sub

    ''' <summary>One RPC parameter value as TYPE_INFO and data: a String, Byte(), number, date text or Nothing for NULL.</summary>
    Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte(), b As Byte()
        Select Case type
            Case &HE7, &HA5 ' nvarchar, varbinary: 2-byte lengths, or PLP chunks for (max)
                Dim max = r.ReadUInt16()
                If type = &HE7 Then r.ReadBytes(5)
                If max = &HFFFF Then
                    If r.ReadInt64() = -1 Then Return Nothing
                    Dim m As New List(Of Byte), n As Integer
                    Do
                        n = r.ReadInt32()
                        m.AddRange(r.ReadBytes(n))
                    Loop While n > 0
                    b = m.ToArray()
                Else
                    Dim n = r.ReadUInt16()
                    If n = &HFFFF Then Return Nothing
                    b = r.ReadBytes(n)
                End If
            Case &H63, &H22 ' ntext, image: 4-byte lengths
                r.ReadInt32()
                If type = &H63 Then r.ReadBytes(5)
                Dim n = r.ReadInt32()
                If n = -1 Then Return Nothing
                b = r.ReadBytes(n)
            Case Else ' intn, bitn, floatn, datetimen: max length, length, data
                r.ReadByte()
                b = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return Nothing
        End Select
        Select Case type
            Case &HE7, &H63 : Return Encoding.Unicode.GetString(b)
            Case &H26, &H68 : Return If(b.Length = 8, BitConverter.ToInt64(b, 0), If(b.Length = 4, BitConverter.ToInt32(b, 0), b(0)))
            Case &H6D : Return If(b.Length = 8, BitConverter.ToDouble(b, 0), BitConverter.ToSingle(b, 0))
            Case &H6F : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToInt32(b, 4) * 10 / 3).ToString("yyyy-MM-dd HH:mm:ss.fff")
        End Select
        Return b
    End Function

    ''' <summary>The T-SQL forms the project uses, in SQLite's words.</summary>
    Function TSql(sql As String) As String
        Dim ignoreCase = RegularExpressions.RegexOptions.IgnoreCase
        sql = RegularExpressions.Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", ignoreCase)
        sql = RegularExpressions.Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", ignoreCase)
        sql = RegularExpressions.Regex.Replace(sql, "\bCONVERT\s*\(\s*VARCHAR\s*\(\s*\d+\s*\)\s*,\s*([^,]+?)\s*,\s*103\s*\)", "strftime('%d/%m/%Y', $1)", ignoreCase)
        Return RegularExpressions.Regex.Replace(sql, "(?<=')\s*\+|\+(?=\s*')", " || ")
    End Function

    ''' <summary>Runs a statement; its result sets, row count or error go to o, ended by DONE (batch) or DONEPROC (RPC).</summary>
    Sub Execute(db As SqliteConnection, sql As String, ps As List(Of SqliteParameter), o As BinaryWriter, doneToken As Byte)
        Try
            Using command = db.CreateCommand()
                command.CommandText = TSql(sql)
                If ps IsNot Nothing Then command.Parameters.AddRange(ps)
                Using rd = command.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then WriteResult(rd, o, doneToken)
                    Loop While rd.NextResult()
                    Done(o, doneToken, &H10, 0, Math.Max(rd.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            Dim m = ex.Message ' ERROR token: number, state, class 16, message, no server or procedure name, line
            o.Write(CByte(&HAA)) : o.Write(CShort(14 + m.Length * 2)) : o.Write(50000) : o.Write(New Byte() {1, 16})
            o.Write(CShort(m.Length)) : o.Write(m.ToCharArray()) : o.Write(New Byte() {0, 0}) : o.Write(1)
            Done(o, doneToken, 2, 0, 0)
        End Try
    End Sub

    Sub Done(o As BinaryWriter, token As Byte, status As Short, command As Short, count As Long)
        o.Write(token) : o.Write(status) : o.Write(command) : o.Write(count)
    End Sub

    ''' <summary>
    ''' COLMETADATA and ROWs of one result set. A column's type comes from its values: image over
    ''' nvarchar over float over bigint over int; a column of NULLs only is nvarchar.
    ''' </summary>
    Sub WriteResult(rd As SqliteDataReader, o As BinaryWriter, doneToken As Byte)
        Dim rows As New List(Of Object()), kinds(rd.FieldCount - 1) As Integer
        While rd.Read()
            Dim v(rd.FieldCount - 1) As Object
            rd.GetValues(v)
            rows.Add(v)
        End While
        o.Write(CByte(&H81)) : o.Write(CShort(rd.FieldCount))
        For i = 0 To rd.FieldCount - 1
            Dim c = i, widest = rows.Select(Function(v) Kind(v(c))).DefaultIfEmpty(-1).Max()
            kinds(i) = If(widest < 0, 3, widest)
            o.Write(0) : o.Write(CShort(9)) ' user type; nullable
            Select Case kinds(i)
                Case 0, 1 : o.Write(New Byte() {&H26, If(kinds(i) = 0, 4, 8)})
                Case 2 : o.Write(New Byte() {&H6D, 8})
                Case 3 : o.Write(New Byte() {&HE7, &H40, &H1F}) : o.Write(Collation)
                Case 4 : o.Write(New Byte() {&H22, &HFF, &HFF, &HFF, &H7F, 1, 1, 0}) : o.Write("T"c)
            End Select
            o.Write(CByte(rd.GetName(i).Length)) : o.Write(rd.GetName(i).ToCharArray())
        Next
        For Each v In rows
            o.Write(CByte(&HD1))
            For i = 0 To v.Length - 1
                If TypeOf v(i) Is DBNull Then
                    If kinds(i) = 3 Then o.Write(CShort(-1)) Else o.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(i)
                    Case 0 : o.Write(CByte(4)) : o.Write(CInt(v(i)))
                    Case 1 : o.Write(CByte(8)) : o.Write(CLng(v(i)))
                    Case 2 : o.Write(CByte(8)) : o.Write(CDbl(v(i)))
                    Case 3
                        Dim s = Convert.ToString(v(i), Globalization.CultureInfo.InvariantCulture)
                        o.Write(CShort(s.Length * 2)) : o.Write(s.ToCharArray())
                    Case 4
                        Dim b = If(TryCast(v(i), Byte()), Encoding.UTF8.GetBytes(CStr(v(i))))
                        o.Write(CByte(16)) : o.Write(New Byte(23) {}) : o.Write(b.Length) : o.Write(b)
                End Select
            Next
        Next
        Done(o, doneToken, &H11, &HC1, rows.Count)
    End Sub

    Function Kind(x As Object) As Integer
        If TypeOf x Is Byte() Then Return 4
        If TypeOf x Is String Then Return 3
        If TypeOf x Is Double Then Return 2
        If TypeOf x Is Long Then Return If(CLng(x) < Integer.MinValue OrElse CLng(x) > Integer.MaxValue, 1, 0)
        Return -1
    End Function
End Module
