Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports ADODB

Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

    'POBRANIE LISTY 
    <WebMethod(Description:="(id:44) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_producentow_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) 'jej kod    
        ' The read-only mode check comes first, so while it is on every caller gets this message,
        ' even with a valid key. The setting is trimmed and upper-cased, so "tak", " Tak " and
        ' "TAK" all switch it on.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        ' Permission is checked by the numeric method id, not by the method name. Id 44 is also
        ' used by the contractor pagination method, so a key allowed here is allowed there too.
        If Sprawdz_upr_do_metody(44, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' Both paging values arrive as text and must pass IsNumeric before they are forwarded.
        ' Because the plain And does not short-circuit, both values are always tested. They are
        ' passed to Pobierz_Liste still as strings, together with the table name and the trimmed
        ' column, filter and sort texts.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_producentow_pagination", _KEY, Me, False, "cdn.Producenci", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, _Od, _Ile))
        Else
            ' Blank values are replaced only so that the error text shows a visible marker. For
            ' example, _Od = "  " and _Ile = "20" produce "IsNumeric(_Od:=empty)=false or
            ' IsNumeric(_Ile:=20)=false". Non-blank, non-numeric text such as "abc" is echoed as
            ' it is.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

    'POBRANIE LISTY
    <WebMethod(Description:="(id:45) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_producentow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) 'jej kod
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(45, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' This is the same call as the pagination variant, but with the literal 0, 0 in place of
        ' the offset and count. That is why this method has no numeric check.
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_producentow", _KEY, Me, False, "cdn.Producenci", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    ' ---------------------------------------------
    '(Zdjecia marek)
    ' ---------------------------------------------
    <WebMethod(Description:="(id:69) Parametry: _Czy_Pobierac_z_Bazy As String <Tak/Nie>(par.wymagany), _MrkIds As String, _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_zdjec_marek(_Czy_Pobierac_z_Bazy As String, _MrkIds As String, _KEY As String) 'kod 
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(69, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' The call is logged only after the read-only and permission gates have passed, so
        ' rejected calls never reach this log line.
        _writeFileLOG("JK_JSON_pobierz_liste_zdjec_marek", Me)
        If Czy_Sessja_Aktywna(_KEY, "JK_JSON_pobierz_liste_zdjec_marek", True) = True Then
            'pobieranie_zdjęcia
            '________________________________________________________________________________________________________________________________________________________________
            Try
                ' Ids are concatenated straight into the IN list, so they must be plain
                ' comma-separated digits with optional spaces. " 3, 17 ,42" passes. "3;17",
                ' "3,,17" and "-5" are rejected. A blank list skips the check and leads to a query
                ' with no id filter.
                If _MrkIds.Trim <> "" AndAlso Not Regex.IsMatch(_MrkIds, "^\s*\d+(\s*,\s*\d+)*\s*$") Then
                    Context.Response.Write(Return_Blad("Nieprawidłowa lista identyfikatorów."))
                    Exit Sub
                End If
                ' The query walks from brand to logo link (via Mrk_Logo) and then to the binary
                ' record, and keeps only links with DBL_Typ 4. GROUP BY makes each brand name
                ' appear once even when several rows join. For example, _MrkIds = "3,17" gives
                ' "WHERE Mrk_MrkId in (3,17) and (DBL_Typ = 4)", while a blank list gives "WHERE
                ' (DBL_Typ = 4)" alone.
                Dim _SQLQuery As String = "SELECT CDN.Marki.Mrk_Nazwa"
                _SQLQuery &= " FROM CDN.Marki INNER JOIN CDN.DaneBinarneLinki ON CDN.Marki.Mrk_Logo = CDN.DaneBinarneLinki.DBL_DBLID INNER JOIN CDN.DaneBinarne ON CDN.DaneBinarneLinki.DBL_DabId = CDN.DaneBinarne.DAB_DABID"
                _SQLQuery &= " WHERE  " & IIf(_MrkIds.Trim <> "", " Mrk_MrkId in (" & _MrkIds & ") and ", "") & "   (CDN.DaneBinarneLinki.DBL_Typ = 4) GROUP BY CDN.Marki.Mrk_Nazwa"
                Dim _DT As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(_SQLQuery, False)
                ' _Last_Error is compared with _Odp_OK, the value the code treats as success. Any
                ' other text is written to the client verbatim.
                If _Last_Error <> _Odp_OK Then
                    Context.Response.Write(_Last_Error)
                End If
                ' Login, export and logout run only when at least one brand was found. A list of
                ' ids that matches no brand with a type-4 logo link goes to the "Brak rekordów."
                ' branch instead.
                If _DT.Rows.Count > 0 Then
                    Dim _sb_Zdjecia_base64 As New StringBuilder
                    ' One login covers the whole loop. Each Zapisz_zdjecia_marek call below runs
                    ' between this login and the logout after the loop.
                    Dim _Logowanie_Odp As String = GenerujDokumenty.Logowanie_Do_Optimy("JK_JSON_pobierz_liste_zdjec_marek", Me, _KEY)
                    If _Logowanie_Odp = _Odp_OK Then
                        For Each row As DataRow In _DT.Rows
                            ' A comma is added before every fragment except the first, which
                            ' builds the body of a JSON array. Three fragments A, B and C become
                            ' "A,B,C", and this is later wrapped as {"Zdjecia":[A,B,C]}.
                            If _sb_Zdjecia_base64.Length > 0 Then _sb_Zdjecia_base64.Append(",")
                            ' The flag is True only when the trimmed, upper-cased parameter equals
                            ' "TAK". "Nie", "yes" or an empty string all give False. Each brand is
                            ' identified to the export call by its name, not by its id.
                            _sb_Zdjecia_base64.Append(GenerujDokumenty.Zapisz_zdjecia_marek(CStr(row.Item("Mrk_Nazwa")), Me, IIf(_Czy_Pobierac_z_Bazy.Trim.ToUpper = "TAK", True, False)))
                        Next
                        ' Logout happens only on this success path, after the last fragment has
                        ' been appended.
                        GenerujDokumenty.Wylogowanie_Z_Optimy(Me)
                        ' The assembled array object is passed to Return_OK_Tekst, which gives it
                        ' the common response shape.
                        Context.Response.Write(Return_OK_Tekst("{""Zdjecia"":[" & _sb_Zdjecia_base64.ToString & "]}"))
                    Else
                        ' When login fails, its response text is forwarded unchanged. There is no
                        ' logout, because no session was opened.
                        Context.Response.Write(_Logowanie_Odp)
                    End If
                Else
                    Context.Response.Write(Return_Blad("Brak rekordów."))
                End If

            Catch ex As Exception
                Context.Response.Write(Return_Blad(ex.Message))

            End Try

        Else
            ' Reached when Czy_Sessja_Aktywna reports the key's session as inactive. No query or
            ' login is attempted.
            Context.Response.Write(Return_Blad("Sesja wygasła."))

        End If
    End Sub


    ' ---------------------------------------------
    '(Zdjecia producentow)
    ' ---------------------------------------------
    <WebMethod(Description:="(id:69) Parametry: _Czy_Pobierac_z_Bazy As String <Tak/Nie>(par.wymagany), _PrdIds As String, _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_zdjec_producentow(_Czy_Pobierac_z_Bazy As String, _PrdIds As String, _KEY As String) 'kod 
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        ' This uses the same permission id 69 as the brand photo method, so one grant covers both.
        If Sprawdz_upr_do_metody(69, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        _writeFileLOG("JK_JSON_pobierz_liste_zdjec_producentow", Me)
        If Czy_Sessja_Aktywna(_KEY, "JK_JSON_pobierz_liste_zdjec_producentow", True) = True Then
            'pobieranie_zdjęcia
            '________________________________________________________________________________________________________________________________________________________________
            Try
                ' The same id-list rule applies as for brands: comma-separated digits with
                ' optional spaces, checked only when the list is not blank.
                If _PrdIds.Trim <> "" AndAlso Not Regex.IsMatch(_PrdIds, "^\s*\d+(\s*,\s*\d+)*\s*$") Then
                    Context.Response.Write(Return_Blad("Nieprawidłowa lista identyfikatorów."))
                    Exit Sub
                End If
                ' Producers are joined directly to the binary data through Prd_Logo, with no link
                ' table or type filter. With ids such as "5,8", the text "WHERE Prd_PrdId in (5,8)
                ' GROUP BY Prd_Kod" is appended. With a blank list nothing is appended, so every
                ' producer joined to a binary record is read without grouping.
                Dim _SQLQuery As String = "SELECT Prd_Kod"
                _SQLQuery &= " FROM CDN.DaneBinarne INNER JOIN CDN.Producenci ON  DAB_DABID =  Prd_Logo"
                _SQLQuery &= "   " & IIf(_PrdIds.Trim <> "", " WHERE Prd_PrdId in (" & _PrdIds & ")    GROUP BY Prd_Kod", "")
                Dim _DT As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(_SQLQuery, False)
                If _Last_Error <> _Odp_OK Then
                    Context.Response.Write(_Last_Error)
                End If
                If _DT.Rows.Count > 0 Then
                    Dim _sb_Zdjecia_base64 As New StringBuilder
                    ' As for brands, one login spans the whole loop and the logout follows the
                    ' last export.
                    Dim _Logowanie_Odp As String = GenerujDokumenty.Logowanie_Do_Optimy("JK_JSON_pobierz_liste_zdjec_producentow", Me, _KEY)
                    If _Logowanie_Odp = _Odp_OK Then
                        For Each row As DataRow In _DT.Rows
                            If _sb_Zdjecia_base64.Length > 0 Then _sb_Zdjecia_base64.Append(",")
                            ' Producers are passed to the export by Prd_Kod. The same "TAK" test
                            ' decides the flag.
                            _sb_Zdjecia_base64.Append(GenerujDokumenty.Zapisz_zdjecia_producentow(CStr(row.Item("Prd_Kod")), Me, IIf(_Czy_Pobierac_z_Bazy.Trim.ToUpper = "TAK", True, False)))
                        Next
                        GenerujDokumenty.Wylogowanie_Z_Optimy(Me)
                        Context.Response.Write(Return_OK_Tekst("{""Zdjecia"":[" & _sb_Zdjecia_base64.ToString & "]}"))
                    Else
                        Context.Response.Write(_Logowanie_Odp)
                    End If
                Else
                    Context.Response.Write(Return_Blad("Brak rekordów."))
                End If

            Catch ex As Exception
                Context.Response.Write(Return_Blad(ex.Message))

            End Try

        Else
            Context.Response.Write(Return_Blad("Sesja wygasła."))

        End If
    End Sub

    '---------------------------------------------------------------------
    'KONTRAHENCI
    '---------------------------------------------------------------------

    'POBRANIE LISTY 
    <WebMethod(Description:="(id:44) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_kontrahentow_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) 'jej kod
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(44, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' Contractors use the same numeric validation and "empty" substitution as the producer
        ' pagination method; only the table name passed on differs.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_kontrahentow_pagination", _KEY, Me, False, "cdn.kontrahenci", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, _Od, _Ile))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

    'POBRANIE LISTY 
    <WebMethod(Description:="(id:45) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_kontrahentow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) 'jej kod
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(45, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' The paging arguments are again replaced by 0, 0, with cdn.kontrahenci as the source
        ' table.
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_kontrahentow", _KEY, Me, False, "cdn.kontrahenci", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    '------------------------------------------------------------------------------------------

    'POBRANIE LISTY 
    <WebMethod(Description:="(id:46) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_atrybutow_kontrahentów(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) 'jej kod
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(46, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' The attribute list reads cdn.KntAtrybuty through the same generic Pobierz_Liste path.
        ' The caller's column, filter and sort texts are passed on trimmed.
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_atrybutow_kontrahenta", _KEY, Me, False, "cdn.KntAtrybuty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    'DODAWANIE REKORDU ATRYBUTY
    <WebMethod(Description:="(id:47) Parametry: _Knt_KntID As String (par.wymagany), _DAt_DeAId As String (par.wymagany), _DAt_WartoscTxt As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_dodaj_atrybut_kontrahenta(_Knt_KntID As String, _DAt_DeAId As String, _DAt_WartoscTxt As String, _KEY As String) 'jej kod
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(47, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' Both ids are sent as text and converted with CInt here, with no surrounding Try. Text
        ' that is not numeric throws InvalidCastException, which leaves the method. Fractional
        ' text is rounded, so "12.5" becomes 12, using banker's rounding. The result of
        ' Dodaj_atrybutKNT is written unchanged.
        Context.Response.Write(GenerujDokumenty.Dodaj_atrybutKNT(CInt(_Knt_KntID), CInt(_DAt_DeAId), _DAt_WartoscTxt, "JK_JSON_dodaj_atrybut_kontrahenta", Me, _KEY))
    End Sub

    '------------------------------------------------------------------------------------------
    'ATRYBUTY DOKUMENTOW DOSTAWCY  (nagłówek dokumentu)
    '------------------------------------------------------------------------------------------

    'POBRANIE LISTY 
    <WebMethod(Description:="(id:48) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_atrybutow_dokumentu(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) 'jej kod
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(48, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' The JSON variant writes the list of cdn.DokAtrybuty straight to the response.
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_atrybutow_dokumentu", _KEY, Me, False, "cdn.DokAtrybuty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    'POBRANIE LISTY 
    <WebMethod(Description:="(id:49) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_atrybutow_dokumentu(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        ' Unlike the Sub variants, this Function returns its text. The web service framework
        ' serializes the return value, so the client receives it wrapped in the service's response
        ' format rather than as raw text.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If
        If Sprawdz_upr_do_metody(49, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If
        ' This reads the same table as id 48 but is checked against id 49, so the two variants can
        ' be granted separately.
        Return Pobierz_Liste("JK_pobierz_liste_atrybutow_dokumentu", _KEY, Me, False, "cdn.DokAtrybuty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function


    'DODAWANIE ATRYBUTU 
    <WebMethod(Description:="(id:50) Parametry: _TrN_TrNID As String (par.wymagany), _DAt_DeAId As String (par.wymagany), _DAt_WartoscTxt As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_atrybut_dokumentu(_TrN_TrNID As String, _DAt_DeAId As String, _DAt_WartoscTxt As String, _KEY As String) As String 'jej kod
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If
        If Sprawdz_upr_do_metody(50, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If
        ' The document and attribute ids are converted with CInt before the call. Non-numeric text
        ' throws before Dodaj_atrybutHA runs.
        Return GenerujDokumenty.Dodaj_atrybutHA(CInt(_TrN_TrNID), CInt(_DAt_DeAId), _DAt_WartoscTxt, "JK_dodaj_atrybut_dokumentu", Me, _KEY)
    End Function


    'DODAWANIE ATRYBUTU 
    <WebMethod(Description:="(id:50) Parametry: _TrN_TrNID As String (par.wymagany), _Tre_TreID as String (par.wymagany), _TrA_DeAId As String (par.wymagany), _TrA_Wartosc As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_atrybut_pozycji_HA(_TrN_TrNID As Integer, _Tre_TreID As Integer, _TrA_DeAId As Integer, _TrA_Wartosc As String, _KEY As String) As String 'jej kod
        ' This method shares permission id 50 with JK_dodaj_atrybut_dokumentu, so one grant allows
        ' adding both header and line attributes.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If
        If Sprawdz_upr_do_metody(50, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If
        ' The parameters are declared as Integer, so the web service binder converts them before
        ' this body runs. Unlike the String-typed methods, nothing is converted here.
        Return GenerujDokumenty.Dodaj_atrybut_pozycji_HA(_TrN_TrNID, _Tre_TreID, _TrA_DeAId, _TrA_Wartosc, "JK_Dodaj_atrybut_pozycji_HA", Me, _KEY)
    End Function

    'EDYCJA ATRYBUTU 
    <WebMethod(Description:="(id:51) Parametry: _TrN_TrNID As String (par.wymagany), _DAt_DeAId As String (par.wymagany), _DAt_WartoscTxt As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_zmien_atrybut_dokumentu(_TrN_TrNID As String, _DAt_DeAId As String, _DAt_WartoscTxt As String, _KEY As String) As String 'jej kod
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If
        If Sprawdz_upr_do_metody(51, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If
        ' The change goes through Zmien_atrybutHA, keyed by document id and attribute definition
        ' id. The new text value is passed as received.
        Return GenerujDokumenty.Zmien_atrybutHA(CInt(_TrN_TrNID), CInt(_DAt_DeAId), _DAt_WartoscTxt, "JK_zmien_atrybut_dokumentu", Me, _KEY)
    End Function

    'USUWANIE ATRYBUTU
    <WebMethod(Description:="(id:52) Parametry: _TrN_TrNID As String (par.wymagany), _DAt_DeAId As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_atrybut_dokumentu(_TrN_TrNID As String, _DAt_DeAId As String, _KEY As String) As String 'jej kod
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If
        If Sprawdz_upr_do_metody(52, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If
        ' Deletion needs only the document id and the attribute definition id, both converted with
        ' CInt, and returns Usun_atrybutHA's text unchanged.
        Return GenerujDokumenty.Usun_atrybutHA(CInt(_TrN_TrNID), CInt(_DAt_DeAId), "JK_usun_atrybut_dokumentu", Me, _KEY)
    End Function

End Class
