Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Net
Imports System.Web
Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.IO
Imports JK_Bibliotekax_4


<System.Web.Services.WebService(Namespace:="MilaTia")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(True)>
Partial Public Class MilaTia
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Description fragments used inside WebMethod attribute text, where the shown code
    ''' concatenates _Opis_Parametrow_Limit and _Opis_Wynikow1 for id 9; attribute arguments must be
    ''' constant expressions, which is why these are Const and not computed strings.
    ''' </summary>
    Private Const _Opis_Parametrow1 As String = "Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany)."
    Private Const _Opis_Parametrow_Limit As String = "Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany)."
    Private Const _Opis_Wynikow1 As String = "Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}"
    Private Const _Opis_Wynikow2 As String = "Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}"

    ''' <summary>
    ''' ASMX creates a new service instance for each request, so this constructor runs before every
    ''' web method call and records the current instance in _GarlaTo_WS_Optima.
    ''' </summary>
    Public Sub New()
        _GarlaTo_WS_Optima = Me
        ' Every method returns its result as a JSON text string, so the response is marked as
        ' UTF-8 JSON here, once, rather than in each method.
        Me.Context.Response.ContentType = "application/json;charset=utf-8"
    End Sub
    ''' <summary>
    ''' 1. Parametry: _Baza As String (par.wymagany), _User As String (par.wymagany), _Pass As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    ''' <param name="_Baza">Ścieżka Kaskada k2, ścieżka Optimy k3</param>
    <WebMethod(Description:="(id:1) Parametry: _Baza As String (par.wymagany), _User As String (par.wymagany), _Pass As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Login(_Baza As String, _User As String, _Pass As String) As String
        ' Any exception thrown while reading the licence, parsing dates or checking the password
        ' lands in the Catch below and is logged, then returned as an error result instead of
        ' propagating to the client.
        Try
            _writeFileLOG("JK_JSON_Login => Start", Me)
            ' Runs before any _Licencja_* value is read below; the date and version checks that
            ' follow depend on what is in those values at this point.
            Odczytaj_Licencje(False, Me, _Baza)
            ' Setting comparison trims and uppercases first, so " tak " also matches "TAK"; when
            ' it matches, the method refuses to work and no login is attempted.
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            Else
                ' A licence date holding exactly "DEMO" skips both the release-date check and the
                ' expiry check.
                If _Licencja_Data_Licencji.ToString = "DEMO" Then
                    'OK
                Else
                    ' Only the first ten characters of each value are parsed as dates, and both
                    ' are formatted as yyyy-MM-dd before a string comparison; fixed-width,
                    ' zero-padded year-month-day text sorts in the same order as the dates, so a
                    ' plain string ">" gives the chronological result.
                    If Format(CDate(Mid(_Licencja_Data_Produkcji.Trim, 1, 10)), "yyyy-MM-dd") > Format(CDate(Mid(_Licencja_Asysta.Trim, 1, 10)), "yyyy-MM-dd") Then
                        _writeFileLOG("Program zablokowany! => Data produkcji wersji programu: " & _Licencja_Data_Produkcji & ",Asysta udzielona do: " & _Licencja_Asysta, Me)
                        ' The text passed here is already a complete JSON object of the same
                        ' success/results/totalcount shape, built by hand with the release and
                        ' support dates embedded.
                        Return Return_Blad("{""success"":false,""results"":{""Program zablokowany!"":""True"",""Data produkcji wersji programu: """ & _Licencja_Data_Produkcji & """,""Asysta udzielona do: "",""" & _Licencja_Asysta & """},""totalcount"":0}")
                    Else
                        ' Compared against Now, including the current time of day, so a licence
                        ' whose stored date has no time part stops working from midnight at the
                        ' start of that day.
                        If CDate(_Licencja_Data_Licencji) < Now Then
                            _writeFileLOG("Licencja na program wygasła! => Licencja (wersja " & _Licencja_Wersja & ") udzielona do: " & _Licencja_Data_Licencji, Me)
                            Return Return_Blad("{""success"":false,""results"":{""Licencja na program wygasła!"":""True"",""Licencja (wersja " & _Licencja_Wersja & ") udzielona do: " & _Licencja_Data_Licencji & """},""totalcount"":0}")
                        Else
                            'OK
                        End If
                    End If
                End If

                ' Any result other than _Odp_OK is treated as a failure and returned to the caller
                ' unchanged, so the error text comes straight from Sprawdz_Haslo_OPT_Local.
                _Last_Error = GenerujDokumenty.Sprawdz_Haslo_OPT_Local(Me, _User, _Pass, _Baza)
                If _Last_Error <> _Odp_OK Then
                    Return _Last_Error
                Else
                    Dim _KEY As String = encodePassword(_User, _Pass, _Baza)
                    _writeFileLOG("JK_Login => Koniec", Me)
                    ' The key returned in results.key is derived from user, password and database
                    ' through encodePassword; later calls pass this value back as _KEY or
                    ' _API_KEY.
                    Return "{""success"":true,""results"":{""key"":""" & encodePassword(_User, _Pass, _Baza) & """},""totalcount"":0}"
                End If
            End If
        Catch ex As Exception
            _writeFileLOG("JK_Login => Błąd (ex): " & ex.Message, Me)
            Return Return_Blad("Wystąpił nieoczekiwany błąd: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' 2. Zamyka sesję i kasuje klucz _KEY = pobranie przez JK_Login(_Baza, _User, _Pass). Parametry: _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    ''' <param name="_API_KEY">Klucz pobrany poprzez JK_Login(_Baza, _User, _Pass)</param>
    <WebMethod(Description:="(id:2) Parametry: _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Logout(_API_KEY As String) As String
        ' Same gate as in JK_Login; JK_czas_serwera, JK_Licencja and JK_Sprawdz_Key have no such
        ' check and keep answering when the setting is "TAK".
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            _writeFileLOG("JK_Logout", Me)
            ' The logout result from WyLogowanie is passed back to the client as is, with no
            ' wrapping.
            Return WyLogowanie(_API_KEY, Me)
        End If
    End Function
    ''' <summary>
    ''' 3. Zwracana data i czas Windows'a. Parametry: Brak. Zwracana wartość: data i czas w formacie {"success":true,"results":{"Data i czas serwera":"2015-02-17 23:34:55"},"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="(id:3) Parametry: Brak. Zwracana wartość: data i czas w formacie {""success"":true,""results"":{""Data i czas serwera"":""2015-02-17 23:34:55""},""totalcount"":0}")>
    Public Function JK_czas_serwera() As String
        _writeFileLOG("JK_czas_serwera", Me)
        ' Now is the server's local time, and HH gives a 24-hour clock, so the value is a
        ' 19-character text such as YYYY-MM-DD hh:mm:ss.
        Return Return_OK_Tekst("{""Data i czas serwera"":""" & Format(Now, "yyyy-MM-dd HH:mm:ss") & """}")
    End Function
    ''' <summary>
    ''' 4. Zwracana data licencji. Parametry: _Baza As String (par.opcjonalny). Zwracana wartość: data i czas w formacie {"success":true,"results":{"Data i czas serwera":"2015-02-17 23:34:55"},"totalcount":0}
    ''' </summary>
    ''' <param name="_Baza">Ścieżka Kaskada k2, ścieżka Optimy k3</param>
    <WebMethod(Description:="(id:4) Parametry: _Baza As String (par.opcjonalny). Zwracana wartość: data i czas w formacie {""success"":true,""results"":{""Data i czas serwera"":""2015-02-17 23:34:55""},""totalcount"":0}")>
    Public Function JK_Licencja(_Baza As String) As String
        _writeFileLOG("JK_Licencja", Me)
        ' Called with True as its first argument, unlike JK_Login, which passes False; the fields
        ' read below hold whatever this call leaves in them.
        Odczytaj_Licencje(True, Me, _Baza)
        Dim strtekst As String
        ' Builds one JSON object by hand: each line appends a "Label: ":"value" pair followed by a
        ' comma, and the last pair has no trailing comma so the closing brace gives valid object
        ' syntax.
        strtekst = "{"
        strtekst = strtekst & """Wersja aplikacji: "":""" & My.Application.Info.Version.ToString() & ""","
        strtekst = strtekst & """Licencja w wersji: "":""" & _Licencja_Wersja & ""","
        strtekst = strtekst & """Licencja udzielona dla: "":""" & _Licencja_Text & ""","
        strtekst = strtekst & """Licencja do dnia: "":""" & _Licencja_Data_Licencji & ""","
        strtekst = strtekst & """Data produkcji tej wersji programu: "":""" & _Licencja_Data_Produkcji & ""","
        strtekst = strtekst & """Asysta do dnia: "":""" & _Licencja_Asysta & """"
        strtekst = strtekst & "}"
        Return Return_OK_Tekst(strtekst)
    End Function
    ''' <summary>
    ''' 5. Metoda sprawdza ważność klucza użytkownika. Parametry: _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    ''' <param name="_KEY">Klucz pobrany poprzez JK_Login(_Baza, _User, _Pass)</param>
    <WebMethod(Description:="(id:5) Parametry: _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Sprawdz_Key(_KEY As String) As String
        _writeFileLOG("JK_Sprawdz_Key", Me)
        ' Delegates entirely to Sprawdz_Key; no settings, licence or permission checks are made
        ' here.
        Return Sprawdz_Key(_KEY)
    End Function

    <WebMethod(Description:="(id:0) Operacja długotrwała! (plik ok 200-300 MB); Parametry: data_pliku As String (par.wymagany), kontrola_pliku As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ścieżka do pliku""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function Plik_Plaski_VAT_pobierz(data_pliku As String, kontrola_pliku As String) As String

        ' The download and the check below are refused under the same "TAK" setting as the other
        ' methods.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            _writeFileLOG("Plik_Plaski_VAT_pobierz", Me)
            Try
                Dim actualDate As Date
                ' CDate parses with the server's current culture; text it cannot read throws and
                ' is reported by the outer generic Catch.
                actualDate = CDate(data_pliku)

                Using client As New WebClient()
                    ' Remote address is the configured base address followed by the date as
                    ' yyyyMMdd and ".7z"; the archive is saved under the same date in the
                    ' Plik_Plaski_VAT folder below the path built from Server.MapPath("~"). A
                    ' WebException here is reported by the Catch for network errors.
                    client.DownloadFile(My.Settings.Adres_Plik_Plaski_VAT + Format(actualDate, "yyyyMMdd") + ".7z", JK_LastChar(Server.MapPath("~"), "\") & "Plik_Plaski_VAT\Plik_Plaski_VAT_" & Format(actualDate, "yyyyMMdd") + ".7z")
                End Using

                ' This inner Try covers extraction and the integrity check only; any failure
                ' inside it, including a missing file or a malformed checksum file, is returned as
                ' an unpacking error rather than reaching the outer handlers.
                Try
                    Dim sevenZipPath As String = My.Settings.Sciezka_Do_7Zip

                    ' Checking the configured path first returns a readable error instead of
                    ' letting Process.Start throw for a missing executable.
                    If Not File.Exists(sevenZipPath) Then
                        Return Return_Blad("Program 7z.exe nie został znaleziony. Zainstaluj 7-Zip.")
                    End If

                    ' 7-Zip arguments: "x" extracts with full paths, -o names the output folder
                    ' and must be followed directly by the path, and -y answers yes to all prompts
                    ' so existing files are overwritten without blocking. The output folder is the
                    ' archive path without ".7z".
                    Dim arguments As String = String.Format("x ""{0}"" -o""{1}"" -y", JK_LastChar(Server.MapPath("~"), "\") & "Plik_Plaski_VAT\Plik_Plaski_VAT_" & Format(actualDate, "yyyyMMdd") + ".7z", JK_LastChar(Server.MapPath("~"), "\") & "Plik_Plaski_VAT\Plik_Plaski_VAT_" & Format(actualDate, "yyyyMMdd")).Replace("\"c, Path.DirectorySeparatorChar)

                    Dim proc As New Process()
                    proc.StartInfo.FileName = sevenZipPath
                    proc.StartInfo.Arguments = arguments
                    proc.StartInfo.CreateNoWindow = True
                    proc.StartInfo.UseShellExecute = False
                    proc.StartInfo.RedirectStandardOutput = True
                    proc.Start()
                    ' Blocks the request until 7-Zip exits, so the files read by the integrity
                    ' check below are complete.
                    proc.WaitForExit()

                    ' Only "1" or "true" in any letter case switch on the check; any other value
                    ' returns success without verifying the extracted file.
                    If kontrola_pliku = "1" Or kontrola_pliku.ToUpper = "TRUE" Then
                        Using sha512 As New SHA512Managed()
                            Using fs As FileStream = File.OpenRead(JK_LastChar(Server.MapPath("~"), "\") & "Plik_Plaski_VAT\Plik_Plaski_VAT_" & Format(actualDate, "yyyyMMdd") & "\" & Format(actualDate, "yyyyMMdd") + ".json")
                                ' The digest is built over the stream, so the large JSON file is
                                ' not loaded into memory; 64 hash bytes become 128 uppercase hex
                                ' characters through "X2".
                                Dim hashBytes As Byte() = sha512.ComputeHash(fs)
                                Dim sb As New System.Text.StringBuilder()

                                For i As Integer = 0 To hashBytes.Length - 1
                                    sb.Append(hashBytes(i).ToString("X2"))
                                Next

                                Dim hash As String = sb.ToString()

                                Dim fileAll As String = File.ReadAllText(JK_LastChar(Server.MapPath("~"), "\") & "Plik_Plaski_VAT\Plik_Plaski_VAT_" & Format(actualDate, "yyyyMMdd") & "\" & Format(actualDate, "yyyyMMdd") + ".json.sha512sum", System.Text.Encoding.UTF8)
                                ' A checksum file in the usual "digest  filename" form splits into
                                ' exactly two parts because empty entries from the double space
                                ' are removed; part 0 is the digest and part 1 the file name.
                                Dim fileAllPart As String() = fileAll.Trim.Split(New Char() {Chr(32)}, StringSplitOptions.RemoveEmptyEntries)

                                ' The computed digest is lowercased because checksum files carry
                                ' lowercase hex; the check fails when the digest or the listed
                                ' file name differs from the expected yyyyMMdd + ".json".
                                If hash.ToLower <> fileAllPart(0).Trim Or Format(actualDate, "yyyyMMdd") + ".json" <> fileAllPart(1).Trim Then
                                    Return Return_Blad("Błąd podczas kontroli spójności pliku!")
                                End If
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    Return Return_Blad("Błąd podczas rozpakowywania: " & ex.Message)
                End Try

                ' The success result is the path of the downloaded .7z archive, passed through
                ' JSON_Tekst and wrapped in quotes, not the path of the extracted folder.
                Return Return_OK_Tekst("""" & JSON_Tekst(JK_LastChar(Server.MapPath("~"), "\") & "Plik_Plaski_VAT\Plik_Plaski_VAT_" & Format(actualDate, "yyyyMMdd") & ".7z") & """")
            Catch webEx As WebException
                Return Return_Blad("Wystąpił błąd sieci: " & webEx.Message)
            Catch ex As Exception
                Return Return_Blad("Wystąpił nieoczekiwany błąd: " & ex.Message)
            End Try
        End If


    End Function
    <WebMethod(Description:="(id:0) Parametry: data As String (par.wymagany), NIP As String (par.wymagany), rachunek_bankowy As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""Zarejestrowany/NieZarejestrowany""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function Plik_Plaski_VAT_sprawdz(data As String, NIP As String, rachunek_bankowy As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            _writeFileLOG("Plik_Plaski_VAT_pobierz", Me)
            Try
                Dim actualDate As Date
                ' The date selects which extracted file is searched and is also the first part of
                ' the hashed value, so it must match the date used when the file was downloaded.
                actualDate = CDate(data)

                Dim _valTransakcjiMnoznik As String = ""
                ' First pass over the extracted JSON: reads line by line and stops at the first
                ' line containing "liczbaTransformacji", which gives the number of hash rounds.
                Using reader As StreamReader = New StreamReader(JK_LastChar(Server.MapPath("~"), "\") & "Plik_Plaski_VAT\Plik_Plaski_VAT_" & Format(actualDate, "yyyyMMdd") & "\" & Format(actualDate, "yyyyMMdd") + ".json")
                    Dim line As String
                    Do
                        line = reader.ReadLine()
                        If (Not line Is Nothing) Then
                            line = line.Trim
                            If InStr(line, "liczbaTransformacji") > 0 Then
                                ' Takes the text after the first colon and strips quotes and
                                ' commas; for example a line "liczbaTransformacji": "3", yields 3.
                                _valTransakcjiMnoznik = line.Split(":"c)(1).Replace(Chr(34), "").Replace(",", "").Trim
                                Exit Do
                            End If
                        End If
                    Loop While Not line Is Nothing
                End Using

                ' Empty here means the marker line was never found, so no lookup is attempted.
                If _valTransakcjiMnoznik.Trim = "" Then
                    Return Return_Blad("Wystąpił dekodowania pliku!")
                Else
                    ' Dashes and spaces are removed from both NIP and account number before
                    ' concatenation; for example NIP "123-456 78" becomes "12345678", placed after
                    ' the eight-digit yyyyMMdd date and before the cleaned account number.
                    Dim _tmpValTransakcji As String = Format(actualDate, "yyyyMMdd") & NIP.Replace("-", "").Replace(" ", "").Trim & rachunek_bankowy.Replace("-", "").Replace(" ", "").Trim
                    Dim bytes As Byte()
                    Dim hashBytes As Byte()
                    Dim hashString As String
                    Try
                        ' CInt throws on non-numeric text, which the Catch below reports as a
                        ' coding error; a count of zero or less skips the loop and leaves the
                        ' plain concatenation unhashed.
                        Dim liczba_transformacji As Integer = CInt(_valTransakcjiMnoznik)
                        Dim licznik As Integer
                        For licznik = 1 To liczba_transformacji
                            ' Each round hashes the UTF-8 bytes of the previous round's output;
                            ' with a count of 2, round one hashes the raw date+NIP+account text
                            ' and round two hashes the 128-character lowercase hex digest from
                            ' round one.
                            bytes = System.Text.Encoding.UTF8.GetBytes(_tmpValTransakcji)

                            ' Obliczanie hashSHA512
                            Using hashProvider As New SHA512Managed()
                                hashBytes = hashProvider.ComputeHash(bytes)
                                ' BitConverter produces pairs like "AB-CD"; removing the dashes
                                ' and lowercasing gives plain lowercase hex, the form compared
                                ' against the file's lines.
                                hashString = BitConverter.ToString(hashBytes).Replace("-", "")
                                _tmpValTransakcji = hashString.ToLower
                            End Using
                        Next
                    Catch ex As Exception
                        Return Return_Blad("Wystąpił błąd kodowania danych: " & ex.Message)
                    End Try

                    ' The prefix is a double quote plus the first five hex characters, six
                    ' characters in total, so each line can be filtered by a short comparison
                    ' before the full digest is compared; a digest starting "abcde" gives the
                    ' prefix "abcde with a leading quote.
                    Dim prefixTrans As String = Chr(34) & Mid(_tmpValTransakcji, 1, 5)

                    Using reader As StreamReader = New StreamReader(JK_LastChar(Server.MapPath("~"), "\") & "Plik_Plaski_VAT\Plik_Plaski_VAT_" & Format(actualDate, "yyyyMMdd") & "\" & Format(actualDate, "yyyyMMdd") + ".json")
                        Dim line As String
                        Do
                            line = reader.ReadLine()
                            If (Not line Is Nothing) Then
                                line = line.Trim
                                If Mid(line, 1, 6) = prefixTrans Then
                                    line = line.Replace(Chr(34), "").Replace(",", "").Trim
                                    ' Lines passing the prefix filter are stripped of quotes and
                                    ' commas and must equal the whole final digest; a prefix match
                                    ' alone does not count.
                                    If line = _tmpValTransakcji Then
                                        ' The first exact match ends the scan and reports the pair
                                        ' as registered.
                                        Return Return_OK_Tekst("""Zarejestrowany""")
                                    End If
                                End If
                            End If
                        Loop While Not line Is Nothing
                    End Using
                End If

                ' Reached when the second pass finds no matching line; the negative outcome is
                ' sent through Return_Blad, the same path used for errors.
                Return Return_Blad("NieZarejestrowany")
            Catch ex As Exception
                Return Return_Blad("Wystąpił nieoczekiwany błąd: " & ex.Message)
            End Try
        End If


    End Function

    ''' <summary>
    ''' 6. Pobiera liste kolumn predefiniowanych (dodatkowych). Parametry: Brak. Zwracana wartość: Lista kolumn predefiniowanych (dodatkowych) możliwych do użycia w zapytaniu {"success":true,"results":["tablica JSON"],"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="(id:6) Parametry: Brak. Zwracana wartość: Lista kolumn predefiniowanych (dodatkowych) możliwych do użycia w zapytaniu {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}")>
    Public Function JK_Lista_Kolumn_Predefiniowanych_KNT() As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            _writeFileLOG("JK_Lista_Kolumn_Predefiniowanych_KNT", Me)
            ' A fixed list of extra column names for contractor queries; nothing is read from the
            ' database and no key is required.
            Return Return_OK_Tekst("[{""Adres kontrahenta"":""P_ADRES_KNT"",""krajowy / inny"":""P_KNT_EXPORT"",""odbiorca / dostawca"":""P_KNT_RODZAJ"",""firma / finalny"":""P_KNT_FINALNY""}]")
        End If


    End Function
    ''' <summary>
    ''' 7. Pobiera liste kolumn predefiniowanych (dodatkowych). Parametry: _KEY Brak. Zwracana wartość: Lista kolumn predefiniowanych (dodatkowych) możliwych do użycia w zapytaniu {"success":true,"results":["tablica JSON"],"totalcount":0}
    ''' </summary>
    <WebMethod(Description:="(id:7) Parametry: _KEY Brak. Zwracana wartość: Lista kolumn predefiniowanych (dodatkowych) możliwych do użycia w zapytaniu {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}")>
    Public Function JK_Lista_Kolumn_Predefiniowanych_TRN() As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            _writeFileLOG("JK_Lista_Kolumn_Predefiniowanych_TRN", Me)
            ' Fixed single-entry list for document queries, returned the same way as the
            ' contractor list above.
            Return Return_OK_Tekst("[{""Czy dokument rozliczony"":""P_TRN_ROZLICZONY""}]")
        End If


    End Function
    ''' <summary>
    ''' 9. Pobiera liste kategorii Optimy z limitem, przesunięciem, sortowaniem, ustawieniem kolumn, warunkiem i kontrolą sesji. Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    ''' <param name="_Kolumny">Wypełnianie opcjonalne, jeśli puste lub "*" to wszystkie kolumny</param>
    ''' <param name="_Warunek">Warunek np. ="ID=6", wypełnianie opcjonalne</param>
    ''' <param name="_Sortowanie">Musi być wypełnione</param>
    ''' <param name="_Od">Od którego rekordu wczytywać</param>
    ''' <param name="_Ile">Ile rekordów zwrócić</param>
    ''' <param name="_KEY">Klucz pobrany poprzez JK_Login(_Baza, _User, _Pass)</param>
    <WebMethod(Description:="(id:9) " & _Opis_Parametrow_Limit & " " & _Opis_Wynikow1)>
    Public Function JK_pobierz_liste_kategorii_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            ' Permission is checked against method id 9 and the supplied key before the paging
            ' values are looked at.
            If Sprawdz_upr_do_metody(9, _KEY) = False Then
                Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            Else
                ' Offset and count arrive as strings and are validated with IsNumeric before CInt,
                ' so a non-numeric value produces a descriptive error instead of a conversion
                ' exception.
                If IsNumeric(_Od) And IsNumeric(_Ile) Then
                    ' Table is fixed to cdn.Kategorie; the column list, condition and sort text
                    ' are trimmed and passed through to Pobierz_Liste unchanged.
                    Return Pobierz_Liste("JK_pobierz_liste_kategorii_pagination", _KEY, Me, False, "cdn.Kategorie", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
                Else
                    ' Empty inputs are replaced with "empty" only so the error message shows
                    ' something visible instead of blank text after ":=".
                    If _Od.Trim = "" Then _Od = "empty"
                    If _Ile.Trim = "" Then _Ile = "empty"
                    Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' 11. Pobiera liste z tabeli SQL z limitem, przesunięciem, sortowaniem, ustawieniem kolumn, warunkiem i kontrolą sesji. Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Tabela As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    ''' <param name="_Kolumny">Wypełnianie opcjonalne, jeśli puste lub "*" to wszystkie kolumny</param>
    ''' <param name="_Warunek">Warunek np. ="ID=6", wypełnianie opcjonalne</param>
    ''' <param name="_Sortowanie">Musi być wypełnione</param>
    ''' <param name="_Tabela">Np.: temp_jk_rozl_vat_dok_new, fk_plan_kont, cdn.Kategorie</param>
    ''' <param name="_Od">Od którego rekordu wczytywać</param>
    ''' <param name="_Ile">Ile rekordów zwrócić</param>
    ''' <param name="_KEY">Klucz pobrany poprzez JK_Login(_Baza, _User, _Pass)</param>
    <WebMethod(Description:="(id:11) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Tabela As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_SQL_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Tabela As String, _Od As String, _Ile As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            If Sprawdz_upr_do_metody(11, _KEY) = False Then
                Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            Else
                ' Order of checks: setting, permission for id 11, active session for this key,
                ' licence level, then numeric paging values; the first failing check decides the
                ' returned error.
                If Czy_Sessja_Aktywna(_KEY, "JK_pobierz_liste_SQL_pagination", True) = True Then
                    ' Reads the licence level already held in _Licencja_WersjaNr; this method does
                    ' not read the licence itself, so a level below 1 rejects the call.
                    If _Licencja_WersjaNr < 1 Then
                        Return Return_Blad("JK_pobierz_liste_SQL_pagination => Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja minimum PLUS 1!")
                    Else
                        If IsNumeric(_Od) And IsNumeric(_Ile) Then
                            ' Same call as in the category method, but the table name comes from
                            ' the caller's _Tabela.
                            Return Pobierz_Liste("JK_pobierz_liste_SQL_pagination", _KEY, Me, False, _Tabela, _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
                        Else
                            If _Od.Trim = "" Then _Od = "empty"
                            If _Ile.Trim = "" Then _Ile = "empty"
                            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
                        End If
                    End If
                Else
                    Return Return_Blad("Sesja wygasła.")
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' 12. Pobiera liste z tabeli SQL. Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _Tabela As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {"success":true,"results":["tablica JSON"],"totalcount":0}, jeśli błąd {"success":false,"results":{"error":"komunikat błędu"},"totalcount":0}
    ''' </summary>
    ''' <param name="_Kolumny">Wypełnianie opcjonalne, jeśli puste lub "*" to wszystkie kolumny</param>
    ''' <param name="_Warunek">Warunek np. ="ID=6", wypełnianie opcjonalne</param>
    ''' <param name="_Sortowanie">Musi być wypełnione</param>
    ''' <param name="_Tabela">Np.: temp_jk_rozl_vat_dok_new, fk_plan_kont, cdn.Kategorie</param>
    ''' <param name="_KEY">Klucz pobrany poprzez JK_Login(_Baza, _User, _Pass)</param>
    <WebMethod(Description:="(id:12) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _Tabela As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_SQL(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Tabela As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            If Sprawdz_upr_do_metody(12, _KEY) = False Then
                Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            Else
                ' Same session and licence checks as the paged variant, under method id 12.
                If Czy_Sessja_Aktywna(_KEY, "JK_pobierz_liste_SQL", True) = True Then
                    If _Licencja_WersjaNr < 1 Then
                        Return Return_Blad("JK_pobierz_liste_SQL => Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja minimum PLUS 1!")
                    Else
                        ' Passes 0 for both offset and count, the non-paged form of the call made
                        ' by JK_pobierz_liste_SQL_pagination.
                        Return Pobierz_Liste("JK_pobierz_liste_SQL", _KEY, Me, False, _Tabela, _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
                    End If
                Else
                    Return Return_Blad("Sesja wygasła.")
                End If
            End If
        End If
    End Function

End Class
