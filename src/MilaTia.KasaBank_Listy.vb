Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports ADODB
Imports System
Imports System.Data.OleDb
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_BazaDanych
Imports JK_Bibliotekax_4.Module_JK_Log
Imports JK_Bibliotekax_4.Module_JK_Konwersje

Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

#Region "KB"

    ''' <summary>
    ''' Serves web-service entry points that either change KB records or read lists and XML stock
    ''' data, each acting as a guard-and-delegate wrapper over helpers such as the KB_*_Class
    ''' functions, Pobierz_Liste and Pobierz_XML_Stany. The KB writers run their checks in a fixed
    ''' order: licence version 3, then the Tylko_Pobieranie_XML switch, then Sprawdz_upr_do_metody
    ''' with the caller's key, then an integer check on any record ID. Only after that do they call
    ''' the helper, and they write its reply to Context.Response themselves. The list functions skip
    ''' the licence check and return the helper's string as their result. JK_pobierz_XML_Stany is
    ''' the only method here that ignores the XML-only switch, so it still answers when everything
    ''' else is switched off.
    ''' </summary>
    <WebMethod(Description:="(id:10) Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Rejestr_dodaj(ByVal _JSON As String, ByVal _KEY As String)
        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
            Context.Response.Write(KB_Rejestr_dodaj_Class(_JSON, System.Reflection.MethodBase.GetCurrentMethod().Name, Me, _KEY))
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    ''' <summary>
    ''' Edits the KB register entry whose ID arrives as text. The ID must pass _Czy_Integer before
    ''' CInt is applied, so a bad ID produces that check's message rather than a conversion
    ''' exception.
    ''' </summary>
    <WebMethod(Description:="(id:10) Parametry: _BRa_BRaID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Rejestr_edytuj(ByVal _BRa_BRaID As String, ByVal _JSON As String, ByVal _KEY As String)
        ' Only a licence number of exactly 3 passes. Any other value goes to the Else branch,
        ' which puts the held licence label into the refusal.
        If _Licencja_WersjaNr = 3 Then
            ' The colon joins Response.Write and Exit Sub inside one single-line If, so both run
            ' only when the setting reads TAK after trimming and upper-casing. For example, " tak
            ' " also matches. Otherwise execution continues to the access check.
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
            ' Every KB method in this region asks Sprawdz_upr_do_metody about group 10, so a given
            ' key gets the same answer for all of them. A false result writes the refusal and ends
            ' the Sub before the ID is looked at.
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
            ' Reflection supplies this method's own name, "KB_Rejestr_edytuj", as the label for
            ' _Czy_Integer along with the raw ID text. The result lands in _Last_Error and is
            ' compared with _Odp_OK on the next line.
            _Last_Error = _Czy_Integer(System.Reflection.MethodBase.GetCurrentMethod().Name, _BRa_BRaID, Me)
            ' CInt runs only when the check matched _Odp_OK. The edit helper's reply then
            ' overwrites the check result in _Last_Error, so one variable carries whichever answer
            ' is final.
            If _Last_Error = _Odp_OK Then _Last_Error = KB_Rejestr_edytuj_Class(CInt(_BRa_BRaID), _JSON, System.Reflection.MethodBase.GetCurrentMethod().Name, Me, _KEY)
            ' The Sub has no return value, so this write is its only output: either _Czy_Integer's
            ' message or the helper's JSON.
            Context.Response.Write(_Last_Error)
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    ''' <summary>
    ''' Deletes a KB register entry by ID. It uses the same gate order and ID validation as the edit
    ''' method, but takes no JSON body.
    ''' </summary>
    <WebMethod(Description:="(id:10) Parametry: _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Rejestr_usun(ByVal _BRa_BRaID As String, ByVal _KEY As String)
        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
            _Last_Error = _Czy_Integer(System.Reflection.MethodBase.GetCurrentMethod().Name, _BRa_BRaID, Me)
            ' The delete helper receives the converted ID, the reflected name "KB_Rejestr_usun"
            ' and the key. A value that failed the ID check never reaches CInt or the helper.
            If _Last_Error = _Odp_OK Then _Last_Error = KB_Rejestr_usun_Class(CInt(_BRa_BRaID), System.Reflection.MethodBase.GetCurrentMethod().Name, Me, _KEY)
            Context.Response.Write(_Last_Error)
        Else
            ' The message is built by concatenating _Licencja_Wersja, so the caller sees which
            ' licence they hold.
            Context.Response.Write(Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    ''' <summary>
    ''' Adds a KB entry from the JSON body. There is no ID to validate, so once the three gates
    ''' pass, the helper's reply is written straight out.
    ''' </summary>
    <WebMethod(Description:="(id:10) Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Zapis_dodaj(ByVal _JSON As String, ByVal _KEY As String)
        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
            ' GetCurrentMethod().Name evaluates to "KB_Zapis_dodaj" at run time, so the label
            ' handed to the helper follows the method if it is renamed.
            Context.Response.Write(KB_Zapis_dodaj_Class(_JSON, System.Reflection.MethodBase.GetCurrentMethod().Name, Me, _KEY))
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    ''' <summary>
    ''' Edits a KB entry identified by its BZp ID. Gate order and ID handling match
    ''' KB_Rejestr_edytuj; only the helper called differs.
    ''' </summary>
    <WebMethod(Description:="(id:10) Parametry: _BZp_BZpID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Zapis_edytuj(ByVal _BZp_BZpID As String, ByVal _JSON As String, ByVal _KEY As String)
        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
            _Last_Error = _Czy_Integer(System.Reflection.MethodBase.GetCurrentMethod().Name, _BZp_BZpID, Me)
            ' The JSON body is passed on untouched; only the ID is converted here, and only after
            ' _Czy_Integer returned _Odp_OK.
            If _Last_Error = _Odp_OK Then _Last_Error = KB_Zapis_edytuj_Class(CInt(_BZp_BZpID), _JSON, System.Reflection.MethodBase.GetCurrentMethod().Name, Me, _KEY)
            Context.Response.Write(_Last_Error)
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    ''' <summary>
    ''' Deletes a KB entry by its BZp ID. The text ID is validated with _Czy_Integer and converted
    ''' with CInt only on success.
    ''' </summary>
    <WebMethod(Description:="(id:10) Parametry: _BZp_BZpID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Zapis_usun(ByVal _BZp_BZpID As String, ByVal _KEY As String)
        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
            _Last_Error = _Czy_Integer(System.Reflection.MethodBase.GetCurrentMethod().Name, _BZp_BZpID, Me)
            ' The helper's reply replaces the validation result in _Last_Error, which the next
            ' line writes out whichever path was taken.
            If _Last_Error = _Odp_OK Then _Last_Error = KB_Zapis_usun_Class(CInt(_BZp_BZpID), System.Reflection.MethodBase.GetCurrentMethod().Name, Me, _KEY)
            Context.Response.Write(_Last_Error)
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If
    End Sub

    ''' <summary>
    ''' Adds a settlement link between a KB entry and a document of a given type for a given amount.
    ''' All four values arrive as text and are converted in the call below.
    ''' </summary>
    <WebMethod(Description:="(id:10) Parametry: _BZp_BZpID as String (par.wymagany), _BZd_DokumentTyp as String (par.wymagany), _BZd_DokumentID as String (par.wymagany), _Kwota as String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub KB_Zapis_RozliczeniaKB_dodaj(ByVal _BZp_BZpID As String, ByVal _BZd_DokumentTyp As String, ByVal _BZd_DokumentID As String, ByVal _Kwota As String, ByVal _KEY As String)
        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
            ' The amount is trimmed and every "." becomes ",", so "12.50" turns into "12,50",
            ' which CDbl reads as 12.5 under a culture whose decimal separator is a comma. The
            ' entry ID and the two document fields go straight through CInt with no _Czy_Integer
            ' step.
            Context.Response.Write(KB_Zapis_RozliczeniaKB_dodaj_Class(CInt(_BZp_BZpID), CInt(_BZd_DokumentTyp), CInt(_BZd_DokumentID), CDbl(_Kwota.Trim.Replace(".", ",")), System.Reflection.MethodBase.GetCurrentMethod().Name, Me, _KEY))
        Else
            Context.Response.Write(Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!"))
        End If

    End Sub

#End Region

#Region "Marki"

    ''' <summary>
    ''' Returns one page of rows from cdn.Marki. The trimmed column list, filter and sort text pass
    ''' to Pobierz_Liste unchanged, together with the converted offset and count.
    ''' </summary>
    <WebMethod(Description:="(id:13) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_marek_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        ' Functions return the refusal rather than writing it, so the web-service layer sends it
        ' as this method's return value.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return (Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
        ' Paged lists ask for access group 13 and full lists for 14, so a key can be granted one
        ' form and refused the other.
        If Sprawdz_upr_do_metody(13, _KEY) = False Then Return (Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        ' And evaluates both IsNumeric calls, and both must be true. IsNumeric also accepts
        ' fractional text, which CInt then rounds to the nearest whole number, with halves going
        ' to the even neighbour.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Return (Pobierz_Liste("JK_pobierz_liste_producentow_pagination", _KEY, Me, False, "cdn.Marki", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
        Else
            ' Blank or whitespace-only values are shown as "empty" so the message stays readable.
            ' For example, _Od="" and _Ile="20" give "IsNumeric(_Od:=empty)=false or
            ' IsNumeric(_Ile:=20)=false".
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return (Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If

    End Function

    ''' <summary>
    ''' Full-list form for cdn.Marki. It has no paging arguments, so there is no numeric check; the
    ''' column, filter and sort text are simply trimmed and forwarded.
    ''' </summary>
    <WebMethod(Description:="(id:14) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_marek(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return (Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
        If Sprawdz_upr_do_metody(14, _KEY) = False Then Return (Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        ' Fixed zeros stand where the paged variants pass their offset and count.
        Return (Pobierz_Liste("JK_pobierz_liste_marek", _KEY, Me, False, "cdn.Marki", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Function

#End Region

#Region "Producenci"

    ''' <summary>
    ''' Paged list over cdn.Producenci. Its checks and conversions are the same as in the brand
    ''' pagination method.
    ''' </summary>
    <WebMethod(Description:="(id:13) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_producentow_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return (Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
        If Sprawdz_upr_do_metody(13, _KEY) = False Then Return (Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Apart from the table name, every argument here matches the cdn.Marki paged call,
            ' including the label string.
            Return (Pobierz_Liste("JK_pobierz_liste_producentow_pagination", _KEY, Me, False, "cdn.Producenci", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
        Else
            ' _Od and _Ile are ByVal, so swapping in "empty" changes only the local copies used to
            ' build this message.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return (Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If

    End Function

    ''' <summary>
    ''' Full list of producers: only the XML-only switch and access group 14 are checked before
    ''' delegating.
    ''' </summary>
    <WebMethod(Description:="(id:14) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_producentow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return (Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
        If Sprawdz_upr_do_metody(14, _KEY) = False Then Return (Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        ' The zeros in the last two positions take the place of the paging pair used by the
        ' _pagination variant.
        Return (Pobierz_Liste("JK_pobierz_liste_producentow", _KEY, Me, False, "cdn.Producenci", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Function

#End Region

#Region "Kontrahenci"

    ''' <summary>
    ''' Paged list over cdn.kontrahenci. The filter text in _Warunek is forwarded as-is, so its
    ''' accepted syntax is whatever Pobierz_Liste accepts.
    ''' </summary>
    <WebMethod(Description:="(id:13) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_kontrahentow_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return (Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
        If Sprawdz_upr_do_metody(13, _KEY) = False Then Return (Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Each of the three text arguments is trimmed before the call, so leading or trailing
            ' spaces never reach Pobierz_Liste.
            Return (Pobierz_Liste("JK_pobierz_liste_kontrahentow_pagination", _KEY, Me, False, "cdn.kontrahenci", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return (Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))

        End If

    End Function

    ''' <summary>
    ''' Full list of contractors, gated by the XML-only switch and access group 14, with no
    ''' licence-version check.
    ''' </summary>
    <WebMethod(Description:="(id:14) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_kontrahentow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return (Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
        If Sprawdz_upr_do_metody(14, _KEY) = False Then Return (Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        ' The table name is given in lower case here, as in the paged variant above.
        Return (Pobierz_Liste("JK_pobierz_liste_kontrahentow", _KEY, Me, False, "cdn.kontrahenci", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Function

#End Region

#Region "Pobieranie XML stanów"

    'Dla każdego wyniku z tabel zawierających dane są generowane pliki XML danych dla bazy _Baza (wszystkie wyniki zapisywane są do jednej wspólnej bazy, czyli zbioru plików XML)
    <WebMethod(Description:="(id:15) Parametry: _Baza As String (par.wymagany), _XML_Wersja As String (par.wymagany), _Aktualizuj_FOTO as string (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY_CONST As String (par.wymagany).")>
    Public Function JK_pobierz_XML_Stany(ByVal _Baza As String, ByVal _XML_Wersja As String, ByVal _Aktualizuj_FOTO As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY_CONST As String) As String
        ' The key parameter here is _KEY_CONST, checked against access group 15. A refusal returns
        ' immediately, before any paging text is examined.
        If Sprawdz_upr_do_metody(15, _KEY_CONST) = False Then Return (Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        ' Both paging values must be numeric text. _Baza and _XML_Wersja are forwarded without
        ' trimming or checks.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' IIf maps "tak" in any letter case, with surrounding spaces, to True, and anything
            ' else, including "", to False. IIf evaluates both arguments, which matters nothing
            ' here because they are constants.
            Return (Pobierz_XML_Stany(_Baza, "JK_pobierz_XML_Stany", Me, _XML_Wersja, IIf(_Aktualizuj_FOTO.Trim.ToUpper = "TAK", True, False), _KEY_CONST, CInt(_Od), CInt(_Ile)))
        Else
            ' Whitespace-only paging text is reported as "empty", just as in the list methods.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return (Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If

    End Function

#End Region

#Region "Zamienniki towarów"

    ''' <summary>
    ''' Paged list over cdn.Zamienniki. It uses its own access group 16 rather than 13, so
    ''' substitutes can be allowed or refused independently of the other paged lists.
    ''' </summary>
    <WebMethod(Description:="(id:16) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_zamiennikow_towarow_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return (Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
        If Sprawdz_upr_do_metody(16, _KEY) = False Then Return (Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' The label, table and paging arguments follow the same pattern as the other paged
            ' calls in this file.
            Return (Pobierz_Liste("JK_pobierz_liste_zamiennikow_towarow_pagination", _KEY, Me, False, "cdn.Zamienniki", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return (Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If

    End Function

    ''' <summary>
    ''' Full list of substitutes, gated by access group 17 instead of 14, with no numeric checks
    ''' because no paging values are taken.
    ''' </summary>
    <WebMethod(Description:="(id:17) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_zamiennikow_towarow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return (Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
        If Sprawdz_upr_do_metody(17, _KEY) = False Then Return (Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        ' Passing 0 and 0 marks this as the unpaged call, matching the other full-list methods.
        Return (Pobierz_Liste("JK_pobierz_liste_zamiennikow_towarow", _KEY, Me, False, "cdn.Zamienniki", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Function


#End Region

End Class
