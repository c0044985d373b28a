' Stand-in for SQL Server (not the real product): one TDS 7.4 connection as SqlClient (Mono's managed SNI) speaks it —
' PRELOGIN (no encryption), LOGIN7, SQLBatch, RPC sp_executesql, ATTENTION — its statements run, one at a time, on one
' PostgreSQL connection to the database named by the lower-cased Initial Catalog.
Class Polaczenie
    Private ReadOnly Klient As TcpClient, Strumien As NetworkStream, Spid As Integer
    Private Pakiet As Integer = 4096, Baza As String = "", PG As NpgsqlConnection
    ' "database:table OID" -> attribute numbers of the table's cdn_bit columns (the ERP's bit), read once per table
    Private Shared ReadOnly Bity As New ConcurrentDictionary(Of String, HashSet(Of Short))
    Private Shared ReadOnly Kolacja As Byte() = {9, 4, &HD0, 0, &H34}   ' SQL_Latin1_General_CP1_CI_AS

    Sub New(k As TcpClient, nr As Integer)
        Klient = k : Strumien = k.GetStream : Spid = nr
        Klient.NoDelay = True
    End Sub

    ' Answers message after message until the client goes. The reset-connection flag (status 0x08) of a pooled connection
    ' needs nothing here: a session keeps no state of its own.
    Sub Obsluz()
        Try
            Do
                Dim h(7) As Byte
                Dim dane = Czytaj(h), o As New MemoryStream, w As New BinaryWriter(o)
                Select Case h(0)
                    Case &H12 : w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 13, 0, &HF, &HA1, 0, 0, 2, 0, 0})
                    Case &H10 : If Not Login(dane, w) Then Wyslij(o) : Exit Do
                    Case 1, 3
                        Wykonaj(dane, h(0) = 3, w)
                        ' an ATTENTION that came meanwhile ends the request: its answer is only the DONE with the attention flag
                        If Klient.Available > 0 Then Czytaj(h) : o.SetLength(0) : Done(w, &HFD, &H20, 0, 0)
                    Case Else : Done(w, &HFD, If(h(0) = 6, &H20, 0), 0, 0)   ' ATTENTION: DONE with the attention flag
                End Select
                Wyslij(o)
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Loguj(Spid & " " & ex.ToString)
        Finally
            If PG IsNot Nothing Then PG.Dispose()
            Klient.Close()
        End Try
    End Sub

    ' One message: its packets up to the one marked end-of-message; h gets the first packet's header.
    Private Function Czytaj(h As Byte()) As Byte()
        Dim o As New MemoryStream, g = h
        Strumien.ReadExactly(h, 0, 8)
        Do
            Dim b(g(2) * 256 + g(3) - 9) As Byte
            Strumien.ReadExactly(b, 0, b.Length)
            o.Write(b, 0, b.Length)
            If (g(1) And 1) <> 0 Then Return o.ToArray
            g = New Byte(7) {}
            Strumien.ReadExactly(g, 0, 8)
        Loop
    End Function

    ' Sends the tokens as tabular-result packets of the negotiated size.
    Private Sub Wyslij(o As MemoryStream)
        Dim dane = o.ToArray, wyj As New MemoryStream, poz = 0, nr = 1
        Do
            Dim n = Math.Min(Pakiet - 8, dane.Length - poz)
            wyj.Write(New Byte() {4, If(poz + n = dane.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, Spid >> 8, Spid And 255, nr And 255, 0}, 0, 8)
            wyj.Write(dane, poz, n)
            poz += n : nr += 1
        Loop While poz < dane.Length
        Strumien.Write(wyj.ToArray, 0, wyj.Length)
    End Sub

    ' LOGIN7: opens PostgreSQL; answers ENVCHANGE database (Initial Catalog exactly as sent), collation, packet size, LOGINACK.
    ' A database it can't open is error 911 (with 4060 SqlClient would try again after 10 s).
    Private Function Login(d As Byte(), w As BinaryWriter) As Boolean
        Pakiet = BitConverter.ToInt32(d, 8)
        Baza = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), 2 * BitConverter.ToUInt16(d, 70))
        Try
            PG = New NpgsqlConnection(Ustawienia("PG") & ";Database=" & If(Baza = "", Ustawienia("Baza_Domyslna"), Baza).ToLowerInvariant)
            PG.Open()
        Catch ex As Exception
            Loguj(Spid & " login to """ & Baza & """: " & ex.Message)
            Blad(w, 911, "Cannot open database """ & Baza & """ requested by the login. " & ex.Message)
            Done(w, &HFD, 2, 0, 0)
            Return False
        End Try
        If Ustawienia("Log_Wszystko") = "1" Then Loguj(Spid & " login to """ & Baza & """")
        Env(w, 1, Baza, "master")
        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Kolacja) : w.Write(CByte(0))
        Env(w, 4, Pakiet.ToString, Pakiet.ToString)
        w.Write(CByte(&HAD)) : w.Write(CUShort(28)) : w.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarchar(w, "SqlServer") : w.Write(New Byte() {13, 0, &HF, &HA1})
        Done(w, &HFD, 0, 0, 0)
        Return True
    End Function

    ' Runs one SQLBatch or sp_executesql call: each PostgreSQL statement of its translation in turn, the first one that
    ' returns rows as the batch's one result set, a DONE (DONEINPROC in an RPC) with the count per statement, and for the
    ' first failure an ERROR token with PostgreSQL's message.
    Private Sub Wykonaj(d As Byte(), rpc As Boolean, w As BinaryWriter)
        Dim zapytanie = "", sql = "", byl = False, zle = False, parametry As New List(Of NpgsqlParameter), token = If(rpc, &HFF, &HFD)
        Try
            zapytanie = If(rpc, SpExecuteSql(d, parametry), Encoding.Unicode.GetString(d, BitConverter.ToInt32(d, 0), d.Length - BitConverter.ToInt32(d, 0)))
            If Ustawienia("Log_Wszystko") = "1" Then Loguj(Spid & " " & zapytanie)
            Dim polecenia = TSql.Translate(zapytanie)
            For i = 0 To polecenia.Count - 1
                sql = polecenia(i)
                Dim status = If(rpc OrElse i < polecenia.Count - 1, 1, 0), o As New MemoryStream, t As New BinaryWriter(o)
                Using cmd As New NpgsqlCommand(sql, PG)
                    For Each p In parametry : cmd.Parameters.Add(p.Clone) : Next
                    Using r = cmd.ExecuteReader
                        If r.FieldCount = 0 Then
                            r.Close()
                            Dim komenda = Array.IndexOf(New String() {"insert", "delete", "update"}, Regex.Match(sql, "\w+").Value.ToLowerInvariant)
                            If komenda < 0 OrElse r.RecordsAffected < 0 Then Done(t, token, status, 0, 0) Else Done(t, token, status Or &H10, &HC3 + komenda, r.RecordsAffected)
                        Else
                            Dim kolumny = r.GetColumnSchema, wiersze As New List(Of Object())
                            While r.Read
                                Dim v(r.FieldCount - 1) As Object
                                r.GetValues(v) : wiersze.Add(v)
                            End While
                            r.Close()
                            If Not byl Then Wynik(t, kolumny, wiersze, zapytanie)
                            byl = True
                            Done(t, token, status Or &H10, &HC1, wiersze.Count)
                        End If
                    End Using
                End Using
                w.Write(o.ToArray)
            Next
        Catch ex As Exception
            Dim tekst = If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message)
            Loguj(Spid & If(TypeOf ex Is PostgresException, " PostgreSQL: ", " ") & tekst & vbLf & "  T-SQL: " & zapytanie & If(sql = "", "", vbLf & "  PostgreSQL: " & sql))
            Blad(w, 50000, tekst)
            zle = True
            If Not rpc Then Done(w, &HFD, 2, 0, 0)
        End Try
        If rpc Then w.Write(CByte(&H79)) : w.Write(If(zle, 1, 0)) : Done(w, &HFE, If(zle, 2, 0), 0, 0)
    End Sub

    ' RPC: sp_executesql (ProcID 10 or by name) — returns its statement and puts its parameters (from the third on) in parametry.
    Private Function SpExecuteSql(d As Byte(), parametry As List(Of NpgsqlParameter)) As String
        Dim p = BitConverter.ToInt32(d, 0), n = BitConverter.ToUInt16(d, p), nazwa As String, wartosci As New List(Of Object)
        If n = &HFFFF Then nazwa = BitConverter.ToUInt16(d, p + 2).ToString : p += 6 Else nazwa = Encoding.Unicode.GetString(d, p + 2, 2 * n) : p += 4 + 2 * n
        If nazwa <> "10" AndAlso Not nazwa.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("RPC " & nazwa & " is not supported")
        While p < d.Length AndAlso d(p) <> &H80 AndAlso d(p) <> &HFF
            Dim nazwaP = Encoding.Unicode.GetString(d, p + 1, 2 * d(p)).TrimStart("@"c)
            p += 2 + 2 * d(p)
            Dim v = Wartosc(d, p)
            ' strings go as PostgreSQL's unknown type, so that they compare as the column they meet (citext)
            If wartosci.Count >= 2 Then parametry.Add(If(TypeOf v Is String OrElse v Is DBNull.Value, New NpgsqlParameter(nazwaP, NpgsqlDbType.Unknown) With {.Value = v}, New NpgsqlParameter(nazwaP, v)))
            wartosci.Add(v)
        End While
        Return wartosci(0)
    End Function

    ' One RPC parameter: TYPE_INFO and value; p moves past it. bit comes as smallint (the schema keeps the ERP's bit so).
    Private Shared Function Wartosc(d As Byte(), ByRef p As Integer) As Object
        Dim typ = d(p), n As Integer, b As Byte()
        Select Case typ
            Case &H26, &H68, &H6D, &H6F, &H24, &H6A, &H6C   ' INTN BITN FLTN DATETIMN GUID: maxlen; DECIMALN NUMERICN: maxlen, precision, scale
                Dim skala = If(typ = &H6A OrElse typ = &H6C, d(p + 3), 0)
                p += If(typ = &H6A OrElse typ = &H6C, 4, 2)
                n = d(p) : p += 1 + n
                If n = 0 Then Return DBNull.Value
                Dim q = p - n
                Select Case typ
                    Case &H26
                        If n = 1 Then Return CShort(d(q))
                        If n = 2 Then Return BitConverter.ToInt16(d, q)
                        If n = 4 Then Return BitConverter.ToInt32(d, q)
                        Return BitConverter.ToInt64(d, q)
                    Case &H68 : Return CShort(d(q))
                    Case &H6D : Return If(n = 4, BitConverter.ToSingle(d, q), BitConverter.ToDouble(d, q))
                    Case &H6F
                        If n = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, q)).AddMinutes(BitConverter.ToUInt16(d, q + 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(d, q)).AddTicks(BitConverter.ToUInt32(d, q + 4) * 100000L \ 3)
                    Case &H24
                        Dim g(15) As Byte
                        Array.Copy(d, q, g, 0, 16)
                        Return New Guid(g)
                    Case Else
                        Dim m(15) As Byte
                        Array.Copy(d, q + 1, m, 0, n - 1)
                        Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), d(q) = 0, skala)
                End Select
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD   ' NVARCHAR VARCHAR NCHAR CHAR (+ collation), VARBINARY BINARY; maxlen FFFF = PLP
                Dim max = BitConverter.ToUInt16(d, p + 1), o As New MemoryStream
                p += If(typ = &HA5 OrElse typ = &HAD, 3, 8)
                If max <> &HFFFF Then
                    n = BitConverter.ToUInt16(d, p) : p += 2
                    If n = &HFFFF Then Return DBNull.Value
                    o.Write(d, p, n) : p += n
                Else
                    p += 8
                    If BitConverter.ToInt64(d, p - 8) = -1 Then Return DBNull.Value
                    Do
                        n = BitConverter.ToInt32(d, p) : p += 4
                        If n = 0 Then Exit Do
                        o.Write(d, p, n) : p += n
                    Loop
                End If
                b = o.ToArray
            Case &H63, &H23, &H22   ' NTEXT TEXT (+ collation), IMAGE: maxlen and length of 4 bytes
                p += If(typ = &H22, 5, 10)
                n = BitConverter.ToInt32(d, p) : p += 4
                If n = -1 Then Return DBNull.Value
                b = New Byte(n - 1) {}
                Array.Copy(d, p, b, 0, n) : p += n
            Case Else
                Throw New NotSupportedException("RPC parameter type 0x" & typ.ToString("X2") & " is not supported")
        End Select
        If typ = &HA5 OrElse typ = &HAD OrElse typ = &H22 Then Return b
        If typ = &HE7 OrElse typ = &HEF OrElse typ = &H63 Then Return Encoding.Unicode.GetString(b)
        Return Encoding.Latin1.GetString(b)
    End Function

    ' COLMETADATA and ROW tokens of the result set. Column names as the T-SQL text spells them, else as the schema files
    ' do, else as PostgreSQL gives them; "" for unnamed expressions. int8 goes as int unless a value needs more.
    Private Sub Wynik(t As BinaryWriter, kolumny As IList(Of NpgsqlDbColumn), wiersze As List(Of Object()), zapytanie As String)
        Dim nazwy As New Dictionary(Of String, String)   ' identifiers of the T-SQL text -> spelling; "" for a function's name
        For Each m As Match In Regex.Matches(zapytanie, "(?<n>[\p{L}_@#][\p{L}\d_@#$]*)(?<f>\s*\()?")
            Dim k = m.Groups("n").Value.ToLowerInvariant
            If Not nazwy.ContainsKey(k) OrElse (nazwy(k) = "" AndAlso Not m.Groups("f").Success) Then nazwy(k) = If(m.Groups("f").Success, "", m.Groups("n").Value)
        Next
        Dim ile = kolumny.Count, typy(ile - 1) As Byte, rozmiar(ile - 1) As Integer, precyzja(ile - 1) As Byte, skala(ile - 1) As Byte
        t.Write(CByte(&H81)) : t.Write(CUShort(ile))
        For i = 0 To ile - 1
            Dim c = kolumny(i), dt = c.DataType, k = c.ColumnName.ToLowerInvariant, j = i
            If dt Is GetType(Boolean) OrElse (dt Is GetType(Short) AndAlso Bit(c)) Then
                typy(i) = &H68 : rozmiar(i) = 1
            ElseIf dt Is GetType(Short) OrElse dt Is GetType(Integer) OrElse dt Is GetType(Long) Then
                typy(i) = &H26 : rozmiar(i) = If(dt Is GetType(Short), 2, 4)
                If wiersze.Exists(Function(x) TypeOf x(j) Is Long AndAlso (x(j) > Integer.MaxValue OrElse x(j) < Integer.MinValue)) Then rozmiar(i) = 8
            ElseIf dt Is GetType(Decimal) Then
                typy(i) = &H6A : precyzja(i) = If(c.NumericPrecision, 38)
                skala(i) = If(c.NumericScale, wiersze.Select(Function(x) If(TypeOf x(j) Is Decimal, (Decimal.GetBits(x(j))(3) >> 16) And 255, 0)).DefaultIfEmpty(0).Max)
            ElseIf dt Is GetType(Double) OrElse dt Is GetType(Single) Then
                typy(i) = &H6D : rozmiar(i) = 8
            ElseIf dt Is GetType(Date) OrElse dt Is GetType(DateOnly) Then
                typy(i) = &H6F : rozmiar(i) = 8
            ElseIf dt Is GetType(Byte()) Then
                typy(i) = &HA5 : rozmiar(i) = &HFFFF
            Else
                typy(i) = &HE7 : rozmiar(i) = If(dt Is GetType(String) AndAlso If(c.ColumnSize, 0) > 0 AndAlso c.ColumnSize <= 4000, 2 * c.ColumnSize, &HFFFF)
                For Each x In wiersze
                    If x(i) IsNot DBNull.Value Then x(i) = Convert.ToString(x(i), CultureInfo.InvariantCulture)
                Next
            End If
            t.Write(0) : t.Write(CUShort(1)) : t.Write(typy(i))
            Select Case typy(i)
                Case &H6A : t.Write(New Byte() {17, precyzja(i), skala(i)})
                Case &HE7 : t.Write(CUShort(rozmiar(i))) : t.Write(Kolacja)
                Case &HA5 : t.Write(CUShort(rozmiar(i)))
                Case Else : t.Write(CByte(rozmiar(i)))
            End Select
            BVarchar(t, If(k = "?column?" OrElse k = "case" OrElse k = "coalesce", "", If(nazwy.ContainsKey(k), nazwy(k), If(Pisownia.ContainsKey(k), Pisownia(k), c.ColumnName))))
        Next
        For Each x In wiersze
            t.Write(CByte(&HD1))
            For i = 0 To ile - 1
                Dim v = x(i), nul = v Is DBNull.Value
                Select Case typy(i)
                    Case &H26, &H68, &H6D, &H6F, &H6A
                        t.Write(CByte(If(nul, 0, If(typy(i) = &H6A, 17, rozmiar(i)))))
                        If nul Then Continue For
                        Select Case typy(i)
                            Case &H26 : t.Write(BitConverter.GetBytes(CLng(v)), 0, rozmiar(i))
                            Case &H68 : t.Write(CByte(If(CBool(v), 1, 0)))
                            Case &H6D : t.Write(CDbl(v))
                            Case &H6F
                                Dim data As Date = If(TypeOf v Is DateOnly, CType(v, DateOnly).ToDateTime(TimeOnly.MinValue), v), dni = (data.Date - New Date(1900, 1, 1)).Days, tyk = CInt(Math.Round(data.TimeOfDay.Ticks * 3 / 100000.0))
                                If tyk = 25920000 Then tyk = 0 : dni += 1
                                t.Write(dni) : t.Write(tyk)
                            Case Else
                                Dim s = SqlDecimal.ConvertToPrecScale(New SqlDecimal(CDec(v)), precyzja(i), skala(i))
                                t.Write(CByte(If(s.IsPositive, 1, 0)))
                                For Each x4 In s.Data : t.Write(x4) : Next
                        End Select
                    Case Else   ' NVARCHAR, VARBINARY: length and bytes, or PLP (total length, one chunk, terminator)
                        Dim b As Byte() = Nothing
                        If Not nul Then b = If(TypeOf v Is Byte(), v, Encoding.Unicode.GetBytes(CStr(v)))
                        If rozmiar(i) <> &HFFFF Then
                            t.Write(CUShort(If(nul, &HFFFF, b.Length)))
                            If Not nul Then t.Write(b)
                        Else
                            t.Write(If(nul, -1L, CLng(b.Length)))
                            If nul Then Continue For
                            If b.Length > 0 Then t.Write(b.Length) : t.Write(b)
                            t.Write(0)
                        End If
                End Select
            Next
        Next
    End Sub

    ' Whether a smallint column is the schema's cdn_bit domain (PostgreSQL describes it by its base type).
    Private Function Bit(c As NpgsqlDbColumn) As Boolean
        If c.TableOID = 0 Then Return False
        Dim zbior As HashSet(Of Short) = Nothing
        If Not Bity.TryGetValue(PG.Database & ":" & c.TableOID, zbior) Then
            zbior = New HashSet(Of Short)
            Using cmd As New NpgsqlCommand("SELECT a.attnum FROM pg_attribute a JOIN pg_type t ON t.oid = a.atttypid WHERE a.attrelid = @oid AND t.typname = 'cdn_bit'", PG)
                cmd.Parameters.AddWithValue("oid", NpgsqlDbType.Oid, c.TableOID)
                Using r = cmd.ExecuteReader
                    While r.Read : zbior.Add(r.GetInt16(0)) : End While
                End Using
            End Using
            Bity(PG.Database & ":" & c.TableOID) = zbior
        End If
        Return zbior.Contains(c.ColumnAttributeNumber)
    End Function

    Private Shared Sub BVarchar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Shared Sub Env(w As BinaryWriter, typ As Byte, nowa As String, stara As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + 2 * (nowa.Length + stara.Length))) : w.Write(typ) : BVarchar(w, nowa) : BVarchar(w, stara)
    End Sub

    Private Shared Sub Done(w As BinaryWriter, token As Byte, status As Integer, komenda As Integer, ile As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(komenda)) : w.Write(ile)
    End Sub

    Private Shared Sub Blad(w As BinaryWriter, numer As Integer, tekst As String)
        If tekst.Length > 4000 Then tekst = tekst.Substring(0, 4000)
        w.Write(CByte(&HAA)) : w.Write(CUShort(32 + 2 * tekst.Length)) : w.Write(numer) : w.Write(New Byte() {1, 16})
        w.Write(CUShort(tekst.Length)) : w.Write(Encoding.Unicode.GetBytes(tekst)) : BVarchar(w, "SqlServer") : w.Write(CByte(0)) : w.Write(1)
    End Sub
End Class
