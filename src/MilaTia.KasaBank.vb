Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Web.Script.Services
Imports JK_Bibliotekax_4.Module_Komunikatow_Bledow
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_Konwertuj_Tekst
Imports JK_Bibliotekax_4.Module_JK_Wymiana_danych
Imports JK_Bibliotekax_4.Module_JK_Obsluga_XLS
Imports JK_Bibliotekax_4.Module_JK_Obsluga_SQL
Imports JK_Bibliotekax_4.Module_JK_Pliki
Imports JK_Bibliotekax_4.Module_JK_Obsluga_XML
Imports MilaTia.Module1
Imports MilaTia.Module_SQL

Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

    ' --------------------------------------------------------------------------
    ' Operacje na: Zapis bankowy (dodaj z XML)
    ' --------------------------------------------------------------------------
    <WebMethod(Description:="(id:10) Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Zapis_dodaj_XML(ByVal _JSON As String, ByVal _KEY As String) As String
        ' Only a licence number exactly equal to 3 enters this branch. Any other value, lower or
        ' higher, goes to the Else and gets the licence message, without reading the settings or
        ' the key.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            ' The setting is upper-cased and trimmed before the comparison, so "tak", " Tak " and
            ' "TAK" all switch the service to download-only mode. This check runs before the key
            ' check, so while the switch is on, callers get this message whether or not their key
            ' would pass.
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            End If
            ' Permission id 10 is the same number quoted as "(id:10)" in the method description. A
            ' False answer ends the call here, before the JSON body reaches any processing code.
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            End If
            ' The JSON text is handed over unparsed, together with the operation name as a string,
            ' the service instance and the key. The string the Class method builds, success or
            ' error, is returned to the caller unchanged.
            Return GenerujDokumenty.KB_Zapis_dodaj_Class(_JSON, "KB_Zapis_dodaj", Me, _KEY)
        Else
            ' The message embeds _Licencja_Wersja, so the caller sees which licence was detected,
            ' not just that the call was refused.
            Return Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If
    End Function

    ''' <summary>
    ''' Editing passes the same gates as adding, then adds an ID check. The record ID arrives as
    ''' text and must pass _Czy_Integer before CInt is applied, so an ID such as "abc" produces the
    ''' validator's answer instead of a conversion exception.
    ''' </summary>
    <WebMethod(Description:="(id:10) Parametry: _BZp_BZpID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Zapis_edytuj_XML(ByVal _BZp_BZpID As String, ByVal _JSON As String, ByVal _KEY As String) As String
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            End If
            ' _Last_Error is a class-level field used as the single result holder. First it takes
            ' the validator's answer, then, only when that answer equals _Odp_OK, it is
            ' overwritten with the edit result.
            _Last_Error = _Czy_Integer("KB_Zapis_edytuj", _BZp_BZpID, Me)
            If _Last_Error = _Odp_OK Then
                _Last_Error = GenerujDokumenty.KB_Zapis_edytuj_Class(CInt(_BZp_BZpID), _JSON, "KB_Zapis_edytuj", Me, _KEY)
            End If
            ' The same field is returned on both paths. The caller gets either the validation
            ' answer or the Class method's JSON, never a combination of the two.
            Return _Last_Error
        Else
            Return Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If
    End Function

    ''' <summary>
    ''' Deletion follows the edit sequence (licence, download-only switch, key, ID validation), but
    ''' no JSON body is involved. Only the converted ID, the operation name, the instance and the
    ''' key go to the Class method.
    ''' </summary>
    <WebMethod(Description:="(id:10) Parametry: _BZp_BZpID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Zapis_usun_XML(ByVal _BZp_BZpID As String, ByVal _KEY As String) As String
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            End If
            _Last_Error = _Czy_Integer("KB_Zapis_usun", _BZp_BZpID, Me)
            If _Last_Error = _Odp_OK Then
                ' CInt is safe to reach here only because the branch requires _Czy_Integer to have
                ' returned _Odp_OK for the same string.
                _Last_Error = GenerujDokumenty.KB_Zapis_usun_Class(CInt(_BZp_BZpID), "KB_Zapis_usun", Me, _KEY)
            End If
            Return _Last_Error
        Else
            Return Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If
    End Function
    ' --------------------------------------------------------------------------
    ' Operacje na: Zapis bankowy (dodaj rozliczenie)
    ' --------------------------------------------------------------------------
    <WebMethod(Description:="(id:10) Parametry: _BZp_BZpID as String (par.wymagany), _BZd_DokumentTyp as String (par.wymagany), _BZd_DokumentID as String (par.wymagany), _Kwota as String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Zapis_RozliczeniaKB_dodaj_XML(ByVal _BZp_BZpID As String, ByVal _BZd_DokumentTyp As String, ByVal _BZd_DokumentID As String, ByVal _Kwota As String, ByVal _KEY As String) As String
        ' The gate order matches the other methods: licence first, then the download-only switch,
        ' then the key. The conversions below are reached only after all three pass.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            End If
            ' Unlike the edit and delete methods, the three IDs and the amount go through CInt and
            ' CDbl with no prior _Czy_Integer check. A non-numeric argument therefore surfaces as
            ' a conversion exception, not as a Return_Blad string. Dots in the amount become
            ' commas before CDbl, which parses by the current culture. Under a comma-decimal
            ' culture, " 12.50 " is trimmed, becomes "12,50" and converts to 12.5.
            Return GenerujDokumenty.KB_Zapis_RozliczeniaKB_dodaj_Class(CInt(_BZp_BZpID), CInt(_BZd_DokumentTyp), CInt(_BZd_DokumentID), CDbl(_Kwota.Trim.Replace(".", ",")), "KB_Zapis_RozliczeniaKB_dodaj", Me, _KEY)
        Else
            Return Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If
    End Function
    ' --------------------------------------------------------------------------
    ' Operacje na: Rejestr im.KB.BnkRachunki (pobierz listę)
    ' --------------------------------------------------------------------------
    <WebMethod(Description:="(id:10) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Rejestr_pobierz_liste_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String)
        ' As a Sub, this method returns nothing. Every outcome, including each refusal, is written
        ' as text straight into Context.Response. Each Exit Sub after a write stops a second
        ' message from being appended to the same response.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            ' The same key check as the Function variants. A refusal here writes the message and
            ' leaves before _Od and _Ile are examined.
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            ' Both paging values arrive as strings and must each pass IsNumeric. CInt is applied
            ' only inside this branch, so text such as "abc" never reaches the conversion.
            If IsNumeric(_Od) And IsNumeric(_Ile) Then
                ' _Kolumny, _Warunek and _Sortowanie are trimmed before the call. The first
                ' argument names the list operation, and "cdn.BnkRachunki" is the table name
                ' passed with it. The converted _Od and _Ile follow as integers.
                Context.Response.Write(Pobierz_Liste("JK_pobierz_liste_rejestrow_KB_pagination", _KEY, Me, False, "cdn.BnkRachunki", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
            Else
                ' A blank value is replaced by the word "empty" only for the message below, so the
                ' caller sees something after ":=". The variables are not used again afterwards.
                If _Od.Trim = "" Then _Od = "empty"
                If _Ile.Trim = "" Then _Ile = "empty"
                ' Both values are echoed even when only one failed. For example, _Od = "5" with
                ' _Ile = "" gives "IsNumeric(_Od:=5)=false or IsNumeric(_Ile:=empty)=false".
                Context.Response.Write(Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false"))
            End If
        Else
            ' In the Sub variants the licence refusal is also written to the response rather than
            ' returned.
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub


    '#########################################################################################################################################
    ' Operacje na: Raport (pobierz listę)
    '#########################################################################################################################################
    <WebMethod(Description:="(id:10) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Raport_pobierz_liste_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String)
        ' The report list runs the same gate and validation sequence as the account list above.
        ' Only the operation name and table string passed to Pobierz_Liste differ.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            If IsNumeric(_Od) And IsNumeric(_Ile) Then
                ' This is the only line that differs from the account list. It passes
                ' "JK_pobierz_liste_raportow_KB_pagination" with "cdn.BnkRaporty", and the same
                ' trimmed filter and sort text.
                Context.Response.Write(Pobierz_Liste("JK_pobierz_liste_raportow_KB_pagination", _KEY, Me, False, "cdn.BnkRaporty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
            Else
                ' Same substitution as in the account list. An all-space _Od also counts as blank,
                ' because the test trims before comparing.
                If _Od.Trim = "" Then _Od = "empty"
                If _Ile.Trim = "" Then _Ile = "empty"
                Context.Response.Write(Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false"))
            End If
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    '#########################################################################################################################################
    ' Operacje na: Rejestr zapisów bankowych im.KB.BnkZapisy (pobierz)
    '#########################################################################################################################################
    <WebMethod(Description:="(id:10) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Zapis_pobierz_liste_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String)
        ' The bank-entry list repeats the pagination pattern. A failure at any gate writes exactly
        ' one message and stops.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            If IsNumeric(_Od) And IsNumeric(_Ile) Then
                ' Bank entries are read under "JK_pobierz_liste_zapisow_KB_pagination" with the
                ' table string "cdn.BnkZapisy". The False flag is passed the same way as in the
                ' other lists.
                Context.Response.Write(Pobierz_Liste("JK_pobierz_liste_zapisow_KB_pagination", _KEY, Me, False, "cdn.BnkZapisy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
            Else
                If _Od.Trim = "" Then _Od = "empty"
                If _Ile.Trim = "" Then _Ile = "empty"
                ' The message is built by plain concatenation of the raw caller text, so whatever
                ' was sent for _Od or _Ile appears in it verbatim.
                Context.Response.Write(Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false"))
            End If
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    '#########################################################################################################################################
    ' Operacje na: Słownik banków (pobierz listę)
    '#########################################################################################################################################
    <WebMethod(Description:="(id:10) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Banki_pobierz_liste_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String)
        ' The bank dictionary list follows the same gates as the other list methods. With a
        ' licence number other than 3, nothing is queried.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            If IsNumeric(_Od) And IsNumeric(_Ile) Then
                ' The dictionary list passes "JK_pobierz_liste_urzedow_pagination" as the
                ' operation name together with the table string "cdn.BnkNazwy". The rest of the
                ' arguments mirror the other lists.
                Context.Response.Write(Pobierz_Liste("JK_pobierz_liste_urzedow_pagination", _KEY, Me, False, "cdn.BnkNazwy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
            Else
                If _Od.Trim = "" Then _Od = "empty"
                If _Ile.Trim = "" Then _Ile = "empty"
                Context.Response.Write(Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false"))
            End If
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    '#########################################################################################################################################
    ' Operacje na: Forma płatności (dodaj)
    '#########################################################################################################################################
    <WebMethod(Description:="(id:10) Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Forma_Platnosci_dodaj(ByVal _JSON As String, ByVal _KEY As String)
        ' Adding a payment form is the Sub counterpart of the add pattern. There is no ID to
        ' validate, so after the three gates the JSON goes straight to the Class method.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            ' The Class method's result string, success or error, is written to the response as
            ' is. No further check is made on it here.
            Context.Response.Write(GenerujDokumenty.KB_Forma_Platnosci_dodaj_Class(_JSON, "KB_Forma_Platnosci_dodaj", Me, _KEY))
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub
    ' --------------------------------------------------------------------------
    ' Operacje na: Forma płatności (edytuj)
    ' --------------------------------------------------------------------------
    <WebMethod(Description:="(id:10) Parametry: _BRa_BRaID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Forma_Platnosci_edytuj(ByVal _BRa_BRaID As String, ByVal _JSON As String, ByVal _KEY As String)
        ' Editing a payment form needs a valid _BRa_BRaID as well as the JSON. The ID is validated
        ' before anything else touches the body.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            ' The validator receives the operation name, the raw ID text and the service instance.
            ' Its answer is kept in the shared _Last_Error so that one write below covers both
            ' outcomes.
            _Last_Error = _Czy_Integer("KB_Forma_Platnosci_edytuj", _BRa_BRaID, Me)
            If _Last_Error = _Odp_OK Then
                _Last_Error = GenerujDokumenty.KB_Forma_Platnosci_edytuj_Class(CInt(_BRa_BRaID), _JSON, "KB_Forma_Platnosci_edytuj", Me, _KEY)
            End If
            ' A single write after the If means the caller gets either the validation answer or
            ' the edit result, never both.
            Context.Response.Write(_Last_Error)
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    ' --------------------------------------------------------------------------
    ' Operacje na: Forma płatności (usuń)
    ' --------------------------------------------------------------------------
    <WebMethod(Description:="(id:10) Parametry: _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Forma_Platnosci_usun(ByVal _BRa_BRaID As String, ByVal _KEY As String)
        ' Deleting a payment form sends only the validated ID. It passes the same licence, switch
        ' and key gates first.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            _Last_Error = _Czy_Integer("KB_Forma_Platnosci_usun", _BRa_BRaID, Me)
            If _Last_Error = _Odp_OK Then
                ' CInt runs only on the path where _Czy_Integer answered _Odp_OK for _BRa_BRaID.
                _Last_Error = GenerujDokumenty.KB_Forma_Platnosci_usun_Class(CInt(_BRa_BRaID), "KB_Forma_Platnosci_usun", Me, _KEY)
            End If
            ' Whichever value _Last_Error holds at this point is the entire response body for the
            ' call.
            Context.Response.Write(_Last_Error)
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub
    ' --------------------------------------------------------------------------
    ' Operacje na: Raport (dodaj)
    ' --------------------------------------------------------------------------
    <WebMethod(Description:="(id:10) Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Raport_dodaj(ByVal _JSON As String, ByVal _KEY As String)
        ' Adding a report has the same shape as adding a payment form. Only the Class method and
        ' the operation name differ.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            ' As with the other add methods, the JSON is not inspected here. Any parsing error is
            ' reported by the Class method in the string it returns.
            Context.Response.Write(GenerujDokumenty.KB_Raport_dodaj_Class(_JSON, "KB_Raport_dodaj", Me, _KEY))
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub
    ' --------------------------------------------------------------------------
    ' Operacje na: Raport (edytuj)
    ' --------------------------------------------------------------------------
    <WebMethod(Description:="(id:10) Parametry: _BRp_BRpID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Raport_edytuj(ByVal _BRp_BRpID As String, ByVal _JSON As String, ByVal _KEY As String)
        ' Editing a report validates _BRp_BRpID the same way the payment-form edit validates
        ' _BRa_BRaID.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            ' The operation name given to the validator is the same string later passed to the
            ' Class method.
            _Last_Error = _Czy_Integer("KB_Raport_edytuj", _BRp_BRpID, Me)
            If _Last_Error = _Odp_OK Then
                _Last_Error = GenerujDokumenty.KB_Raport_edytuj_Class(CInt(_BRp_BRpID), _JSON, "KB_Raport_edytuj", Me, _KEY)
            End If
            ' The result is written once, after the If, whether validation failed or the edit ran.
            Context.Response.Write(_Last_Error)
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    ' --------------------------------------------------------------------------
    ' Operacje na: Raport (usuń)
    ' --------------------------------------------------------------------------
    <WebMethod(Description:="(id:10) Parametry: _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Raport_usun(ByVal _BRp_BRpID As String, ByVal _KEY As String)
        ' Deleting a report takes the ID as _BRp_BRpID and follows the delete sequence used for
        ' payment forms.
        If _Licencja_WersjaNr = 3 Then ' min wersja PLUS
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Sprawdz_upr_do_metody(10, _KEY) = False Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            ' ID validation comes before conversion, so a non-integer ID ends with the validator's
            ' answer written below.
            _Last_Error = _Czy_Integer("KB_Raport_usun", _BRp_BRpID, Me)
            If _Last_Error = _Odp_OK Then
                _Last_Error = GenerujDokumenty.KB_Raport_usun_Class(CInt(_BRp_BRpID), "KB_Raport_usun", Me, _KEY)
            End If
            ' The single write covers both the validation answer and the delete result held in
            ' _Last_Error.
            Context.Response.Write(_Last_Error)
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " + _Licencja_Wersja + ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

End Class
