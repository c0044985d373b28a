Imports System.Web
Imports System.Web.Services
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports System.XML
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Net.Json
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports ADODB
Imports JK_Bibliotekax_4

Imports CDNTwrb1
Imports OP_KASBOLib
Imports CDNHeal
Imports CDNHlmn


Partial Public Class MilaTia
    Inherits System.Web.Services.WebService
#Region "KONTRAHENCI"

    ''' <summary>
    ''' Signs the caller in and writes a JSON reply to the response instead of returning a value.
    ''' The steps run in a fixed order: log the start, load licence data for _Baza, apply the
    ''' XML-only gate, check the licence dates, check the password, and only then issue the key.
    ''' </summary>
    <WebMethod(description:="(id:33) Parametry: _Baza As String (par.wymagany), _User As String (par.wymagany), _Pass As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_Login(_Baza As String, _User As String, _Pass As String)
        _writeFileLOG("JK_JSON_Login => Start", Me)
        ' The licence fields read in the checks below (_Licencja_Data_Licencji,
        ' _Licencja_Data_Produkcji, _Licencja_Asysta, _Licencja_Wersja) are all read after this
        ' call. Moving it below the checks would make them test whatever values an earlier request
        ' left in the module.
        Odczytaj_Licencje(False, Me, _Baza)

        ' The setting is upper-cased and trimmed before the comparison, so " tak " matches too.
        ' When it matches, the request ends with an error reply before any licence or password
        ' work is done. The same gate opens most methods in this class.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        Try
            ' A DEMO licence skips both date checks below and goes straight to the password check.
            If Module_JK_Licencja._Licencja_Data_Licencji.ToString() = "DEMO" Then
            Else
                ' Each value is cut to its first 10 characters, parsed with CDate, and
                ' re-formatted as yyyy-MM-dd. In that fixed-width form, comparing the strings
                ' gives the same order as comparing the dates. So a production date one month
                ' after the support end date compares greater, and the program is blocked.
                If Format(CDate(Mid(Module_JK_Licencja._Licencja_Data_Produkcji.Trim(), 1, 10)), "yyyy-MM-dd") > Format(CDate(Mid(Module_JK_Licencja._Licencja_Asysta.Trim(), 1, 10)), "yyyy-MM-dd") Then
                    _writeFileLOG("Program zablokowany! => Data produkcji wersji programu: " & Module_JK_Licencja._Licencja_Data_Produkcji & ",Asysta udzielona do: " & Module_JK_Licencja._Licencja_Asysta, Me)
                    Context.Response.Write("{""success"":false,""results"":{""Program zablokowany!"":""True"",""Data produkcji wersji programu: """ & Module_JK_Licencja._Licencja_Data_Produkcji & """,""Asysta udzielona do: "",""" & Module_JK_Licencja._Licencja_Asysta & """},""totalcount"":0}")
                    Exit Sub
                End If

                ' This runs only after the production-date check has passed. The licence end date
                ' is compared with the current moment, and if it is earlier, the login is refused
                ' with the licence version and end date in the reply.
                If Module_JK_Licencja._Licencja_Data_Licencji < Now Then
                    _writeFileLOG("Licencja na program wygasła! => Licencja (wersja " & Module_JK_Licencja._Licencja_Wersja & ") udzielona do: " & Module_JK_Licencja._Licencja_Data_Licencji, Me)
                    Context.Response.Write("{""success"":false,""results"":{""Licencja na program wygasła!"":""True"",""Licencja (wersja " & Module_JK_Licencja._Licencja_Wersja & ") udzielona do: " & Module_JK_Licencja._Licencja_Data_Licencji & """},""totalcount"":0}")
                    Exit Sub
                End If
            End If

            ' Sprawdz_Haslo_OPT_Local returns text. Only a result equal to _Odp_OK counts as
            ' success. Any other text is written to the client unchanged as the reply.
            _Last_Error = GenerujDokumenty.Sprawdz_Haslo_OPT_Local(Me, _User, _Pass, _Baza)
            If _Last_Error = _Odp_OK Then
                ' The key is produced by encodePassword from user, password and database together.
                ' It is sent back as "key", and the other methods in this class take a _KEY
                ' argument.
                Dim key As String = encodePassword(_User, _Pass, _Baza)

                _writeFileLOG("JK_JSON_Login => Koniec", Me)
                ' IIf inserts "Wersja_DEMO":true before the key only for a DEMO licence. A DEMO
                ' login therefore yields {"success":true,"results":{"Wersja_DEMO":true,
                ' "key":"…"},"totalcount":0}, and a full licence gives the same reply without that
                ' field.
                Context.Response.Write("{""success"":true,""results"":" & "{" & IIf(Module_JK_Licencja._Licencja_Data_Licencji.ToString() = "DEMO", """Wersja_DEMO"":true, ", "") & """key"":" & """" & key & """},""totalcount"":0}")
            Else
                Context.Response.Write(_Last_Error)
            End If
        Catch ex As Exception
            ' Exceptions raised by the date parsing or the password check are passed to oo. This
            ' method writes nothing more to the response on that path.
            JK_Bibliotekax_4.Module_JK_Funkcje.oo()
        End Try
    End Sub

    ''' <summary>
    ''' Logout has only the XML-only gate. It makes no method-permission or session check here and
    ''' passes the key straight to WyLogowanie.
    ''' </summary>
    <WebMethod(description:="(id:34) Parametry: _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_Logout(_API_KEY As String)

        ' Unlike login, the gate runs before anything is logged, so calls refused in XML-only mode
        ' leave no "JK_Logout" log entry.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        ' Whatever text WyLogowanie returns for this key is written to the client as the whole
        ' reply.
        _writeFileLOG("JK_Logout", Me)
        Context.Response.Write(WyLogowanie(_API_KEY, Me))
    End Sub

    ''' <summary>
    ''' Needs no key, licence or XML-only check, so it answers in every mode. The time uses HH, the
    ''' 24-hour clock, and the server's local time from Now.
    ''' </summary>
    <WebMethod(description:="(id:35) Parametry: Brak. Zwracana wartość: data i czas w formacie {""success"":true,""results"":{""Data i czas serwera"":""2015-02-17 23:34:55""},""totalcount"":0}")>
    Public Sub JK_JSON_czas_serwera()
        _writeFileLOG("JK_czas_serwera", Me)
        Context.Response.Write(Return_OK_Tekst("{""Data i czas serwera"":""" & Format(Now, "yyyy-MM-dd HH:mm:ss") & """}"))
    End Sub

    ''' <summary>
    ''' Reports the licence as loaded for _Baza and passes True as the first argument to
    ''' Odczytaj_Licencje, where login passes False. The XML-only gate does not apply here.
    ''' </summary>
    <WebMethod(description:="(id:36) Parametry: _Baza As String (par.opcjonalny). Zwracana wartość: data i czas w formacie {""success"":true,""results"":{""Data i czas serwera"":""2015-02-17 23:34:55""},""totalcount"":0}")>
    Public Sub JK_JSON_Licencja(_Baza As String)
        _writeFileLOG("JK_Licencja", Me)
        Odczytaj_Licencje(True, Me, _Baza)

        ' The object is built in a fixed field order: application version, licence version,
        ' licensee, licence end, production date, support end. Each JSON key keeps its literal ":
        ' " suffix, and only the last field lacks a trailing comma.
        Dim JSON As String = "{"
        JSON = JSON & """Wersja aplikacji: "":""" & My.Application.Info.Version.ToString & ""","
        JSON = JSON & """Licencja w wersji: "":""" & Module_JK_Licencja._Licencja_Wersja & ""","
        JSON = JSON & """Licencja udzielona dla: "":""" & Module_JK_Licencja._Licencja_Text & ""","
        JSON = JSON & """Licencja do dnia: "":""" & Module_JK_Licencja._Licencja_Data_Licencji & ""","
        JSON = JSON & """Data produkcji tej wersji programu: "":""" & Module_JK_Licencja._Licencja_Data_Produkcji & ""","
        JSON = JSON & """Asysta do dnia: "":""" & Module_JK_Licencja._Licencja_Asysta & """"
        JSON = JSON & "}"

        Context.Response.Write(Return_OK_Tekst(JSON))
    End Sub

    ''' <summary>
    ''' Returns a fixed list rather than reading the database. The array holds one object that maps
    ''' a readable label to the predefined column code a caller can put in _Kolumny for contractor
    ''' queries.
    ''' </summary>
    <WebMethod(description:="(id:37) Parametry: Brak. Zwracana wartość: Lista kolumn predefiniowanych (dodatkowych) możliwych do użycia w zapytaniu {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}")>
    Public Sub JK_JSON_Lista_Kolumn_Predefiniowanych_KNT()

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        _writeFileLOG("JK_Lista_Kolumn_Predefiniowanych_KNT", Me)
        ' Four label/code pairs in a single object, wrapped in [ ] so that Return_OK_Tekst
        ' receives a JSON array.
        Context.Response.Write(Return_OK_Tekst("[" & "{""Adres kontrahenta"":""P_ADRES_KNT"",""krajowy / inny"":""P_KNT_EXPORT"",""odbiorca / dostawca"":""P_KNT_RODZAJ"",""firma / finalny"":""P_KNT_FINALNY""}" & "]"))
    End Sub

    ''' <summary>
    ''' Same pattern as the contractor list, with the one predefined column for transaction queries.
    ''' </summary>
    <WebMethod(description:="(id:38) Parametry: Brak. Zwracana wartość: Lista kolumn predefiniowanych (dodatkowych) możliwych do użycia w zapytaniu {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}")>
    Public Sub JK_JSON_Lista_Kolumn_Predefiniowanych_TRN()

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        _writeFileLOG("JK_Lista_Kolumn_Predefiniowanych_TRN", Me)
        Context.Response.Write(Return_OK_Tekst("[" & "{""Czy dokument rozliczony"":""P_TRN_ROZLICZONY""}" & "]"))
    End Sub

    ''' <summary>
    ''' Same pattern again, with five predefined columns for the bank/cash area: bank name plus the
    ''' RKB turnover, income, outflow and closing-balance codes.
    ''' </summary>
    <WebMethod(description:="(id:39) Parametry: Brak. Zwracana wartość: Lista kolumn predefiniowanych (dodatkowych) możliwych do użycia w zapytaniu {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}")>
    Public Sub JK_JSON_Lista_Kolumn_Predefiniowanych_KB()

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        _writeFileLOG("JK_Lista_Kolumn_Predefiniowanych_KB", Me)
        Context.Response.Write(Return_OK_Tekst("[" & "{""Nazwa banku"":""P_NAZWA_BANKU"",""RKB obroty"":""P_RKB_Obroty"",""RKB przychody"":""P_RKB_Przychody"",""RKB rozchody"":""P_RKB_Rozchody"",""RKB stan końcowy"":""P_RKB_Stkoncowy""}" & "]"))
    End Sub

    ''' <summary>
    ''' Paged list from cdn.Kategorie. The checks run in order: XML-only gate, then permission for
    ''' method id 40, then numeric validation of _Od and _Ile. The first failure ends the request
    ''' with its own error reply.
    ''' </summary>
    <WebMethod(description:="(id:40) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_kategorii_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String)

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        ' The number passed here equals the id in this method's description, and each list method
        ' uses its own id. A copied method must have its number changed, or it will be governed by
        ' another method's permission.
        If Sprawdz_upr_do_metody(40, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If

        ' _Od and _Ile arrive as strings and must both pass IsNumeric before conversion. CInt
        ' rounds to the nearest even number, so "2.5" becomes 2 and "3.5" becomes 4.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Column list, filter and sort text are trimmed before being handed to Pobierz_Liste,
            ' together with the method name, the key and the fixed table cdn.Kategorie.
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_kategorii_pagination", _KEY, Me, False, "cdn.Kategorie", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile)))
        Else
            ' Blank values are replaced by the word "empty" so the message shows something
            ' visible. For example, _Od="" and _Ile="x" produce "IsNumeric(_Od:=empty)=false or
            ' IsNumeric(_Ile:=x)=false".
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the category list, under permission id 41, reading from cdn.FormyPlatnosci.
    ''' </summary>
    <WebMethod(description:="(id:41) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_form_platnosci_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String)

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        If Sprawdz_upr_do_metody(41, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If

        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_form_platnosci_pagination", _KEY, Me, False, "cdn.FormyPlatnosci", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile)))
        Else
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

    ''' <summary>
    ''' Paged list from a table the caller names in _Tabela. It adds two gates beyond the
    ''' fixed-table methods: an active-session check for the key, then a licence level of at least
    ''' 1.0.
    ''' </summary>
    <WebMethod(description:="(id:42) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Tabela As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_SQL_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Tabela As String, _Od As String, _Ile As String, _KEY As String)

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        If Sprawdz_upr_do_metody(42, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If

        ' The session check runs before the licence-level check. An expired key therefore gets
        ' "Sesja wygasła." whatever licence is installed.
        If Czy_Sessja_Aktywna(_KEY, "JK_JSON_pobierz_liste_SQL_pagination", True) = True Then

            ' _Licencja_WersjaNr is compared as a number. Below 1.0 the reply names the installed
            ' licence version and the minimum level that is required.
            If Module_JK_Licencja._Licencja_WersjaNr >= 1.0 Then

                If IsNumeric(_Od) And IsNumeric(_Ile) Then
                    ' _Tabela is passed on as given, without trimming, while the column, filter
                    ' and sort strings are trimmed.
                    Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_SQL_pagination", _KEY, Me, False, _Tabela, _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile)))
                Else
                    If _Od.Trim() = "" Then _Od = "empty"
                    If _Ile.Trim() = "" Then _Ile = "empty"
                    Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
                End If
            Else
                Context.Response.Write(Return_Blad("JK_JSON_pobierz_liste_SQL_pagination => Posiadasz licencję " & Module_JK_Licencja._Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja minimum PLUS 1!"))
            End If

        Else
            Context.Response.Write(Return_Blad("Sesja wygasła."))
        End If
    End Sub

    ''' <summary>
    ''' Unpaged variant of the caller-named table query, under permission id 43. It has the same
    ''' session and licence gates, and no _Od/_Ile validation.
    ''' </summary>
    <WebMethod(description:="(id:43) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _Tabela As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_SQL(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Tabela As String, _KEY As String)

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        If Sprawdz_upr_do_metody(43, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If

        If Czy_Sessja_Aktywna(_KEY, "JK_JSON_pobierz_liste_SQL", True) = True Then

            If Module_JK_Licencja._Licencja_WersjaNr >= 1.0 Then
                ' Offset and count are passed as 0, 0, the same values the other unpaged list
                ' method in this class uses.
                Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_SQL", _KEY, Me, False, _Tabela, _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0))
            Else
                Context.Response.Write(Return_Blad("JK_JSON_pobierz_liste_SQL => Posiadasz licencję " & Module_JK_Licencja._Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja minimum PLUS 1!"))
            End If

        Else
            Context.Response.Write(Return_Blad("Sesja wygasła."))
        End If
    End Sub

    ''' <summary>
    ''' Adds an article from the JSON in _JSON. This wrapper applies only the XML-only gate, and
    ''' everything else, key included, is passed to GenerujDokumenty.Dodaj_Towar.
    ''' </summary>
    <WebMethod(description:="(id:195) Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Twr_Produkt, Twr_Typ, Twr_Kod, Twr_Nazwa, Twr_JM, Twr_StawkaZwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_dodaj_towar(_JSON As String, _KEY As String)

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        ' The method name is passed along with the data, so Dodaj_Towar receives the name of the
        ' entry point that called it.
        Context.Response.Write(GenerujDokumenty.Dodaj_Towar(_JSON, "JK_JSON_dodaj_towar", Me, _KEY))
    End Sub

    ''' <summary>
    ''' Same operation as the JSON variant above, but the text is returned as the method's value, so
    ''' the web-service framework serializes it instead of it being written raw to the response.
    ''' </summary>
    <WebMethod(description:="(id:196) Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Twr_Produkt, Twr_Typ, Twr_Kod, Twr_Nazwa, Twr_JM, Twr_StawkaZwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_towar(_JSON As String, _KEY As String) As String

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            ' In XML-only mode the error reply is returned here instead of written, keeping the
            ' function's single return path.
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If

        Return GenerujDokumenty.Dodaj_Towar(_JSON, "JK_dodaj_towar", Me, _KEY)
    End Function


    ''' <summary>
    ''' Passes the article id in _TwrID and the key to GenerujDokumenty.Dodaj_Towar_dodaj_stawkiOSS,
    ''' with only the XML-only gate in front of it.
    ''' </summary>
    <WebMethod(description:="(id:195) Parametry: _TwrID As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Twr_Produkt, Twr_Typ, Twr_Kod, Twr_Nazwa, Twr_JM, Twr_StawkaZwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_dodaj_Towar_dodaj_stawkiOSS(_TwrID As String, _KEY As String)

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        Context.Response.Write(GenerujDokumenty.Dodaj_Towar_dodaj_stawkiOSS(_TwrID, "JK_JSON_dodaj_Towar_dodaj_stawkiOSS", Me, _KEY))
    End Sub


    ''' <summary>
    ''' Function form of the call above: same arguments, except for the entry-point name, with the
    ''' result returned as the method's value.
    ''' </summary>
    <WebMethod(description:="(id:196) Parametry: _TwrID As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Twr_Produkt, Twr_Typ, Twr_Kod, Twr_Nazwa, Twr_JM, Twr_StawkaZwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_Towar_dodaj_stawkiOSS(_TwrID As String, _KEY As String) As String

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If

        Return GenerujDokumenty.Dodaj_Towar_dodaj_stawkiOSS(_TwrID, "JK_dodaj_Towar_dodaj_stawkiOSS", Me, _KEY)
    End Function

#End Region

#Region "MARKI"

    ''' <summary>
    ''' Paged list from cdn.Marki under permission id 44. It follows the same gate order as the
    ''' other paged methods: XML-only, permission, numeric _Od/_Ile.
    ''' </summary>
    <WebMethod(description:="(id:44) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_marek_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String)

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        If Sprawdz_upr_do_metody(44, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If

        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' The first argument is the name string handed to Pobierz_Liste, which here differs
            ' from this method's own name.
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_producentow_pagination", _KEY, Me, False, "cdn.Marki", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile)))
        Else
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

    ''' <summary>
    ''' Unpaged list from cdn.Marki under permission id 45. It has no session or licence-level gate,
    ''' and offset and count are passed as 0, 0.
    ''' </summary>
    <WebMethod(description:="(id:45) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_marek(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String)

        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If

        If Sprawdz_upr_do_metody(45, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If

        ' Filter, columns and sort are trimmed as in the paged variant.
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_producentow", _KEY, Me, False, "cdn.Marki", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0))
    End Sub

#End Region

End Class
