' Stand-in for SQL Server: speaks the TDS 7.4 that SqlClient uses for sentFamilia's jobs and runs each
' statement on a temporary SQLite database after a small T-SQL shim. Start: SqlServer.exe PORT [script.sql ...]
Public Module SqlServer
    Private Db As String
    ' Each client's thread: its SQLite connection, reply and values.
    <ThreadStatic> Private c As SqliteConnection, w As BinaryWriter, ps As Hashtable

    Sub Main(args As String())
        Iniciar(args(0), args.Skip(1).ToArray())
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Iniciar(port As Integer, ParamArray scripts() As String)
        Db = Path.GetTempFileName()
        Abrir()
        For Each s In scripts
            Comando(File.ReadAllText(s)).ExecuteNonQuery()
        Next
        c.Dispose()
        Dim l As New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Hilo(Sub() Servir(l))
    End Sub

    Sub Hilo(s As ThreadStart)
        Call New Thread(s) With {.IsBackground = True}.Start()
    End Sub

    Sub Abrir()
        c = New SqliteConnection("Data Source=" & Db & ";Default Timeout=30")
        c.Open()
        ps = New Hashtable
    End Sub

    Function Comando(sql As String) As SqliteCommand
        Comando = New SqliteCommand(sql, c)
        For Each p As DictionaryEntry In ps
            Comando.Parameters.AddWithValue(p.Key, p.Value)
        Next
    End Function

    Function Hexa(s As String) As Byte()
        Return Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary.Parse(s).Value
    End Function

    Sub Servir(l As TcpListener)
        Dim t = l.AcceptTcpClient(), n = t.GetStream(), r As New BinaryReader(n)
        Hilo(Sub() Servir(l))
        t.NoDelay = True
        Abrir()
        Try
            Do
                Dim typ As Byte, q = Leer(r, typ), o As New MemoryStream
                w = New BinaryWriter(o)
                ps.Clear()
                If typ < &H10 Then q.ReadBytes(q.ReadInt32() - 4)
                If typ = &H12 Then
                    w.Write(Hexa("00000B00060100110001FF10000000000002"))
                ElseIf typ = &H10 Then
                    ' Any login gets this fixed acceptance, whatever user or password was sent;
                    ' SQL Server checks the credentials and refuses a wrong login.
                    w.Write(Hexa("AD0A0001740000040010000000E3080007050904D0003400FD" & New String("0", 24)))
                ElseIf typ = 1 Then
                    Ejecutar(Encoding.Unicode.GetString(q.ReadBytes(q.BaseStream.Length)))
                ElseIf typ = 3 Then
                    Ejecutar(Rpc(q))
                Else
                    ' 5 begin, 7 commit, 8 rollback.
                    Dim j = Math.Max(0, q.ReadUInt16() - 6)
                    w.Write(Hexa("E30B00" & {"08080100000000000000", "09000801000000000000", "0A000801000000000000"}(j) & "00"))
                    ' A begin maps to SQLite's BEGIN IMMEDIATE, which reserves the whole database
                    ' file for writing, while SQL Server locks per row or page.
                    Ejecutar({"BEGIN IMMEDIATE", "COMMIT", "ROLLBACK"}(j))
                End If
                Enviar(n, o.ToArray())
            Loop
        Catch
            c.Dispose() : t.Close()
        End Try
    End Sub

    ' A message: packets up to status bit 0x01.
    Function Leer(r As BinaryReader, ByRef typ As Byte) As BinaryReader
        Dim p As New MemoryStream, hd As Byte()
        Do
            hd = r.ReadBytes(8)
            typ = hd(0)
            Dim b = r.ReadBytes(hd(2) * 256 + hd(3) - 8)
            p.Write(b, 0, b.Length)
        Loop Until (hd(1) And 1) = 1
        p.Position = 0
        Return New BinaryReader(p)
    End Function

    ' sp_executesql: statement, declarations, named values.
    Function Rpc(q As BinaryReader) As String
        q.ReadBytes(6)
        While q.BaseStream.Position < q.BaseStream.Length
            Dim nombre = Encoding.Unicode.GetString(q.ReadBytes(q.ReadByte() * 2)), v As Object = DBNull.Value
            If q.ReadBytes(2)(1) = &H26 Then
                Dim e = q.ReadBytes(q.ReadBytes(2)(1))
                If e.Length > 0 Then ReDim Preserve e(7) : v = BitConverter.ToInt64(e, 0)
            Else
                Dim l = BitConverter.ToUInt16(q.ReadBytes(9), 7)
                If l <> &HFFFF Then v = Encoding.Unicode.GetString(q.ReadBytes(l))
            End If
            If Rpc Is Nothing Then Rpc = v Else If nombre <> "" Then ps.Add(nombre, v)
        End While
    End Function

    ' The reply, in packets of 4096 bytes.
    Sub Enviar(n As Stream, d As Byte())
        For i = 0 To d.Length - 1 Step 4088
            Dim m = Math.Min(4088, d.Length - i)
            n.Write(Hexa((If(i + m = d.Length, &H401, &H400) * 65536 + m + 8).ToString("X8") & "00000100"), 0, 8)
            n.Write(d, i, m)
        Next
    End Sub

    Sub Ejecutar(sql As String)
        Try
            Consultar(sql)
        Catch ex As Exception
            ' SQLite's error as a SQL error; the connection stays usable.
            Dim m = Encoding.Unicode.GetBytes(ex.Message)
            w.BaseStream.SetLength(0)
            ' Every failure goes out as error number 50000, whereas SQL Server gives each error
            ' its own number.
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + m.Length)) : w.Write(50000) : w.Write(CShort(&H1001))
            w.Write(CShort(m.Length \ 2)) : w.Write(m)
            w.Write(Hexa("000000000000FD0200" & New String("0", 20)))
        End Try
    End Sub

    Sub Consultar(sql As String)
        sql = Regex.Replace(Regex.Replace(sql, "(?i)ISNULL\(", "IFNULL("), "(?i)GETDATE\(\)", "datetime('now', 'localtime')")
        ' Table hints in WITH (...) are deleted, so locking hints that SQL Server would honour
        ' have no effect here.
        sql = Regex.Replace(sql, "(?i)DECLARE\s+@\w+\s+AS\s+\w+(\([\d,\s]*\))?|WITH \(.*?\)", "")
        Dim m = Regex.Match(sql, "(?i)SET\s+(@\w+)\s*=\s*(\(.*?\))\s*(?=INSERT|UPDATE|DELETE|SELECT|$)")
        If m.Success Then
            ps(m.Groups(1).Value) = Comando("SELECT " & m.Groups(2).Value).ExecuteScalar()
            sql = sql.Remove(m.Index, m.Length)
        End If
        Using rd = Comando(sql).ExecuteReader()
            If rd.FieldCount = 0 Then
                w.Write(Hexa("FD10000000")) : w.Write(CLng(rd.RecordsAffected))
                Return
            End If
            Dim texto(rd.FieldCount - 1) As Boolean
            w.Write(CByte(&H81)) : w.Write(CShort(rd.FieldCount))
            For i = 0 To rd.FieldCount - 1
                ' Numbers go as float, whatever SQLite stored, so that a column keeps one type.
                Dim k = Type.GetTypeCode(rd.GetFieldType(i)), nombre = Encoding.Unicode.GetBytes(rd.GetName(i))
                texto(i) = k < 3 Or k > 15
                w.Write(Hexa("000000000100" & If(texto(i), "E7401F0904D00034", "6D08")))
                w.Write(CByte(nombre.Length \ 2)) : w.Write(nombre)
            Next
            While rd.Read()
                w.Write(CByte(&HD1))
                For i = 0 To rd.FieldCount - 1
                    Dim v = rd(i)
                    If IsDBNull(v) Then
                        w.Write(Hexa(If(texto(i), "FFFF", "00")))
                    ElseIf texto(i) Then
                        w.Write(CShort(Len(CStr(v)) * 2)) : w.Write(Encoding.Unicode.GetBytes(CStr(v)))
                    Else
                        w.Write(CByte(8)) : w.Write(CDbl(v))
                    End If
                Next
            End While
            w.Write(Hexa("FD1000C100" & New String("0", 16)))
        End Using
    End Sub
End Module
