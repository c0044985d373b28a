' Stand-in for SQL Server (not the real product): turns one T-SQL batch that the service sends into the PostgreSQL
' statements that do the same, by rules: TOP n -> LIMIT n, ISNULL -> COALESCE, GETDATE() -> LOCALTIMESTAMP, CONVERT -> CAST,
' + between strings -> ||, @@IDENTITY -> lastval(), [names] and "names" -> bare names, N'...' -> '...', alias = expr ->
' expr AS alias, DECLARE/EXEC .. OUTPUT/SELECT @a -> a call of the function, SET options dropped, and the service's
' IF NOT EXISTS (.. sys.objects ..) CREATE TABLE bootstrap -> CREATE TABLE IF NOT EXISTS. Parameters (@Baza) stay.
Imports System.Text.RegularExpressions

''' <summary>
''' Unlike SQL Server, which runs any statement an IF guards, this translator lets only SET, CREATE,
''' BEGIN and END follow the IF. Any other statement under it throws NotSupportedException.
''' </summary>
Public Module TSql
    ' strings, [names], "names", comments, variables, words, numbers, blanks, two-character operators, any other character
    Private ReadOnly Leksem As New Regex("N?'(?:[^']|'')*'|\[[^\]]*\]|""[^""]*""|--[^\n]*|/\*[\s\S]*?\*/|@@?\w+|[\p{L}_#][\w$#]*|\d+(?:\.\d+)?(?:[eE][-+]?\d+)?|\s+|<>|!=|>=|<=|.", RegexOptions.Compiled)
    Private ReadOnly Nazwa As New Regex("^[\p{L}_#][\w$#]*$")
    Private ReadOnly KoniecListy As New HashSet(Of String)({"FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "OFFSET", "OPTION"})
    ' the text columns of the stand-in's databases (from the db/*.sql files), for + and ISNULL
    Private ReadOnly Tekstowe As New Lazy(Of HashSet(Of String))(AddressOf WczytajTekstowe)

    Public Function Translate(batch As String) As List(Of String)
        Dim t As New List(Of String)
        For Each m As Match In Leksem.Matches(batch)
            Dim s = m.Value
            If s.StartsWith("N'") Then
                s = s.Substring(1)
            ElseIf s.Length > 1 AndAlso (s.StartsWith("[") OrElse s.StartsWith("""")) Then
                s = s.Substring(1, s.Length - 2)
                If Not Nazwa.IsMatch(s) Then s = """" & s & """"
            ElseIf s.StartsWith("--") OrElse s.StartsWith("/*") Then
                s = " "
            End If
            t.Add(s)
        Next
        ' statements: split on ; and before a statement keyword, outside parentheses
        Dim zdania As New List(Of List(Of String)), z As New List(Of String), gl = 0, przypadki = 0
        For Each s In t
            Dim u = s.ToUpperInvariant
            If u = "CASE" Then przypadki += 1
            If gl = 0 AndAlso (s = ";" OrElse NoweZdanie(u, z, przypadki)) Then
                zdania.Add(z) : z = New List(Of String)
                If s = ";" Then Continue For
            End If
            If u = "END" AndAlso przypadki > 0 Then przypadki -= 1
            If s = "(" Then gl += 1
            If s = ")" Then gl -= 1
            z.Add(s)
        Next
        zdania.Add(z)

        Dim wynik As New List(Of String), wywolanie As String = Nothing, wyjscie As New List(Of String), warunek = False, blok = False
        For Each z In zdania
            Dim p = Slowo(z, 0), i0 = Nast(z, 0), zmienne = p = "SELECT" AndAlso Slowo(z, i0 + 1).StartsWith("@")
            If wywolanie IsNot Nothing AndAlso Not zmienne AndAlso p <> "" Then wynik.Add("SELECT * FROM " & wywolanie) : wywolanie = Nothing
            ' A statement under the IF other than SET, CREATE, BEGIN or END throws here, where SQL
            ' Server would run it.
            If warunek AndAlso Not {"", "BEGIN", "END", "SET", "CREATE"}.Contains(p) Then Throw New NotSupportedException("statement under IF: " & Tekst(z))
            Select Case p
                Case ""
                Case "BEGIN", "END"
                    If Nast(z, i0 + 1) < z.Count Then Throw New NotSupportedException(Tekst(z))
                    blok = p = "BEGIN" AndAlso warunek
                    If p = "END" Then warunek = False
                Case "SET"
                    ' SET @v = value throws here, though SQL Server assigns the variable.
                    If Slowo(z, i0 + 1).StartsWith("@") Then Throw New NotSupportedException("SET of a variable: " & Tekst(z))
                Case "DECLARE"
                    ' DECLARE @v type = value throws here, though SQL Server accepts an initial
                    ' value in DECLARE. A DECLARE without one produces no PostgreSQL statement at
                    ' all.
                    If z.Contains("=") Then Throw New NotSupportedException("DECLARE with a value: " & Tekst(z))
                Case "IF"
                    ' Only the IF NOT EXISTS check against sys.objects is accepted. SQL Server
                    ' takes any condition, but any other IF throws here.
                    If Not Regex.IsMatch(Tekst(z), "(?is)^\s*IF\s+NOT\s+EXISTS\s*\(\s*SELECT\b.*\bsys\s*\.\s*objects\b") Then Throw New NotSupportedException("IF: " & Tekst(z))
                    warunek = True
                Case "EXEC", "EXECUTE"
                    Dim k = Nast(z, i0 + 1), e = k
                    ' EXEC of a variable throws here, though SQL Server accepts it.
                    If Slowo(z, k).StartsWith("@") Then Throw New NotSupportedException(Tekst(z))
                    Do While e + 2 < z.Count AndAlso z(e + 1) = "." : e += 2 : Loop
                    Dim wejscie As New List(Of String)
                    wyjscie.Clear()
                    For Each a In Argumenty(z, e + 1, z.Count)
                        Dim o = Poprz(z, a.Item2 - 1), s = Nast(z, a.Item1)
                        If s > o Then Continue For
                        If {"OUTPUT", "OUT"}.Contains(z(o).ToUpperInvariant) Then
                            wyjscie.Add(z(s).TrimStart("@"c))
                        Else
                            If z(s).StartsWith("@") AndAlso z(Nast(z, s + 1)) = "=" Then z(s) = z(s).Substring(1) : z(Nast(z, s + 1)) = "=>"
                            wejscie.Add(Przepisz(z.GetRange(s, o - s + 1)))
                        End If
                    Next
                    wywolanie = Tekst(z.GetRange(k, e - k + 1)) & "(" & String.Join(", ", wejscie) & ")"
                    If wyjscie.Count = 0 Then wynik.Add("SELECT * FROM " & wywolanie) : wywolanie = Nothing
                Case Else
                    If zmienne Then
                        ' SELECT @a, @b after EXEC proc .., @a OUTPUT, @b OUTPUT: the function's values, unnamed, in the order asked
                        If wywolanie Is Nothing Then Throw New NotSupportedException("variables: " & Tekst(z))
                        Dim kolumny As New List(Of String)
                        For Each a In Argumenty(z, i0 + 1, z.Count)
                            Dim v = Tekst(z.GetRange(a.Item1, a.Item2 - a.Item1)).Trim.TrimStart("@"c)
                            If Not wyjscie.Contains(v, StringComparer.OrdinalIgnoreCase) Then Throw New NotSupportedException("variable @" & v)
                            kolumny.Add("o." & v & " AS ""?column?""")
                        Next
                        wynik.Add("SELECT " & String.Join(", ", kolumny) & " FROM " & wywolanie & " AS o(" & String.Join(", ", wyjscie) & ")")
                        wywolanie = Nothing
                    ElseIf p = "CREATE" AndAlso Slowo(z, i0 + 1) = "TABLE" Then
                        Tabela(z)
                        If warunek Then z.Insert(Nast(z, Nast(z, i0 + 1) + 1), "IF NOT EXISTS ")
                        If Not blok Then warunek = False
                        wynik.Add(Przepisz(z))
                    Else
                        wynik.Add(Przepisz(z))
                    End If
            End Select
        Next
        If wywolanie IsNot Nothing Then wynik.Add("SELECT * FROM " & wywolanie)
        Return wynik
    End Function

    Private Function NoweZdanie(u As String, z As List(Of String), przypadki As Integer) As Boolean
        Dim p = Slowo(z, 0), o = Poprz(z, z.Count - 1)
        If p = "" Then Return False
        Dim po = If(o < 0, "", z(o).ToUpperInvariant)
        Select Case u
            Case "DECLARE", "EXEC", "EXECUTE", "IF", "BEGIN", "CREATE", "ALTER", "DROP", "TRUNCATE" : Return True
            Case "END" : Return przypadki = 0
            Case "SET" : Return p <> "UPDATE"
            Case "INSERT", "UPDATE", "DELETE" : Return po <> "ON" AndAlso po <> "FOR"
            Case "SELECT" : Return Not {"INSERT", "CREATE", "WITH"}.Contains(p) AndAlso Not {"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(po)
        End Select
        Return False
    End Function

    ' CREATE TABLE: IDENTITY, SQL Server's types, CLUSTERED, ASC/DESC of keys, ON [PRIMARY]
    Private Sub Tabela(z As List(Of String))
        For i = 0 To z.Count - 1
            Dim u = z(i).ToUpperInvariant, j = Nast(z, i + 1), k = Poprz(z, i - 1), pk = Poprz(z, k - 1)
            If u = "IDENTITY" AndAlso j < z.Count AndAlso z(j) = "(" Then
                Wyczysc(z, j, Zamykajacy(z, j)) : z(i) = "GENERATED BY DEFAULT AS IDENTITY"
            ElseIf {"CLUSTERED", "NONCLUSTERED", "ASC", "DESC"}.Contains(u) Then
                z(i) = ""
            ElseIf (u = "ON" AndAlso Slowo(z, j) = "PRIMARY" AndAlso Slowo(z, j + 1) <> "KEY") OrElse u = "TEXTIMAGE_ON" Then
                z(i) = "" : z(j) = ""
            ElseIf pk >= 0 AndAlso Nazwa.IsMatch(z(k)) AndAlso {"(", ","}.Contains(z(pk)) AndAlso Nazwa.IsMatch(z(i)) Then
                Dim e = If(j < z.Count AndAlso z(j) = "(", Zamykajacy(z, j), i)
                Dim nowy = Typ(Tekst(z.GetRange(i, e - i + 1)), True)
                Wyczysc(z, i, e) : z(i) = nowy
            End If
        Next
    End Sub

    Private Function Typ(s As String, ddl As Boolean) As String
        Dim m = Regex.Match(s.Trim, "^(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*\d+\s*)?\))?$")
        Select Case m.Groups(1).Value.ToLowerInvariant
            Case "nvarchar", "varchar", "nchar", "char", "ntext", "text", "sysname"
                If ddl Then Return "citext"
                Return If(m.Groups(2).Value = "" OrElse m.Groups(2).Value.ToLowerInvariant = "max", "text", "varchar(" & m.Groups(2).Value & ")")
            Case "datetime", "datetime2", "smalldatetime" : Return "timestamp"
            ' Outside CREATE TABLE, bit becomes smallint, so CONVERT(bit, 5) gives 5 here where
            ' SQL Server gives 1.
            Case "bit" : Return If(ddl, "cdn_bit", "smallint")
            Case "tinyint" : Return "smallint"
            Case "money", "smallmoney" : Return "numeric(19,4)"
            Case "float" : Return "float8"
            Case "uniqueidentifier" : Return "uuid"
            Case "varbinary", "binary", "image" : Return "bytea"
        End Select
        Return s
    End Function

    ' expressions of one statement
    Private Function Przepisz(z As List(Of String)) As String
        Dim i = 0
        Do While i < z.Count                    ' SELECT [DISTINCT] TOP n / TOP (n) -> LIMIT n at the end of that (sub)query
            If z(i).ToUpperInvariant = "SELECT" Then
                Dim j = Nast(z, i + 1)
                If {"DISTINCT", "ALL"}.Contains(Slowo(z, j)) Then j = Nast(z, j + 1)
                If Slowo(z, j) = "TOP" Then
                    Dim k = Nast(z, j + 1), e = If(z(k) = "(", Zamykajacy(z, k), k)
                    ' TOP n PERCENT and TOP n WITH TIES are both valid in SQL Server, but both
                    ' throw here.
                    If {"PERCENT", "WITH"}.Contains(Slowo(z, e + 1)) Then Throw New NotSupportedException("TOP .. " & Slowo(z, e + 1))
                    Dim n = Tekst(z.GetRange(k, e - k + 1)), koniec = KoniecZapytania(z, i, False)
                    ' TOP in a query followed by UNION, EXCEPT or INTERSECT at its own depth
                    ' throws here, though SQL Server accepts it.
                    If koniec < z.Count AndAlso z(koniec) <> ")" Then Throw New NotSupportedException("TOP with " & z(koniec))
                    z.Insert(koniec, " LIMIT " & n & " ")
                    Wyczysc(z, j, e)
                End If
            End If
            i += 1
        Loop
        For i = z.Count - 1 To 0 Step -1        ' SELECT alias = expr -> expr AS alias
            If z(i).ToUpperInvariant = "SELECT" Then
                Dim pozycje = Argumenty(z, i + 1, KoniecZapytania(z, i, True))
                For x = pozycje.Count - 1 To 0 Step -1
                    Dim a = Nast(z, pozycje(x).Item1), r = Nast(z, a + 1)
                    If r < z.Count AndAlso z(r) = "=" AndAlso r < pozycje(x).Item2 Then
                        If Not Nazwa.IsMatch(z(a)) Then Throw New NotSupportedException("select " & z(a) & " =")
                        z.Insert(pozycje(x).Item2, " AS " & z(a) & " ") : z(a) = "" : z(r) = ""
                    End If
                Next
            End If
        Next
        i = 0
        Do While i < z.Count                    ' functions
            Dim u = z(i).ToUpperInvariant, j = Nast(z, i + 1)
            If u = "@@IDENTITY" Then
                z(i) = "lastval()"
            ElseIf j < z.Count AndAlso z(j) = "(" Then
                Dim k = Zamykajacy(z, j), a = Argumenty(z, j + 1, k)
                Select Case u
                    Case "GETDATE", "SYSDATETIME" : z(i) = "LOCALTIMESTAMP" : Wyczysc(z, j, k)
                    ' SCOPE_IDENTITY() becomes lastval(), the last sequence value taken anywhere
                    ' in the session. Unlike SQL Server, it is not limited to the current scope.
                    Case "SCOPE_IDENTITY" : z(i) = "lastval"
                    Case "ISNULL"           ' ISNULL keeps the first argument's type: a number in place of missing text is text
                        z(i) = "COALESCE"
                        If a.Count = 2 AndAlso CzyTekst(z, a(0).Item1, a(0).Item2 - 1) Then
                            Dim n = Nast(z, a(1).Item1)
                            If Regex.IsMatch(z(n), "^\d") AndAlso Nast(z, n + 1) = k Then z(n) = "'" & z(n) & "'"
                        End If
                    Case "CONVERT"          ' CONVERT(type, x[, style]) -> CAST(x AS type)
                        If a.Count < 2 Then Throw New NotSupportedException("CONVERT")
                        Dim nowy = Typ(Tekst(z.GetRange(a(0).Item1, a(0).Item2 - a(0).Item1)), False)
                        Wyczysc(z, a(0).Item1, a(1).Item1 - 1)
                        If a.Count > 2 Then Wyczysc(z, a(1).Item2, k - 1)
                        z(i) = "CAST" : z.Insert(k, " AS " & nowy)
                    Case "CAST"
                        Dim p = z.FindLastIndex(k, k - j, Function(s) s.ToUpperInvariant = "AS")
                        If p > j Then
                            Dim nowy = Typ(Tekst(z.GetRange(p + 1, k - p - 1)), False)
                            Wyczysc(z, p + 1, k - 1) : z(p + 1) = " " & nowy
                        End If
                End Select
            End If
            i += 1
        Loop
        ' + between strings -> ||: a chain a + b + c with a string literal or a text column among its operands
        Dim lancuch As New Dictionary(Of Integer, Integer), dalej As New Dictionary(Of Integer, Integer), tekstowe As New HashSet(Of Integer)
        For i = 0 To z.Count - 1
            If z(i) <> "+" Then Continue For
            Dim l = Poprz(z, i - 1), ls = l, r = Nast(z, i + 1), re = r
            If l >= 0 AndAlso z(l) = ")" Then
                ls = Otwierajacy(z, l)
                If Poprz(z, ls - 1) >= 0 AndAlso Nazwa.IsMatch(z(Poprz(z, ls - 1))) Then ls = Poprz(z, ls - 1)
            End If
            Do While ls >= 2 AndAlso z(ls - 1) = "." : ls -= 2 : Loop
            If r < z.Count AndAlso z(r) = "(" Then re = Zamykajacy(z, r)
            Do While re + 2 < z.Count AndAlso z(re + 1) = "." : re += 2 : Loop
            If Nazwa.IsMatch(z(Math.Min(re, z.Count - 1))) AndAlso Nast(z, re + 1) < z.Count AndAlso z(Nast(z, re + 1)) = "(" Then re = Zamykajacy(z, Nast(z, re + 1))
            Dim g = If(dalej.ContainsKey(i), dalej(i), i)
            lancuch(i) = g : dalej(Nast(z, re + 1)) = g
            If (l >= 0 AndAlso CzyTekst(z, ls, l)) OrElse CzyTekst(z, r, re) Then tekstowe.Add(g)
        Next
        For Each p In lancuch
            If tekstowe.Contains(p.Value) Then z(p.Key) = "||"
        Next
        For i = 0 To z.Count - 1                ' table hints and index options: WITH (NOLOCK), WITH (PAD_INDEX = OFF, ..)
            If z(i).ToUpperInvariant = "WITH" AndAlso Nast(z, i + 1) < z.Count AndAlso z(Nast(z, i + 1)) = "(" Then Wyczysc(z, i, Zamykajacy(z, Nast(z, i + 1)))
        Next
        Return Tekst(z).Trim
    End Function

    ' is the expression z(s..e) text: a string, a text column, a CAST to text, or a sub-query selecting one of these
    Private Function CzyTekst(z As List(Of String), s As Integer, e As Integer) As Boolean
        Do While s <= e AndAlso s < z.Count AndAlso (z(s).Trim = "" OrElse z(s) = "(" OrElse {"SELECT", "DISTINCT"}.Contains(z(s).ToUpperInvariant))
            s += 1
        Loop
        If s > e OrElse s >= z.Count Then Return False
        If z(s).StartsWith("'") Then Return True
        If z(s).ToUpperInvariant = "CAST" Then Return Regex.IsMatch(Tekst(z.GetRange(s, e - s + 1)), "(?i)\bAS\s+(varchar|text|citext)\b")
        Do While s + 2 <= e AndAlso z(s + 1) = "." : s += 2 : Loop
        Return Tekstowe.Value.Contains(z(s))
    End Function

    Private Function WczytajTekstowe() As HashSet(Of String)
        Dim wynik As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim d = New IO.DirectoryInfo(AppContext.BaseDirectory)
        Do Until d Is Nothing OrElse IO.Directory.Exists(IO.Path.Combine(d.FullName, "db"))
            d = d.Parent
        Loop
        If d Is Nothing Then Return wynik
        For Each f In IO.Directory.GetFiles(IO.Path.Combine(d.FullName, "db"), "*.sql")
            For Each m As Match In Regex.Matches(IO.File.ReadAllText(f), "(\w+)\s+(?:citext|varchar|text)\b", RegexOptions.IgnoreCase)
                wynik.Add(m.Groups(1).Value)
            Next
        Next
        Return wynik
    End Function

    ' end of the query whose SELECT is at i: the ")" around it, a following UNION-like keyword, or the end; with lista, the
    ' end of its column list
    Private Function KoniecZapytania(z As List(Of String), i As Integer, lista As Boolean) As Integer
        Dim g = 0
        For k = i + 1 To z.Count - 1
            If z(k) = "(" Then g += 1
            If z(k) = ")" Then g -= 1
            If g < 0 OrElse (g = 0 AndAlso {"UNION", "EXCEPT", "INTERSECT"}.Contains(z(k).ToUpperInvariant)) Then Return k
            If lista AndAlso g = 0 AndAlso KoniecListy.Contains(z(k).ToUpperInvariant) Then Return k
        Next
        Return z.Count
    End Function

    ' comma-separated parts of z(s..e-1) at its own depth, each as (first index, index after it)
    Private Function Argumenty(z As List(Of String), s As Integer, e As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim wynik As New List(Of Tuple(Of Integer, Integer)), g = 0, p = s
        For k = s To e - 1
            If z(k) = "(" Then g += 1
            If z(k) = ")" Then g -= 1
            If g = 0 AndAlso z(k) = "," Then wynik.Add(Tuple.Create(p, k)) : p = k + 1
        Next
        If Nast(z, p) < e Then wynik.Add(Tuple.Create(p, e))
        Return wynik
    End Function

    Private Function Zamykajacy(z As List(Of String), i As Integer) As Integer
        Dim g = 0
        For k = i To z.Count - 1
            If z(k) = "(" Then g += 1
            If z(k) = ")" Then g -= 1
            If g = 0 Then Return k
        Next
        Throw New NotSupportedException("unbalanced (")
    End Function

    Private Function Otwierajacy(z As List(Of String), i As Integer) As Integer
        Dim g = 0
        For k = i To 0 Step -1
            If z(k) = ")" Then g += 1
            If z(k) = "(" Then g -= 1
            If g = 0 Then Return k
        Next
        Throw New NotSupportedException("unbalanced )")
    End Function

    Private Function Nast(z As List(Of String), i As Integer) As Integer
        Do While i < z.Count AndAlso z(i).Trim = ""
            i += 1
        Loop
        Return i
    End Function

    Private Function Poprz(z As List(Of String), i As Integer) As Integer
        Do While i >= 0 AndAlso z(i).Trim = ""
            i -= 1
        Loop
        Return i
    End Function

    ' the upper-case word at the first non-blank token from i, or ""
    Private Function Slowo(z As List(Of String), i As Integer) As String
        i = Nast(z, Math.Max(i, 0))
        Return If(i < z.Count, z(i).ToUpperInvariant, "")
    End Function

    Private Sub Wyczysc(z As List(Of String), s As Integer, e As Integer)
        For k = s To e
            z(k) = ""
        Next
    End Sub

    Private Function Tekst(z As List(Of String)) As String
        Return String.Concat(z)
    End Function
End Module
