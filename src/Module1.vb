Imports JK_Bibliotekax_4
Imports System.Security.Cryptography


''' <summary>
''' Serves a web-service layer over an SQL Server database. It reads and caches license data per
''' database, and it issues and checks time-limited session keys kept in JK_Session. It runs list
''' queries and turns their rows into JSON replies, logs each step to a daily file, and flattens
''' incoming JSON into name/value rows. Public entry points usually log first, then check the
''' session with Czy_Sessja_Aktywna or refresh the license with Odczytaj_Licencje, then query
''' through Tabela_Select_Local and wrap the result with a Return_* builder, each of which also logs
''' its reply. Shared module state links these steps: the license fields and _Serwer_Baza,
''' _Last_Error (compared with _Odp_OK after each query) and the per-thread pom_tbl filled by the
''' parser.
''' </summary>
Module Module1
    ''' <summary>
    ''' A single writer field reused by every log call; _writeFileLOG opens, writes and closes it
    ''' inside a lock, so it never stays open between calls.
    ''' </summary>
    Public writeFileLOG As System.IO.TextWriter
    ''' <summary>
    ''' Untyped value passed as the form argument to _writeFileLOG by all the Return_* builders;
    ''' when it holds no request context the IP lookup fails and the log line has an empty IP.
    ''' </summary>
    Public _GarlaTo_WS_Optima
    ''' <summary>
    ''' Keyed by the upper-cased database name; the value is the time of the last successful license
    ''' download, or a year-1900 stamp after a failed one so the next call retries.
    ''' </summary>
    Public Osatnio_Pobrano_Licencje As New System.Collections.Generic.Dictionary(Of String, DateTime)

    ''' <summary>
    ''' The standard success reply with an empty error and totalcount 0; callers detect failure by
    ''' comparing _Last_Error or a helper's result against this exact text.
    ''' </summary>
    Public _Odp_OK As String = "{" & Chr(34) & "success" & Chr(34) & ":true," & Chr(34) & "results" & Chr(34) & ":{" & Chr(34) & "error" & Chr(34) & ":" & Chr(34) & Chr(34) & "}," & Chr(34) & "totalcount" & Chr(34) & ":0}"
    ''' <summary>
    ''' Starts equal to _Odp_OK, so a comparison made before any helper has set it treats the state
    ''' as success.
    ''' </summary>
    Public _Last_Error As String = "{" & Chr(34) & "success" & Chr(34) & ":true," & Chr(34) & "results" & Chr(34) & ":{" & Chr(34) & "error" & Chr(34) & ":" & Chr(34) & Chr(34) & "}," & Chr(34) & "totalcount" & Chr(34) & ":0}"

    Public Sub Odczytaj_Licencje(wymus_pobranie_licencji As Boolean, form As Object, _Baza As String)
        ' Skips the download when not forced and the stored time is at or after today's midnight.
        ' A download earlier today compares greater than midnight and is skipped, while the
        ' year-1900 stamp written after a failure is always older, so the next call downloads
        ' again.
        If (Not wymus_pobranie_licencji AndAlso Osatnio_Pobrano_Licencje.ContainsKey(_Baza.ToUpper)) AndAlso Osatnio_Pobrano_Licencje(_Baza.ToUpper()) >= CDate(Format(Now, "yyyy-MM-dd")) Then
            _writeFileLOG("Odczytaj_Licencje => Była pobrana: " & Format(Osatnio_Pobrano_Licencje(_Baza.ToUpper()), "yyyy-MM-dd"), form)
        Else
            _writeFileLOG("Odczytaj_Licencje => Start", form)
            ' Copies connection settings into module fields; the connection string below is built
            ' from them, and _Serwer_Baza_Akronim keeps the name as the caller passed it.
            _Serwer = My.Settings.WS_Serwer
            _Serwer_Integrated_Security = My.Settings.WS_Serwer_Integrated_Security
            _Serwer_User = My.Settings.WS_Serwer_User
            _Serwer_Haslo = My.Settings.WS_Serwer_Haslo
            _Serwer_Baza_Akronim = _Baza
            Dim _select As String = ""
            Try
                ' Resets every license field to DEMO first, so any exception below leaves the DEMO
                ' values in place.
                _Licencja_Wersja = "DEMO"
                _Licencja_WersjaNr = 0
                _Licencja_Text = "DEMO"
                _Licencja_Data_Licencji = "DEMO"
                _Licencja_Asysta = "DEMO"

                _Serwer_Baza = Oddaj_Nazwe_Pliku_Bazy_SQL(_Baza)
                _writeFileLOG("Odczytaj_Licencje => _Serwer_Baza:= " & _Serwer_Baza, form)
                ' Chooses between Windows authentication and the stored user and password,
                ' depending on the integrated-security setting.
                Dim sql As String = "Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Baza & ";" & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";" & "password=" & _Serwer_Haslo).ToString
                Dim sqlConnection1 As New SqlClient.SqlConnection(sql)
                sqlConnection1.Open()
                Dim cmd As New SqlClient.SqlCommand
                cmd.Connection = sqlConnection1
                cmd.CommandTimeout = 15
                cmd.CommandType = CommandType.Text

                ' Reads the single company value at Fir_Numer 1101; the same value, with dashes
                ' and spaces removed, is later stored in _Licencja_NIP.
                _select = "SELECT Fir_Wartosc FROM CDN.Firma WHERE (Fir_Numer = 1101)"
                Dim da As New SqlClient.SqlDataAdapter(_select, sqlConnection1)
                Dim dt As New DataTable
                da.Fill(dt)
                sqlConnection1.Close()

                _Bledy_Ostatni_Komunikat = ""
                JK_FTP._Czy_Pokazano_Informacje_O_NowychLepszych_Wersjach = True

                ' Rows(0) throws when the query returned no row; the Catch then stamps the cache
                ' with the year-1900 date.
                _writeFileLOG("Odczytaj_Licencje => Pobranie licencji (" & dt.Rows(0)("Fir_Wartosc").ToString.Trim.Replace("-", "").Replace(" ", "") & ")...", form)
                If Not JK_FTP.FTP_Licencja_Bez_Okien(dt.Rows(0)("Fir_Wartosc").ToString.Trim.Replace("-", "").Replace(" ", ""), "MilaTia", False) Then
                    oo()
                End If
                If _Licencja_WersjaNr <> 999 Then
                    oo()
                End If

                ' Builds a semicolon-separated usage record: assembly name, version, machine name,
                ' OS, user and timestamp, then company values, a 0 and the public IP. It is
                ' uploaded together with the file name built below.
                Dim _SUMA As String = ""
                _SUMA &= My.Application.Info.AssemblyName.Trim & ";"
                _SUMA &= My.Application.Info.Version.ToString.Trim & ";"
                _SUMA &= My.Computer.Name.ToString.Trim & ";"
                _SUMA &= My.Computer.Info.OSFullName.ToString.Trim & ";"
                _SUMA &= My.User.Name.Trim & ";"
                _SUMA &= Format(Now, "yyyy-MM-dd HH:mm:ss") & ";"

                Dim dt2 As DataTable = Nothing
                ' Sorted by Fir_Numer, so row 0 is the 1101 value and rows 1 and 2 are the 1156
                ' and 1157 values joined with a space. If fewer than three rows come back, Rows(1)
                ' or Rows(2) throws into the Catch.
                dt2 = Tabela_Select_Local("Fir_Wartosc", "CDN.Firma", "Fir_Numer=1101 or Fir_Numer=1156 or Fir_Numer=1157", "Fir_Numer", False, 0, 0)
                If Not IsNothing(dt2) Then
                    If dt2.Rows.Count > 0 Then
                        _SUMA &= dt2.Rows(0)("Fir_Wartosc") & ";"
                        _Licencja_NIP = dt2.Rows(0)("Fir_Wartosc").ToString.Replace(" ", "").Replace("-", "")
                        _SUMA &= ((dt2.Rows(1)("Fir_Wartosc").ToString.Trim & " ") & dt2.Rows(2)("Fir_Wartosc")).ToString.Trim & ";"
                    End If
                End If

                dt2 = Tabela_Select_Local("Fir_Wartosc", "CDN.Firma", "Fir_Numer=2222", "", False, 0, 0)
                If Not IsNothing(dt2) Then
                    If dt2.Rows.Count > 0 Then
                    End If
                End If

                Dim name As String = ""
                name &= My.Application.Info.AssemblyName.Trim & "_"
                name &= My.Application.Info.Version.ToString.Trim & "_"
                name &= Format(Now, "yyyy-MM-dd_HH.mm.ss")

                ' JK_LastChar only adds a separator when the text does not already end with one,
                ' so the 0 and the IP each land in their own field.
                _SUMA = JK_LastChar(_SUMA, ";") & 0 & ";"
                _SUMA = JK_LastChar(_SUMA, ";") & JK_FTP.Pobrany_Publiczny_Adres_IP & ";"
                JK_FTP.FTP_Update_Uzycie_Aplikacji(_SUMA, name & ".log")

                ' The build date is read only when Asysta holds a real value; the plain And
                ' evaluates both comparisons before deciding.
                If _Licencja_Asysta.Trim <> "" And _Licencja_Asysta.Trim <> "DEMO" Then
                    _Licencja_Data_Produkcji = Data_Produkcji_Local()
                Else
                    oo()
                End If

                ' A success stamps the current time, which satisfies the same-day check at the top
                ' until midnight.
                If Not Osatnio_Pobrano_Licencje.ContainsKey(_Baza.ToUpper()) Then
                    Osatnio_Pobrano_Licencje.Add(_Baza.ToUpper(), Now)
                Else
                    Osatnio_Pobrano_Licencje(_Baza.ToUpper()) = Now
                End If

            Catch ex As Exception
                oo()
                ' Any failure stores the year-1900 stamp instead of removing the entry, so the
                ' cache check fails and the next call retries.
                If Not Osatnio_Pobrano_Licencje.ContainsKey(_Baza.ToUpper()) Then
                    Osatnio_Pobrano_Licencje.Add(_Baza.ToUpper(), CDate("1900-01-01"))
                Else
                    Osatnio_Pobrano_Licencje(_Baza.ToUpper()) = CDate("1900-01-01")
                End If
            End Try
            _writeFileLOG("Odczytaj_Licencje => Koniec => Pobrano licencję dnia: " & Format(Osatnio_Pobrano_Licencje(_Baza.ToUpper()), "yyyy-MM-dd"), form)
        End If
        Dim _wersja As Object = _Licencja_Wersja
        Dim _wersjaNr As Object = _Licencja_WersjaNr
        Dim _tekst As Object = _Licencja_Text
        Dim _dataLicencji As Object = _Licencja_Data_Licencji
    End Sub

    ''' <summary>
    ''' Reads the first 2048 bytes of the application's own assembly-named .dll. It takes the 32-bit
    ''' value at offset 60 as a position and the 32-bit value 8 bytes past that position as seconds
    ''' since the 1970 epoch. For example, a value of 86400 gives one day past the epoch, before the
    ''' local offset is added. The Date is returned through implicit conversion to String.
    ''' </summary>
    Private Function Data_Produkcji_Local() As String
        Dim _fileLastWriteDate As Date
        Dim _licDatBytes(2047) As Byte
        Dim _licDatStream As System.IO.Stream = Nothing
        Try
            _licDatStream = New System.IO.FileStream(My.Application.Info.DirectoryPath & _
                                                    IIf(Right(My.Application.Info.DirectoryPath, 1) = "\", "", "\") & _
                                                    My.Application.Info.AssemblyName & ".dll", IO.FileMode.Open, IO.FileAccess.Read)
            _licDatStream.Read(_licDatBytes, 0, 2048)
        Finally
            If Not _licDatStream Is Nothing Then
                _licDatStream.Close()
            End If
        End Try

        ' i must stay within the 2048-byte buffer minus 12; a larger value makes the second
        ' ToInt32 throw.
        Dim i As Integer = System.BitConverter.ToInt32(_licDatBytes, 60)
        Dim j As Integer = System.BitConverter.ToInt32(_licDatBytes, i + 8)
        _fileLastWriteDate = New Date(1970, 1, 1, 0, 0, 0)
        _fileLastWriteDate = _fileLastWriteDate.AddSeconds(j)
        ' Adds only the Hours part of the local UTC offset for that moment, so an offset of +5:30
        ' adds 5 hours.
        _fileLastWriteDate = _fileLastWriteDate.AddHours(TimeZone.CurrentTimeZone.GetUtcOffset(_fileLastWriteDate).Hours)
        Return _fileLastWriteDate
    End Function

    ''' <summary>
    ''' Queues a job for a live session. It looks up an unarchived JK_Session row whose expiry is
    ''' not yet past, then inserts a JK_Cron row with that session ID, the action, the start time,
    ''' empty end and result, both flags at 0, and the text json#action#key. The reply carries the
    ''' new JK_Cron_ID. Single quotes are doubled in every embedded value.
    ''' </summary>
    Public Function Dodaj_Do_Cron(ByVal xJSON As String, ByVal _Dzialanie As String, ByVal _KEY As String) As String
        Try
            Dim _Session As DataTable = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)
            If _Session.Rows.Count > 0 Then
                Dim _insert As String = _Session.Rows(0)("JK_Session_ID") & ",'" & Replace(_Dzialanie, "'", "''") & "','" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "','','',0,0,N'" & Replace(xJSON, "'", "''") & "#" & Replace(_Dzialanie, "'", "''") & "#" & Replace(_KEY, "'", "''") & "'"
                ' The JSON column is written as an N'' literal so Unicode text keeps its
                ' characters; the returned ID is placed unquoted in the reply object.
                _Last_Error = Return_OK_Tekst("{" & Chr(34) & "JK_Cron_ID" & Chr(34) & ":" & Tabela_Insert_Local("JK_Cron", "JK_Cron_SessionID, JK_Cron_Dzialanie, JK_Cron_Start, JK_Cron_Koniec, JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie, JK_Cron_JSON", _insert, "JK_Cron_ID", "JK_Cron_ID", True) & "}")
            Else
                _Last_Error = Return_Blad("Sesja wygasła.")
            End If

        Catch ex As Exception
            _Last_Error = Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)
        End Try
        Return _Last_Error
    End Function
    Public Sub Tabela_Result(JK_WSDL2_result_DocType As String, JK_WSDL2_result_DocID As Integer, JK_WSDL2_result_RelatedDocId As Integer, JK_WSDL2_result_DocNumber As String, JK_WSDL2_result_ClientCode As Integer, JK_WSDL2_result_errorText As String)
        _writeFileLOG("Zapis błędu do tabeli dbo.JK_WSDL2_result (ConnectionString: " & GenerujDokumenty.Sesja.Connection.ConnectionString.ToString & " ) ", Nothing)

        'zabezpieczenie przed datatype error
        If IsNothing(JK_WSDL2_result_ClientCode) Then JK_WSDL2_result_ClientCode = -1
        If IsNothing(JK_WSDL2_result_RelatedDocId) Then JK_WSDL2_result_RelatedDocId = -1
        ' Builds the VALUES list in column order: text fields are quoted with single and double
        ' quotes doubled, and numeric fields go in unquoted.
        Dim insert As String = "'" & JK_WSDL2_result_DocType.Replace("'", "''").Replace("""", """""") & "'," & JK_WSDL2_result_DocID & "," & JK_WSDL2_result_RelatedDocId & ",'" & JK_WSDL2_result_DocNumber.Replace("'", "''").Replace("""", """""") & "'," & JK_WSDL2_result_ClientCode & ",'" & JK_WSDL2_result_errorText.Replace("'", "''").Replace("""", """""") & "' "
        Tabela_Insert_Local("dbo.JK_WSDL2_result", "JK_WSDL2_result_DocType, JK_WSDL2_result_DocID, JK_WSDL2_result_RelatedDocId, JK_WSDL2_result_DocNumber, JK_WSDL2_result_ClientCode, JK_WSDL2_result_errorText", insert, "JK_WSDL2_result_ID", "JK_WSDL2_result_ID", False)
    End Sub

    ''' <summary>
    ''' Returns True right away unless the restriction setting is TAK. Otherwise the key must read
    ''' client^password, for example K001^abc. The client code K001 selects the client's password
    ''' attribute and method-list attribute, whose IDs come from settings. The password must equal
    ''' abc after trimming, and the method ID must appear in the comma-separated list. Every path
    ''' that does not reach the Return True ends with False.
    ''' </summary>
    Public Function Sprawdz_upr_do_metody(_ID_Metody As Integer, ByRef _KEY As String) As Boolean
        Sprawdz_upr_do_metody = True
        If My.Settings.Czy_metody_ograniczone_haslem.ToUpper.Trim = "TAK" Then
            Sprawdz_upr_do_metody = False
            '- X ^ Y ^ - X - ID klienta, Y - hasło podane przez użytkownika lub systemowe
            If InStr(_KEY, "^") > 0 Then
                Dim kont_table As DataTable = Tabela_Select_Local("CDN.KntAtrybuty.KnA_WartoscTxt AS haslo, KntAtrybuty_1.KnA_WartoscTxt AS metody", "CDN.Kontrahenci INNER JOIN CDN.KntAtrybuty ON CDN.Kontrahenci.Knt_PodmiotTyp = CDN.KntAtrybuty.KnA_PodmiotTyp AND " &
                     " CDN.Kontrahenci.Knt_KntId = CDN.KntAtrybuty.KnA_PodmiotId INNER JOIN CDN.KntAtrybuty AS KntAtrybuty_1 ON CDN.Kontrahenci.Knt_KntId = KntAtrybuty_1.KnA_PodmiotId AND " &
                     " CDN.Kontrahenci.Knt_PodmiotTyp = KntAtrybuty_1.KnA_PodmiotTyp",
                                                                  "(KntAtrybuty_1.KnA_DeAId = " & My.Settings.Id_Atrybutu_KNT_z_ID_Metod & ") AND (CDN.KntAtrybuty.KnA_DeAId = " & My.Settings.Id_Atrybutu_KNT_z_Haslem_Metod & ") AND (CDN.Kontrahenci.Knt_Kod = '" & Replace(_KEY.Split("^")(0).Trim, "'", "''") & "')", "", False, 0, 0)
                If kont_table.Rows.Count > 0 Then
                    If kont_table.Rows(0)("haslo").ToString.Trim = _KEY.Split("^")(1).Trim Then
                        ' List entries are not trimmed, so a list stored as "3, 7" holds " 7" and
                        ' does not match method 7.
                        Dim metody As String() = kont_table.Rows(0)("metody").ToString.Trim.Split(",")
                        If Array.IndexOf(metody, _ID_Metody.ToString) > -1 Then
                            Try
                                ' X | Y | Z | K |M - X - KEY_CONST - globalna raz ustalana przez usługodawce, 
                                '   - Y - userid, 
                                '   - Z - Nazwa_Komputera, 
                                '   - K - Adres_IP 
                                '   - M - charakterystyczny numer dysku twardego (wolumin)

                                Dim _permanent_keys As String = My.Settings._permanent_keys
                                Dim perm_key As New Dictionary(Of String, Array)
                                ' On the first non-blank row of the permanent keys setting,
                                ' replaces the caller's ByRef _KEY with that row's first |-field
                                ' and grants access.
                                For Each row As String In _permanent_keys.Split("#")
                                    If row.Trim <> "" Then
                                        _KEY = row.Split("|")(0)
                                        Return True
                                    End If
                                Next
                            Catch ex As Exception
                                Return False
                            End Try
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Treats _Licencja_WersjaNr as a bit string and reads one 1-based position. For example, 5
    ''' gives "101", padded to five places "00101", so position 3 returns True and position 1
    ''' returns False. _ile_poz_max must be at least the length of the binary string, or Space
    ''' receives a negative count and throws.
    ''' </summary>
    Public Function Oddaj_Opcje_Licencji(_poz, _ile_poz_max) As Boolean
        Dim licencja_bin As String = Convert.ToString(_Licencja_WersjaNr, 2)
        Dim licencja_bin2 As String = Space(_ile_poz_max - licencja_bin.Length).Replace(" ", "0") & licencja_bin     ' uzupełnianie od lewej zerami
        Dim pom As String = Mid(licencja_bin2, _poz, 1)
        ' The digit string is compared with the number 1 through late binding, so only "1" yields
        ' True.
        Return IIf(pom = 1, True, False)
    End Function
    ''' <summary>
    ''' Appends one line, "IP ; timestamp with milliseconds ; text", to a daily file named
    ''' yyyy_MM_dd.log in the WS_LOGI folder. The IP comes from the late-bound form's request: every
    ''' X-Forwarded-For entry joined with " # ", or REMOTE_ADDR when that header is empty. Any
    ''' failure there, including a Nothing form, leaves the IP blank instead of stopping the log
    ''' write.
    ''' </summary>
    Public Sub _writeFileLOG(_par As String, form As Object)
        Dim _Netwrok_IP As String = ""
        Try
            Dim forwardedIpAddresses As String = CStr(form.context.Request.ServerVariables("HTTP_X_FORWARDED_FOR"))
            If String.IsNullOrEmpty(forwardedIpAddresses) Then
                _Netwrok_IP = CStr(form.context.Request.ServerVariables("REMOTE_ADDR"))

            Else
                Dim ipAddresses As String() = forwardedIpAddresses.Split(",")
                For Each ipAddress As String In ipAddresses
                    ' The first item in the collection is
                    ' the client's IP Address.
                    _Netwrok_IP &= ipAddress.Trim & " # "
                Next ipAddress
            End If



        Catch ex As Exception
            Dim _msg As Object = 0
        End Try

        ' Locking on the module type serializes concurrent requests, which all share the
        ' writeFileLOG field and the same daily file.
        SyncLock GetType(Module1)
            writeFileLOG = New System.IO.StreamWriter((My.Settings.WS_LOGI & "\" & Format(Now, "yyyy_MM_dd") & ".log").ToString, True)
            writeFileLOG.WriteLine(_Netwrok_IP & " ; " & Format(Now, "yyyy-MM-dd HH:mm:ss:fff") & " ; " & _par)
            writeFileLOG.Flush()
            writeFileLOG.Close()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Passes the string through the windows-1250 code page and back. Characters that code page
    ''' holds, such as Polish letters, come out unchanged, while others are replaced by the
    ''' encoding's fallback. The result therefore holds only characters representable in
    ''' windows-1250.
    ''' </summary>
    Public Function Kodowanie_UTF8_WIN1250(_String As String) As String
        'Myślniki łącznik -
        'Myślniki półpauzy –
        'Pojedynczy cudzysłów ‚
        'Podwójny cudzysłów (otwierający i zamykający) ”

        'Angielskie cudzysłowy (otwierający i zamykający) “
        'Trzy kropki (wielokropek) …
        'Półpauza –

        With System.Text.Encoding.GetEncoding("utf-8")
            Dim encSource As System.Text.Encoding = .GetEncoding("utf-8")
            Dim encDestination As System.Text.Encoding =
                    .GetEncoding("windows-1250")
            Dim bytSource() As Byte = encSource.GetBytes(_String)
            Dim bytDestination() As Byte =
                    System.Text.Encoding.Convert(encSource, encDestination,
                      bytSource)
            Dim _res() As Char =
                    New Char(encDestination.GetCharCount(bytDestination, 0,
                bytDestination.Length) - 1) {}
            encDestination.GetChars(bytDestination, 0, bytDestination.Length, _res, 0)
            Return New String(_res)
        End With

    End Function
    ''' <summary>
    ''' Returns "" for empty input. Otherwise it encodes as windows-1250, converts those bytes to
    ''' UTF-8, and decodes the UTF-8 bytes again as windows-1250. Each character that needs several
    ''' UTF-8 bytes, such as ą, therefore comes back as several windows-1250 characters.
    ''' </summary>
    Public Function Kodowanie_WIN1250_UTF8(_String As String) As String
        If _String.Length > 0 Then
            With System.Text.Encoding.GetEncoding("utf-8")
                Dim encSource As System.Text.Encoding = .GetEncoding("windows-1250")
                Dim encDestination As System.Text.Encoding =
                        .GetEncoding("utf-8")
                Dim bytSource() As Byte = encSource.GetBytes(_String)
                Dim bytDestination() As Byte =
                        System.Text.Encoding.Convert(encSource, encDestination,
                          bytSource)
                ' Counting Length-1 bytes gives Length-1 characters in a single-byte code page,
                ' and that is the array's upper bound, so the array has exactly one slot per byte.
                Dim _res() As Char =
                        New Char(encSource.GetCharCount(bytDestination, 0,
                    bytDestination.Length - 1)) {}
                encSource.GetChars(bytDestination, 0, bytDestination.Length, _res, 0)
                Return New String(_res)
            End With
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns _Odp_OK when the text is a whole number, and otherwise logs and returns an error
    ''' reply naming the caller. A blank value becomes "empty" and so fails IsNumeric. Spaces are
    ''' removed and a dot becomes a comma, so parsing depends on the current culture's decimal
    ''' separator. Under a comma culture "2.5" becomes "2,5": CInt gives 2, CDbl gives 2.5 and the
    ''' difference -0.5 rejects it. A number outside the Integer range makes CInt throw to the
    ''' caller.
    ''' </summary>
    Public Function _Czy_Integer(_Funkcja_Wolajaca As String, _par As String, _form As Object) As String
        If _par.Trim = "" Then _par = "empty"
        Dim _res As String = _par.Replace(" ", "").Replace(".", ",")
        If IsNumeric(_res) Then
            If (CInt(_res) - CDbl(_res)) = 0 Then
                Return _Odp_OK
            Else
                _writeFileLOG(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer", _form)
                Return Return_Blad(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer")
            End If
        Else
            _writeFileLOG(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer", _form)
            Return Return_Blad(_Funkcja_Wolajaca & " - Liczba: " & _par & " nie jest typu Integer")
        End If
    End Function
    ''' <summary>
    ''' Returns the fallback only for DBNull; Nothing and every other value pass through unchanged.
    ''' </summary>
    Public Function JK_DBNull(_par, _par2)
        If IsDBNull(_par) Then
            Return _par2
        Else
            Return _par
        End If
    End Function
    ''' <summary>
    ''' Refreshes the license through the daily cache, then requires a version number above 1.
    ''' Versions 1, 2 and 4 need the caller's key to equal the KEY_CONST setting. Version 3 instead
    ''' looks for a client attribute whose text equals the key and passes that client's ID on.
    ''' Errors inside the switch are returned as XML Błąd elements, while a too-low license returns
    ''' the JSON error reply.
    ''' </summary>
    Public Function Pobierz_XML_Stany(_baza As String, _Funkcja_Wolajaca As String, _form As Object, _XML_Wersja As String, _Aktualizuj_FOTO As Boolean, _KEY_CONST As String, Optional _Od As Integer = 0, Optional _Ile As Integer = 0) As String
        _writeFileLOG("JK_Licencja", _form)
        Odczytaj_Licencje(False, _form, _baza)
        _writeFileLOG(_Funkcja_Wolajaca & " (_XML_Wersja = " & _XML_Wersja & " , _Aktualizuj_FOTO = " & _Aktualizuj_FOTO & " ; _Od = " & _Od & " ; _Ile = " & _Ile & " )", _form)
        If _Licencja_WersjaNr > 1 Then
            Try
                Select Case _XML_Wersja
                    Case "1"
                        If _KEY_CONST = My.Settings.KEY_CONST Then
                            Return XML_1(_Aktualizuj_FOTO, _form, _Od, _Ile)
                        Else
                            Return "<Błąd><![CDATA[Błędny KEY_CONST]]></Błąd>"
                        End If
                    Case "2"
                        If _KEY_CONST = My.Settings.KEY_CONST Then
                            Return XML_2(_Aktualizuj_FOTO, _form, _Od, _Ile)
                        Else
                            Return "<Błąd><![CDATA[Błędny KEY_CONST]]></Błąd>"
                        End If
                    Case "3"
                        ' The key is matched as a client password attribute whose attribute ID
                        ' comes from settings; the first matching client is used.
                        Dim dt As DataTable = Tabela_Select_Local("KnA_PodmiotId", "CDN.KntAtrybuty", "(KnA_PodmiotTyp = 1) and (KnA_WartoscTxt = '" & Replace(_KEY_CONST, "'", "''") & "') AND (KnA_DeAId = " & My.Settings._XML_ID_KNT_ATR_Haslo & ")", "", False, 0, 0)
                        If dt.Rows.Count > 0 Then
                            Dim _ID_Kontrahenta As Integer = dt.Rows(0)("KnA_PodmiotId")
                            Return XML_3(_Aktualizuj_FOTO, Nothing, _Od, _Ile, _ID_Kontrahenta)
                        Else
                            Return "<Błąd><![CDATA[Błędny KEY_CONST]]></Błąd>"
                        End If
                    Case "4"
                        If _KEY_CONST = My.Settings.KEY_CONST Then
                            Return XML_4(_Aktualizuj_FOTO, _form, _Od, _Ile)
                        Else
                            Return "<Błąd><![CDATA[Błędny KEY_CONST]]></Błąd>"
                        End If
                    Case Else
                        Return "<Błąd><![CDATA[Błędny numer XML_Wersja]]></Błąd>"
                End Select
            Catch ex As Exception
                _writeFileLOG("Błąd! (Pobierz_XML_Stany): " & ex.Message, _form)
                Return "<Błąd><![CDATA[" & ex.Message & "]]></Błąd>"
            End Try
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja minimum PLUS 2!")
        End If
    End Function
    ''' <summary>
    ''' Checks the session, then undoes \' and \" escapes in the condition and sort. It runs a count
    ''' query with the real condition, then a paged data query using _Od and _Ile. In DEMO mode the
    ''' data query drops the condition and sort and takes top(1) *, while totalcount still reports
    ''' the count from the real condition.
    ''' </summary>
    Public Function Pobierz_Liste(_Funkcja_Wolajaca As String, _KEY As String, _form As Object, _Konfiguracja As Boolean, _Baza As String, _Kolumny As String, _Warunek As String, _Sortowanie As String, Optional _Od As Integer = 0, Optional _Ile As Integer = 0) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_Kolumny = " & _Kolumny & " ;  _Warunek = " & _Warunek.Replace("\'", "'").Replace("\""", """") & " ; _Sortowanie = " & _Sortowanie.Replace("\'", "'").Replace("\""", """") & " ; _Od = " & _Od & " ; _Ile = " & _Ile & ")", _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, My.Settings._CzySprawdzacSesje.Trim.ToUpper = "TAK") Then
            Try
                _Warunek = Predefiniowane_Kolumny(_Warunek.Replace("\'", "'").Replace("\""", """"), False)
                Dim dt_c As DataTable = Tabela_Select_Local(" count( * ) ", _Baza.Trim, _Warunek.Trim.Replace("\'", "'").Replace("\""", """"), "", _Konfiguracja, 0, 0)
                ' After each query the shared _Last_Error is compared with the OK reply, and any
                ' other text is returned to the caller unchanged.
                If _Last_Error <> _Odp_OK Then
                    Return _Last_Error
                End If
                _Kolumny = Predefiniowane_Kolumny(_Kolumny, True)
                _Sortowanie = Predefiniowane_Kolumny(_Sortowanie.Replace("\'", "'").Replace("\""", """"), False)
                If _Licencja_Wersja.ToUpper = "DEMO" Then
                    _Warunek = ""
                    _Kolumny = " top(1) * "
                    _Sortowanie = ""
                End If
                Dim dt As DataTable = Tabela_Select_Local(IIf(_Kolumny.Trim = "", "*", _Kolumny.Trim), _Baza.Trim, _Warunek.Trim.Replace("\'", "'").Replace("\""", """"), _Sortowanie.Trim.Replace("\'", "'").Replace("\""", """"), _Konfiguracja, _Od, _Ile)
                If _Last_Error <> _Odp_OK Then
                    Return _Last_Error
                End If
                If dt.Rows.Count > 0 Then
                    Dim tw As New System.Text.StringBuilder
                    Dim tp As System.Text.StringBuilder
                    For Each row As DataRow In dt.Rows
                        If tw.Length > 0 Then tw.Append(",")

                        tp = New System.Text.StringBuilder
                        For Each column As DataColumn In dt.Columns
                            If tp.Length > 0 Then tp.Append(",")
                            ' Each value becomes a JSON string: concatenating with "" turns DBNull
                            ' into an empty string before JSON_Tekst escapes it. A row with
                            ' columns Id and Nazwa becomes {"Id":"5","Nazwa":"abc"}.
                            tp.Append("""" & column.ColumnName & Chr(34) & ":" & Chr(34) & JSON_Tekst((row(column.ColumnName) & "").ToString) & """")
                        Next
                        tw.Append("{") : tw.Append(tp) : tw.Append("}")
                    Next row
                    ' totalcount is the first cell of the count query, not the number of rows on
                    ' this page.
                    Return Return_OK_tablica(tw.ToString, dt_c.Rows(0)(0))
                Else
                    Return Return_Blad("Brak rekordów (kolumny: " & IIf(_Kolumny.Trim = "", "*", _Kolumny.Trim) & " oraz warunek: " & IIf(_Warunek.Trim.Replace("\'", "'").Replace("\""", """") = "", "empty", _Warunek.Trim.Replace("\'", "'").Replace("\""", """")) & ")")
                End If
            Catch ex As Exception
                _writeFileLOG("Błąd! (Pobierz_Liste): " & ex.Message, _form)
                Return Return_Blad(ex.Message)
            End Try
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Returns selected company-card entries from the table named in _Baza. The entries are limited
    ''' to the fixed Fir_Numer list, and each row becomes a one-field object {"number":"value"}.
    ''' totalcount comes from a separate count query over the same list.
    ''' </summary>
    Public Function pobierz_pieczatke_firmy(_Funkcja_Wolajaca As String, _KEY As String, _form As Object, _opis_tablicy As String, _opis_elementu As String, _Baza As String) As String
        _writeFileLOG(_Funkcja_Wolajaca, _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, My.Settings._CzySprawdzacSesje.Trim.ToUpper = "TAK") Then
            Try
                Dim _Warunek As String = " (2221, 1166, 1165, 1174, 1173, 1172, 1171, 1156, 1157, 2166, 1158, 1148, 1168, 1169, 1153, 1145, 1152, 1150, 1151, 1154, 1147, 1155, 1149, 1146) "
                Dim dt_c As DataTable = Tabela_Select_Local(" count( * ) ", _Baza.Trim, " Fir_Numer in " & _Warunek, "", False, 0, 0)
                If _Last_Error <> _Odp_OK Then
                    Return _Last_Error
                End If
                Dim dt As DataTable = Tabela_Select_Local("*", _Baza.Trim, " Fir_Numer in " & _Warunek, "", False, 0, 0)
                If _Last_Error <> _Odp_OK Then
                    Return _Last_Error
                End If
                If dt.Rows.Count > 0 Then
                    Dim tw As New System.Text.StringBuilder
                    Dim tp As System.Text.StringBuilder
                    For Each row As DataRow In dt.Rows
                        If tw.Length > 0 Then tw.Append(",")
                        tp = New System.Text.StringBuilder
                        If tp.Length > 0 Then tp.Append(",")
                        tp.Append("""" & row("Fir_Numer") & Chr(34) & ":" & Chr(34) & JSON_Tekst((row("Fir_Wartosc") & "").ToString) & """")
                        tw.Append("{") : tw.Append(tp) : tw.Append("}")
                    Next row
                    Return Return_OK_tablica(tw.ToString, dt_c.Rows(0)(0))
                Else
                    Return Return_Blad("Brak rekordów.")
                End If
            Catch ex As Exception
                _writeFileLOG("Błąd! (pobierz_pieczatke_firmy): " & ex.Message, _form)
                Return Return_Blad(ex.Message)
            End Try
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Like Pobierz_Liste but with no paging or sort, and totalcount is simply the number of rows
    ''' returned. In DEMO mode the condition is dropped and only the first row is read.
    ''' </summary>
    Public Function Pobierz_Pozycje(_Funkcja_Wolajaca As String, _KEY As String, _form As Object, _Konfiguracja As Boolean, _Baza As String, _Kolumny As String, _Warunek As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_Kolumny = " & _Kolumny & " ;  _Warunek = " & _Warunek.Replace("\'", "'").Replace("\""", """") & ")", _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, My.Settings._CzySprawdzacSesje.Trim.ToUpper = "TAK") Then
            Try
                If _Licencja_Wersja.ToUpper = "DEMO" Then
                    _Warunek = ""
                    _Kolumny = " top(1) * "
                End If
                Dim dt As DataTable = Tabela_Select_Local(IIf(_Kolumny.Trim = "", "*", _Kolumny.Trim), _Baza, _Warunek.Trim.Replace("\'", "'").Replace("\""", """"), "", _Konfiguracja, 0, 0)
                If _Last_Error <> _Odp_OK Then
                    Return _Last_Error
                End If
                If dt.Rows.Count > 0 Then
                    Dim tw As New System.Text.StringBuilder
                    Dim tp As System.Text.StringBuilder
                    For Each row As DataRow In dt.Rows
                        tp = New System.Text.StringBuilder
                        For Each column As DataColumn In dt.Columns
                            If tp.Length > 0 Then tp.Append(",")
                            tp.Append("""" & column.ColumnName & Chr(34) & ":" & Chr(34) & JSON_Tekst((row(column.ColumnName) & "").ToString) & """")
                        Next
                        If tw.Length > 0 Then tw.Append(",")
                        tw.Append("{") : tw.Append(tp) : tw.Append("}")
                    Next row
                    Return Return_OK_tablica(tw.ToString, dt.Rows.Count)
                Else
                    Return Return_Blad("Brak rekordów (kolumny: " & IIf(_Kolumny.Trim = "", "*", _Kolumny.Trim) & " oraz warunek: " & IIf(_Warunek.Trim.Replace("\'", "'").Replace("\""", """") = "", "empty", _Warunek.Trim.Replace("\'", "'").Replace("\""", """")) & ")")
                End If
            Catch ex As Exception
                _writeFileLOG("Błąd! (Pobierz_Pozycje): " & ex.Message, _form)
                Return Return_Blad(ex.Message)
            End Try
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Appends _Char unless the text already ends with it. "a;b" has its last ";" at position 2,
    ''' not at the length 3, so it becomes "a;b;". For an empty string InStrRev returns 0, which
    ''' equals the length 0, so nothing is appended.
    ''' </summary>
    Public Function JK_LastChar(_Par As String, _Char As String) As String
        JK_LastChar = _Par
        If Not InStrRev(_Par, _Char) = _Par.Length Then JK_LastChar = _Par & _Char
    End Function

#Region "Logowanie i obsługa Key (hasło)"
    ''' <summary>
    ''' Signs out of the document session first, then archives every JK_Session row with this key.
    ''' Passing False makes the session check pass, so the reply depends on whether the update
    ''' touched any row.
    ''' </summary>
    Public Function WyLogowanie(_KEY As String, _form As Object) As String
        GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
        If Czy_Sessja_Aktywna(_KEY, "WyLogowanie", False) Then
            If Tabela_WykonajPolecenie_Local("update JK_Session set JK_Session_Arch = 1 where JK_Session_KEY = '" & Replace(_KEY, "'", "''") & "'", True) = 0 Then
                Return Return_Blad("Brak aktywnej sesji.")
            Else
                Return Return_OK("Sesja dezaktywowana.")
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function
    ''' <summary>
    ''' With control on, a key listed among the permanent keys is accepted right away. That setting
    ''' holds #-separated rows of five |-separated fields, keyed by the first field. A key missing
    ''' from that dictionary, a malformed row or a duplicate first field throws, and the Catch falls
    ''' back to JK_Session. A live session row extends its expiry to 30 minutes from now. It returns
    ''' True when the session's database file matches _Serwer_Baza. If the database differs, it
    ''' switches _Serwer_Baza and ends with the function's default False.
    ''' </summary>
    Public Function Czy_Sessja_Aktywna(_KEY As String, _Funkcja_Wolajaca As String, _CzyKontrolowacSesje As Boolean) As Boolean
        If _CzyKontrolowacSesje Then
            Try
                Dim _permanent_keys As String = My.Settings._permanent_keys
                Dim perm_key As New Dictionary(Of String, Array)
                For Each row As String In _permanent_keys.Split("#")
                    If row.Trim <> "" Then
                        perm_key.Add(row.Split("|")(0), New String() {row.Split("|")(0), row.Split("|")(1), row.Split("|")(2), row.Split("|")(3), row.Split("|")(4)})
                    End If
                Next
                Dim haslo As String() = perm_key(_KEY)
                Czy_Sessja_Aktywna = True
            Catch ex As Exception
                Dim _Session As DataTable = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)
                If _Session.Rows.Count > 0 Then
                    Tabela_WykonajPolecenie_Local("update JK_Session set JK_Session_Time = '" & Format(Now.AddMinutes(30), "yyyy-MM-dd HH:mm:ss") & "' where JK_Session_ID= " & _Session.Rows(0)("JK_Session_ID"), True)
                    Dim _pom_session_baza As String = Oddaj_Nazwe_Pliku_Bazy_SQL(_Session.Rows(0)("JK_Session_Baza")).ToUpper
                    If _Serwer_Baza.ToUpper <> _pom_session_baza Then
                        _Serwer_Baza = _pom_session_baza
                    Else
                        Czy_Sessja_Aktywna = True
                        Exit Function
                    End If
                Else
                    Czy_Sessja_Aktywna = False
                    Exit Function
                End If
            End Try
        Else
            Czy_Sessja_Aktywna = True
        End If
    End Function
    ''' <summary>
    ''' Reports the expiry of a live, unarchived session as {"Data wygaśnięcia":"..."} using the
    ''' value's default string form, or an error when no such row exists.
    ''' </summary>
    Public Function Sprawdz_Key(_KEY As String) As String
        Dim _Session As DataTable = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)
        If _Session.Rows.Count > 0 Then
            Return Return_OK_Tekst("{" & Chr(34) & "Data wygaśnięcia" & Chr(34) & ":" & Chr(34) & _Session.Rows(0)("JK_Session_Time") & Chr(34) & "}")
        Else
            Return Return_Blad("Key wygasł!")
        End If
    End Function
    ''' <summary>
    ''' Creates a 30-minute session and returns its key. The key is the lower-case hex SHA-256 of
    ''' user{end}{database}{start}password, with both times formatted yyyy-MMdd-HHmm-ss, so it is 64
    ''' characters long. Earlier sessions of the same user and database are archived first, so only
    ''' the new row stays active for that pair.
    ''' </summary>
    Public Function encodePassword(_User As String, _Pass As String, _Baza As String) As String
        Dim _Session_Val_Start As Date = Now
        Dim _Session_Val_End As Date = _Session_Val_Start.AddMinutes(30)
        Dim _Session_Key As String = CalculateSHA256Hash(_User & "{" & Format(_Session_Val_End, "yyyy-MMdd-HHmm-ss") & "}" & "{" & _Baza & "}" & "{" & Format(_Session_Val_Start, "yyyy-MMdd-HHmm-ss") & "}" & _Pass).ToLower()

        Tabela_WykonajPolecenie_Local("update JK_Session set JK_Session_Arch = 1 where JK_Session_User = '" & Replace(_User, "'", "''") & "' and JK_Session_Baza = '" & Replace(_Baza, "'", "''") & "'", True)

        Dim _insert As String = "'" & Replace(_User.Trim, "'", "''") & "','" & Replace(_Baza.Trim, "'", "''") & "','" & Replace(_Pass.Trim, "'", "''") & "','" & _Session_Key.Trim & "','" & Format(_Session_Val_Start, "yyyy-MM-dd HH:mm:ss") & "','" & Format(_Session_Val_End, "yyyy-MM-dd HH:mm:ss") & "',0"
        Tabela_Insert_Local("JK_Session", "JK_Session_User, JK_Session_Baza, JK_Session_Pass, JK_Session_KEY, JK_Session_Date, JK_Session_Time, JK_Session_Arch", _insert, "JK_Session_ID", "JK_Session_ID", True)
        Return _Session_Key

    End Function
    ''' <summary>
    ''' Hashes the UTF-8 bytes of the input and writes each of the 32 bytes as two upper-case hex
    ''' digits; callers lower-case the result when needed.
    ''' </summary>
    Private Function CalculateSHA256Hash(input As String) As String
        Dim sha256 As SHA256 = SHA256.Create()
        Dim hashBytes() As Byte = sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))
        Dim sb As New System.Text.StringBuilder()
        For i As Short = 0 To hashBytes.Length - 1
            sb.Append(hashBytes(i).ToString("X2"))
        Next i
        Return sb.ToString()
    End Function
#End Region

#Region "Funkcje_Zwracaja_Odpowiedz"
    ''' <summary>
    ''' Logs the raw text but returns it escaped through JSON_Tekst, so a quote in the message
    ''' cannot break the returned reply.
    ''' </summary>
    Public Function Return_Blad(_Tekst As String) As String
        _writeFileLOG("{" & Chr(34) & "success" & Chr(34) & ":false," & Chr(34) & "results" & Chr(34) & ":{" & Chr(34) & "error" & Chr(34) & ":" & Chr(34) & _Tekst & Chr(34) & "}," & Chr(34) & "totalcount" & Chr(34) & ":0}", _GarlaTo_WS_Optima)
        Return "{" & Chr(34) & "success" & Chr(34) & ":false," & Chr(34) & "results" & Chr(34) & ":{" & Chr(34) & "error" & Chr(34) & ":" & Chr(34) & JSON_Tekst(_Tekst) & Chr(34) & "}," & Chr(34) & "totalcount" & Chr(34) & ":0}"
    End Function

    ''' <summary>Text as it stands between the quotes of a JSON string: backslash, quote and control characters escaped.</summary>
    Public Function JSON_Tekst(_Tekst As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(_Tekst.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t"), "[\x00-\x1F]", Function(m) "\u" & AscW(m.Value).ToString("x4"))
    End Function

    ''' <summary>
    ''' _JSON must already be comma-separated JSON objects; it is placed inside [] as given. The log
    ''' line carries the literal text [_JSON] in place of the rows.
    ''' </summary>
    Public Function Return_OK_tablica(_JSON As String, _Ile_rekordow As Integer) As String
        _writeFileLOG("{" & Chr(34) & "success" & Chr(34) & ":true," & Chr(34) & "results" & Chr(34) & ":[_JSON]," & Chr(34) & "totalcount" & Chr(34) & ":" & _Ile_rekordow & "}", _GarlaTo_WS_Optima)
        Return "{" & Chr(34) & "success" & Chr(34) & ":true," & Chr(34) & "results" & Chr(34) & ":[" & _JSON & "]," & Chr(34) & "totalcount" & Chr(34) & ":" & _Ile_rekordow & "}"
    End Function

    ''' <summary>
    ''' Non-blank text is returned exactly as passed, not wrapped in the success structure; blank or
    ''' omitted text yields _Odp_OK.
    ''' </summary>
    Public Function Return_OK(Optional _Tekst As String = "") As String
        If _Tekst.Trim <> "" Then
            _writeFileLOG(_Tekst, _GarlaTo_WS_Optima)
            Return _Tekst
        Else
            _writeFileLOG(_Odp_OK, _GarlaTo_WS_Optima)
            Return _Odp_OK
        End If
    End Function
    ''' <summary>
    ''' _JSON is embedded unescaped as the results value, so it must already be a valid JSON value
    ''' such as an object.
    ''' </summary>
    Public Function Return_OK_Tekst(_JSON As String) As String
        _writeFileLOG("{" & Chr(34) & "success" & Chr(34) & ":true," & Chr(34) & "results" & Chr(34) & ":" & _JSON & "," & Chr(34) & "totalcount" & Chr(34) & ":0}", _GarlaTo_WS_Optima)
        Return "{" & Chr(34) & "success" & Chr(34) & ":true," & Chr(34) & "results" & Chr(34) & ":" & _JSON & "," & Chr(34) & "totalcount" & Chr(34) & ":0}"
    End Function
#End Region

#Region "Blokady_Rejestracji_Zwalnianie_w_przebudowie"
    Public Sub Zablokuj_LicencjeOPT(_form)
    End Sub
    Public Sub Zablokuj_LicencjeOPT_Wydruk(_form)
    End Sub
    Public Sub Zwolnij_LicencjeOPT(_form)
    End Sub
    Public Sub Zwolnij_LicencjeOPT_Wydruk(_form)
    End Sub

#End Region

#Region "json parser"
    ''' <summary>
    ''' ThreadStatic gives every request thread its own list, so parallel parses do not mix their
    ''' rows; dekoduj_dane replaces the list at each call.
    ''' </summary>
    <ThreadStatic> Dim pom_tbl As Object
    ''' <summary>
    ''' Returns an ArrayList of {level, flattened name, value} arrays, an error reply string, or
    ''' Nothing for blank input. Callers must therefore check the result's type. When the root is an
    ''' array, each element's names get a six-digit prefix, so the first element's field k is named
    ''' 000001__k.
    ''' </summary>
    Public Function dekoduj_dane(jsonText As String)
        pom_tbl = New ArrayList
        If jsonText.Trim <> "" Then
            Try
                Dim jsonParser As New System.Net.Json.JsonTextParser()
                Dim obj As System.Net.Json.JsonObject = jsonParser.Parse(jsonText)
                Dim _kolekcja As System.Net.Json.JsonObjectCollection = New System.Net.Json.JsonObjectCollection
                _kolekcja.Add(obj)
                ' Wrapping the parsed value in a collection and taking item 0 yields it as a
                ' late-bound Object, so its runtime type name can decide between array and object
                ' handling.
                Dim _korzen As Object = _kolekcja.Item(0)
                If _korzen.GetType.Name = "JsonArrayCollection" Then
                    Dim _nr As Integer = 0
                    For Each _pozycja In _korzen
                        _nr += 1
                        _Last_Error = dekoduj_dane2(_pozycja, Format(_nr, "000000") & "__", 0)
                        If _Last_Error <> _Odp_OK Then
                            Return _Last_Error
                        End If
                    Next
                Else
                    _Last_Error = dekoduj_dane2(_korzen, "", 0)
                    If _Last_Error <> _Odp_OK Then
                        Return _Last_Error
                    End If
                End If
                Return pom_tbl
            Catch ex As Exception
                Return Return_Blad(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Walks one collection and adds one row per scalar value, with its nesting level and the path
    ''' of names joined by "_". For {"a":1,"b":{"c":"x"}} it adds (0,"a",1) and (1,"b_c","x"). Any
    ''' other value type stops the walk with an error reply.
    ''' </summary>
    Private Function dekoduj_dane2(ByVal _kolekcja As Object, _name As String, _poziom As Integer) As String
        Try
            For i As Integer = 0 To _kolekcja.count - 1
                Select Case _kolekcja(i).GetType.Name
                    Case "JsonStringValue"
                        pom_tbl.Add(New Object() {_poziom, _name & _kolekcja(i).name, _kolekcja(i).value})
                    Case "JsonBooleanValue"
                        pom_tbl.Add(New Object() {_poziom, _name & _kolekcja(i).name, IIf(IsNothing(_kolekcja(i).value), "", _kolekcja(i).value)})
                    Case "JsonNumericValue"
                        pom_tbl.Add(New Object() {_poziom, _name & _kolekcja(i).name, _kolekcja(i).value})
                    Case "JsonArrayCollection"
                        ' Empty arrays are skipped entirely, so they produce no rows.
                        If _kolekcja(i).count > 0 Then
                            Dim name2 As String = _name
                            ' The prefix is extended only for the nested call and restored
                            ' afterwards, so later siblings keep the parent's prefix.
                            _name = _name & _kolekcja(i).name
                            If _name.Trim <> "" Then _name = _name & "_"
                            _Last_Error = dekoduj_dane2(_kolekcja(i), _name, _poziom + 1)
                            If _Last_Error <> _Odp_OK Then
                                Return _Last_Error
                            End If
                            _name = name2
                        End If
                    Case "JsonObjectCollection"
                        Dim name3 As String = _name
                        _name = _name & _kolekcja(i).name
                        If _name.Trim <> "" Then _name = _name & "_"
                        _Last_Error = dekoduj_dane2(_kolekcja(i), _name, _poziom + 1)
                        If _Last_Error <> _Odp_OK Then
                            Return _Last_Error
                        End If
                        _name = name3
                    Case Else
                        Return Return_Blad("Nie obsługiwany typ danych: " & _kolekcja(i).GetType.Name)
                End Select
            Next i
            Return _Odp_OK
        Catch ex As Exception
            Return Return_Blad(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the value of the first row whose flattened name matches, trimmed and
    ''' case-insensitive. A missing name returns an error reply string in the same place as a value,
    ''' so callers can only tell the two apart by content.
    ''' </summary>
    Public Function _Oddaj_z_pom_dane_z_JSON(_Szukane As String, pom_dane_z_JSON As ArrayList) As String
        Try
            For Each a In pom_dane_z_JSON
                If _Szukane.Trim.ToUpper = a(1).ToString.Trim.ToUpper Then
                    Return a(2)
                End If
            Next
            Return Return_Blad("Brak pola: " & _Szukane & " w JSON.")
        Catch ex As Exception
            Return Return_Blad(ex.Message)
        End Try
    End Function
#End Region

End Module
