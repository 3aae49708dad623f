' Stand-in for Microsoft SQL Server, which cannot be had here. It listens on 127.0.0.1, speaks the
' part of TDS 7.4 that System.Data.SqlClient uses, and hands the SQL to SQLite (TSql.vb translates
' the T-SQL that SQLite lacks). Usage: SqlServer PORT [DATABASE-FILE]; the default is a fresh
' database in memory.
Module Program
    Private db As SqliteConnection
    Private ReadOnly gate As New Object
    Private Const PacketSize As Integer = 4096

    ''' <summary>The SET options of one client connection that change what a SELECT returns.</summary>
    Private Class Session
        Public FmtOnly As Boolean
        Public Browse As Boolean
    End Class

    Sub Main(ByVal args As String())
        db = New SqliteConnection("Data Source=" & If(args.Length > 1, args(1), ":memory:"))
        db.Open()
        TSql.AddFunctions(db)
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim session As New Session
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte, status As Byte
                    Dim msg As Byte() = ReadMessage(stream, type, status)
                    If msg Is Nothing Then Exit Do
                    If (status And 8) <> 0 Then session = New Session
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply, Encoding.Unicode)
                    Select Case type
                        Case 18 : PreloginReply(w)
                        ' The login packet is never read, so any user name and password are
                        ' accepted and the client is always put in master. SQL Server checks the
                        ' credentials and switches to the requested initial catalog.
                        Case 16 : LoginReply(w)
                        Case 1
                            Dim skip As Integer = BitConverter.ToInt32(msg, 0)
                            ' One lock and one SQLite connection serve every client, so batches
                            ' run one at a time and all connections share one transaction state.
                            ' SQL Server runs separate sessions concurrently.
                            SyncLock gate
                                Execute(w, Encoding.Unicode.GetString(msg, skip, msg.Length - skip), New List(Of SqliteParameter), False, session)
                            End SyncLock
                        Case 3
                            SyncLock gate
                                Rpc(w, msg, session)
                            End SyncLock
                        Case 6 : Done(w, &HFD, &H20, 0, False)
                    End Select
                    WriteMessage(stream, reply.ToArray())
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    Private Function ReadMessage(ByVal s As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream
        Do
            Dim head(7) As Byte
            If Not ReadAll(s, head) Then Return Nothing
            If body.Length = 0 Then type = head(0) : status = head(1)
            Dim data((head(2) * 256 + head(3)) - 9) As Byte
            If Not ReadAll(s, data) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (head(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadAll(ByVal s As Stream, ByVal buffer As Byte()) As Boolean
        Dim got As Integer = 0
        While got < buffer.Length
            Dim n As Integer = s.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends a tabular result in packets no larger than the packet size.</summary>
    Private Sub WriteMessage(ByVal s As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0, id As Byte = 1
        Do
            Dim n As Integer = Math.Min(PacketSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + n >= payload.Length
            Dim head As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, id, 0}
            s.Write(head, 0, 8)
            s.Write(payload, offset, n)
            offset += n : id = CByte((id + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    Private Sub PreloginReply(ByVal w As BinaryWriter)
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT and MARS, each at its offset.
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 255,
                            16, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub LoginReply(ByVal w As BinaryWriter)
        EnvChange(w, 1, BVarChar("master"), BVarChar("master"))
        EnvChange(w, 7, New Byte() {5, 9, 4, &HD0, 0, &H34}, New Byte() {0})
        EnvChange(w, 4, BVarChar(PacketSize.ToString), BVarChar(PacketSize.ToString))
        Dim name As Byte() = BVarChar("SQL Server stand-in")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + name.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        w.Write(name)
        w.Write(New Byte() {16, 0, 0, 0})
        Done(w, &HFD, 0, 0, False)
    End Sub

    Private Sub EnvChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type)
        w.Write(newValue)
        w.Write(oldValue)
    End Sub

    Private Function BVarChar(ByVal s As String) As Byte()
        Dim text As Byte() = Encoding.Unicode.GetBytes(s)
        Dim b(text.Length) As Byte
        b(0) = CByte(s.Length)
        text.CopyTo(b, 1)
        Return b
    End Function

    Private Sub Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal count As Long, ByVal withCount As Boolean)
        w.Write(token)
        w.Write(CUShort(status Or If(withCount, &H10, 0)))
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Sub ErrorToken(ByVal w As BinaryWriter, ByVal message As String)
        Dim text As Byte() = Encoding.Unicode.GetBytes(message)
        Dim server As Byte() = BVarChar("127.0.0.1")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + text.Length + server.Length + 1 + 4))
        w.Write(50000)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(message.Length))
        w.Write(text)
        w.Write(server)
        w.Write(CByte(0))
        w.Write(1)
    End Sub

    ''' <summary>An RPC request: sp_executesql (proc id 10) with its typed parameters.</summary>
    Private Sub Rpc(ByVal w As BinaryWriter, ByVal msg As Byte(), ByVal session As Session)
        Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength As Integer = r.ReadUInt16()
        ' The procedure name or id is skipped and the request is always run as sp_executesql,
        ' while SQL Server runs the procedure that the RPC names.
        If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
        r.ReadUInt16()
        Dim values As New List(Of Object), names As New List(Of String)
        Try
            While r.BaseStream.Position < msg.Length
                names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
                r.ReadByte()
                values.Add(ReadValue(r))
            End While
        Catch ex As Exception
            ErrorToken(w, ex.Message)
            Done(w, &HFE, 2, 0, False)
            Return
        End Try
        Dim pars As New List(Of SqliteParameter)
        ' The second value, sp_executesql's parameter declaration list, is not used, so parameter
        ' types come from the sent values alone, unlike SQL Server, which applies the declared
        ' types.
        For i As Integer = 2 To values.Count - 1
            pars.Add(New SqliteParameter(names(i), If(values(i), DBNull.Value)))
        Next
        Execute(w, CStr(values(0)), pars, True, session)
    End Sub

    ''' <summary>Reads one parameter's TYPE_INFO and value; Nothing for NULL.</summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D
                r.ReadByte()
                Dim n As Integer = r.ReadByte()
                If n = 0 Then Return Nothing
                Dim b As Byte() = r.ReadBytes(n)
                If type = &H68 Then Return b(0) <> 0
                If type = &H6D Then Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                Select Case n
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &HE7, &HA5
                Dim text As Boolean = type = &HE7
                Dim max As Integer = r.ReadUInt16()
                If text Then r.ReadBytes(5)
                Dim b As Byte()
                If max = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    Dim n As Integer = r.ReadUInt16()
                    b = If(n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
                If b Is Nothing OrElse Not text Then Return b
                Return Encoding.Unicode.GetString(b)
        End Select
        ' Only intN, bit, float, nvarchar and varbinary parameters are read here; a datetime,
        ' decimal or any other type fails the whole request, though SQL Server accepts them.
        Throw New NotSupportedException("The SQL Server stand-in does not take parameters of TDS type " & type)
    End Function

    Private Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim b As New MemoryStream
        Do
            Dim n As Integer = r.ReadInt32()
            If n = 0 Then Return b.ToArray()
            b.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function

    ''' <summary>
    ''' Runs each statement of a batch on SQLite and writes its result: COLMETADATA and ROWs for a
    ''' SELECT, then DONE (DONEINPROC under RPC) with the row count; ERROR at the first failure.
    ''' </summary>
    Private Sub Execute(ByVal w As BinaryWriter, ByVal sql As String, ByVal pars As List(Of SqliteParameter), ByVal rpc As Boolean, ByVal session As Session)
        Dim token As Byte = If(rpc, CByte(&HFF), CByte(&HFD))
        Dim failed As Boolean = False
        Try
            For Each statement As String In TSql.Split(TSql.Translate(sql))
                Dim setOption As Match = Regex.Match(statement, "^\s*SET\s+(\w+)\s+(\w+)\s*$", RegexOptions.IgnoreCase)
                If setOption.Success Then
                    Dim isOn As Boolean = setOption.Groups(2).Value.ToUpper = "ON"
                    ' Any other SET option, NOCOUNT for example, is accepted and ignored here,
                    ' where SQL Server applies it.
                    Select Case setOption.Groups(1).Value.ToUpper
                        Case "FMTONLY" : session.FmtOnly = isOn
                        Case "NO_BROWSETABLE" : session.Browse = isOn
                    End Select
                    Continue For
                End If
                Dim isSelect As Boolean = Regex.IsMatch(statement, "^\s*SELECT\b", RegexOptions.IgnoreCase)
                If session.FmtOnly AndAlso Not isSelect Then Continue For
                Using cmd As SqliteCommand = db.CreateCommand()
                    cmd.CommandText = TSql.Top(statement)
                    For Each p As SqliteParameter In pars
                        cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                    Next
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        If reader.FieldCount > 0 Then
                            Dim rows As Long = WriteResult(w, reader, session)
                            Done(w, token, 1, rows, Not session.FmtOnly)
                        Else
                            Done(w, token, 1, reader.RecordsAffected, Regex.IsMatch(statement, "^\s*(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase))
                        End If
                    End Using
                End Using
            Next
        Catch ex As Exception
            ErrorToken(w, ex.Message)
            failed = True
        End Try
        If rpc Then
            w.Write(CByte(&H79))
            w.Write(0)
            Done(w, &HFE, If(failed, 2, 0), 0, False)
        Else
            Done(w, &HFD, If(failed, 2, 0), 0, False)
        End If
    End Sub

    ''' <summary>One column of a result: its TDS type and, in browse mode, where it comes from.</summary>
    Private Class Column
        Public Name As String
        Public Kind As String
        Public Size As Integer
        Public Table As String = ""
        Public BaseName As String
        Public IsKey, IsIdentity, IsExpression As Boolean
    End Class

    Private Function WriteResult(ByVal w As BinaryWriter, ByVal reader As SqliteDataReader, ByVal session As Session) As Long
        Dim rows As New List(Of Object())
        If Not session.FmtOnly Then
            While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                rows.Add(values)
            End While
        End If
        Dim cols As New List(Of Column)
        For i As Integer = 0 To reader.FieldCount - 1
            Dim c As New Column With {.Name = reader.GetName(i)}
            Dim decl As String = ""
            Try
                decl = reader.GetDataTypeName(i).ToLower
            Catch ex As Exception
            End Try
            Dim ordinal As Integer = i
            SetKind(c, decl, rows.Select(Function(v) v(ordinal)).Where(Function(v) Not IsDBNull(v)).ToList())
            cols.Add(c)
        Next
        Dim tables As New List(Of String)
        If session.Browse Then
            Dim schema As DataTable = reader.GetSchemaTable()
            For i As Integer = 0 To cols.Count - 1
                Dim row As DataRow = schema.Rows(i)
                cols(i).IsExpression = IsDBNull(row("BaseTableName"))
                If cols(i).IsExpression Then Continue For
                cols(i).Table = CStr(row("BaseTableName"))
                cols(i).BaseName = CStr(row("BaseColumnName"))
                cols(i).IsKey = row("IsKey") IsNot DBNull.Value AndAlso CBool(row("IsKey"))
                cols(i).IsIdentity = row("IsAutoIncrement") IsNot DBNull.Value AndAlso CBool(row("IsAutoIncrement"))
                If Not tables.Contains(cols(i).Table) Then tables.Add(cols(i).Table)
            Next
        End If

        w.Write(CByte(&H81))
        w.Write(CUShort(cols.Count))
        For Each c As Column In cols
            w.Write(0)
            w.Write(CUShort(1 Or If(c.IsIdentity, &H10, If(c.IsExpression, 0, 8))))
            Select Case c.Kind
                Case "int" : w.Write(New Byte() {&H26, CByte(c.Size)})
                Case "bit" : w.Write(New Byte() {&H68, 1})
                Case "float" : w.Write(New Byte() {&H6D, 8})
                Case "str" : w.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
                Case Else : w.Write(New Byte() {&HA5, &HFF, &HFF})
            End Select
            w.Write(BVarChar(c.Name))
        Next
        If session.Browse Then
            Dim names As New MemoryStream
            For Each t As String In tables
                names.WriteByte(1)
                names.Write(BitConverter.GetBytes(CUShort(t.Length)), 0, 2)
                names.Write(Encoding.Unicode.GetBytes(t), 0, t.Length * 2)
            Next
            w.Write(CByte(&HA4))
            w.Write(CUShort(names.Length))
            w.Write(names.ToArray())
            Dim info As New MemoryStream
            For i As Integer = 0 To cols.Count - 1
                Dim c As Column = cols(i)
                Dim different As Boolean = Not c.IsExpression AndAlso c.BaseName <> c.Name
                info.WriteByte(CByte(i + 1))
                info.WriteByte(CByte(tables.IndexOf(c.Table) + 1))
                info.WriteByte(CByte(If(c.IsExpression, 4, 0) Or If(c.IsKey, 8, 0) Or If(different, &H20, 0)))
                If different Then info.Write(BVarChar(c.BaseName), 0, 1 + c.BaseName.Length * 2)
            Next
            w.Write(CByte(&HA5))
            w.Write(CUShort(info.Length))
            w.Write(info.ToArray())
        End If

        For Each values As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To cols.Count - 1
                WriteValue(w, cols(i), values(i))
            Next
        Next
        Return rows.Count
    End Function

    ''' <summary>
    ''' The TDS type of a column: from its declared type where it has one, else from its values.
    ''' Integers too large for the declared width are sent as bigint.
    ''' </summary>
    Private Sub SetKind(ByVal c As Column, ByVal decl As String, ByVal values As List(Of Object))
        If decl.Contains("bit") Then
            c.Kind = "bit"
        ElseIf decl.Contains("char") OrElse decl.Contains("text") OrElse decl.Contains("date") Then
            c.Kind = "str"
        ElseIf decl.Contains("image") OrElse decl.Contains("binary") Then
            c.Kind = "bin"
        ElseIf decl.Contains("int") Then
            c.Kind = "int"
            c.Size = If(decl.Contains("bigint"), 8, If(decl.Contains("smallint"), 2, If(decl.Contains("tinyint"), 1, 4)))
        ElseIf decl.Contains("real") OrElse decl.Contains("floa") OrElse decl.Contains("doub") OrElse decl.Contains("dec") OrElse decl.Contains("num") Then
            c.Kind = "float"
        ElseIf values.Count = 0 Then
            c.Kind = "int" : c.Size = 4
        Else
            c.Kind = If(TypeOf values(0) Is Long, "int", If(TypeOf values(0) Is Double, "float", If(TypeOf values(0) Is String, "str", "bin")))
            c.Size = 4
        End If
        If c.Kind = "int" AndAlso values.Any(Function(v) IsNumeric(v) AndAlso Math.Abs(CDbl(v)) > Integer.MaxValue) Then c.Size = 8
    End Sub

    Private Sub WriteValue(ByVal w As BinaryWriter, ByVal c As Column, ByVal v As Object)
        Dim isNull As Boolean = IsDBNull(v)
        Select Case c.Kind
            Case "int"
                If isNull Then w.Write(CByte(0)) : Return
                w.Write(CByte(c.Size))
                w.Write(BitConverter.GetBytes(CLng(v)), 0, c.Size)
            Case "bit"
                If isNull Then w.Write(CByte(0)) : Return
                w.Write(CByte(1))
                w.Write(CByte(If(CBool(v), 1, 0)))
            Case "float"
                If isNull Then w.Write(CByte(0)) : Return
                w.Write(CByte(8))
                w.Write(CDbl(v))
            Case Else
                If isNull Then w.Write(ULong.MaxValue) : Return
                Dim b As Byte() = If(TypeOf v Is Byte(), CType(v, Byte()), If(c.Kind = "str", Encoding.Unicode, Encoding.UTF8).GetBytes(CStr(v)))
                w.Write(CULng(b.Length))
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
        End Select
    End Sub
End Module
