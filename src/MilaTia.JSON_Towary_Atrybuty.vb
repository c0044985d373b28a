Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports ADODB
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.Compression
Imports System.Security.Cryptography

Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

#Region "Produkcja"
#Region "Rodzaje elementów i atrybutów"
#Region "SOLLAZO - Optima PRO"

    ''' <summary>
    ''' This is a Function, unlike the JSON Subs, so its string goes back through the web service
    ''' framework's response instead of being written into Context.Response. Every outcome, errors
    ''' included, is returned rather than written.
    ''' </summary>
    <WebMethod(Description:="(id:53) Parametry: _TrN_TrNID As String (par.wymagany),_TrE_TrEID As String (par.wymagany), _DAt_DeAId As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_atrybut_pozycji_dokumentu(ByVal _TrN_TrNID As String, ByVal _TrE_TrEID As String, ByVal _DAt_DeAId As String, ByVal _KEY As String) As String
        ' My.MySettings.Default is the same settings object that My.Settings returns in the other
        ' file, so both files read the same Tylko_Pobieranie_XML value.
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            If Sprawdz_upr_do_metody(53, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            ' Each id text is converted with CInt before the call, without a prior check. Text
            ' like "abc" throws InvalidCastException out of this method, and "4.5" rounds to 4.
            ' The method name and key are passed to Usun_atrybut_pozycji_HA, which does the work.
            Return GenerujDokumenty.Usun_atrybut_pozycji_HA(CInt(_TrN_TrNID), CInt(_TrE_TrEID), CInt(_DAt_DeAId), "JK_usun_atrybut_pozycji_dokumentu", Me, _KEY)
        End If
    End Function

#End Region
#End Region
#End Region

    'ID METOD 50 - 99
#Region "Pobieranie danych"


#Region "Towary atrybuty, wartosci atrybutow, slowniki atrybutow, magazyny, jêzyki"
    ''' <summary>
    ''' Builds the stock XML through Pobierz_XML_Stany and writes it into the response body, taking
    ''' a range given by _Od and _Ile.
    ''' </summary>
    <WebMethod(Description:="(id:54) Parametry: _Baza As String (par.wymagany), _XML_Wersja As String (par.wymagany), _Aktualizuj_FOTO as string (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY_CONST As String (par.wymagany).")>
    Public Sub JK_JSON_pobierz_XML_Stany(ByVal _Baza As String, ByVal _XML_Wersja As String, ByVal _Aktualizuj_FOTO As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY_CONST As String)
        ' The permission id is kept in a constant and the key parameter is named _KEY_CONST here.
        ' This method does not check Tylko_Pobieranie_XML, so it still runs when that setting is
        ' "TAK".
        Const id As Integer = 54
        If Sprawdz_upr_do_metody(id, _KEY_CONST) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
        ' With And both IsNumeric calls always run. Decimal text is rounded by CInt, for example
        ' "10.5" gives 10.
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' The photo flag is True only when _Aktualizuj_FOTO, trimmed and upper-cased, equals
            ' "TAK"; "tak " also counts. IIf returns an Object that is then passed on as the flag.
            Context.Response.Write(Pobierz_XML_Stany(_Baza, "JK_JSON_pobierz_XML_Stany", Me, _XML_Wersja, IIf(_Aktualizuj_FOTO.Trim.ToUpper = "TAK", True, False), _KEY_CONST, CInt(_Od), CInt(_Ile)))
        Else
            ' Blank values are shown as "empty" in the error message so the caller can tell a
            ' missing value from a wrong one.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

    ''' <summary>
    ''' Paged listing of cdn.Zamienniki. It checks permission id 55, which
    ''' JK_JSON_pobierz_liste_towarow_pagination also uses.
    ''' </summary>
    <WebMethod(Description:="(id:55) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_zamiennikow_towarow_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String)
        ' The single-line If runs both statements after Then only when the condition holds, so
        ' Exit Sub is skipped when the setting is not "TAK".
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(55, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' Each of the three text filters is trimmed before being passed to Pobierz_Liste,
            ' which builds and runs the query and returns the JSON text written here.
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_zamiennikow_towarow_pagination", _KEY, Me, False, "cdn.Zamienniki", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

    ''' <summary>
    ''' Non-paged listing of cdn.Zamienniki, under permission id 56, which
    ''' JK_JSON_pobierz_liste_towarow also uses.
    ''' </summary>
    <WebMethod(Description:="(id:56) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_zamiennikow__towarow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(56, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        ' Passes 0 and 0 where the paged variant passes the parsed _Od and _Ile.
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_zamiennikow__towarow", _KEY, Me, False, "cdn.Zamienniki", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub
    ''' <summary>
    ''' Paged listing of cdn.towary. It follows the same checks and argument order as the paged
    ''' cdn.Zamienniki method and differs only in the table and logged name.
    ''' </summary>
    <WebMethod(Description:="(id:55) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_towarow_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(55, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' The same overflow rule applies as in the other paged methods: numeric text beyond
            ' the Integer range throws in CInt before Pobierz_Liste is reached.
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_towarow_pagination", _KEY, Me, False, "cdn.towary", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

    ''' <summary>
    ''' Non-paged listing of cdn.towary under permission id 56.
    ''' </summary>
    <WebMethod(Description:="(id:56) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_towarow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(56, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_towarow", _KEY, Me, False, "cdn.towary", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    ''' <summary>
    ''' Lists cdn.TwrESklep with the caller's columns, condition and sort, under permission id 57.
    ''' </summary>
    <WebMethod(Description:="(id:57) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_towarow_eSklep(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(57, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_towarow_eSklep", _KEY, Me, False, "cdn.TwrESklep", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    ''' <summary>
    ''' Lists CDN.TwrJezykObcy under permission id 58. The three filter texts are only trimmed.
    ''' </summary>
    <WebMethod(Description:="(id:58) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_jezyki_towarow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(58, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_jezyki_towarow", _KEY, Me, False, "CDN.TwrJezykObcy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    ''' <summary>
    ''' Lists cdn.TwrAtrybuty under permission id 59. The two methods that add a product attribute
    ''' check the same id.
    ''' </summary>
    <WebMethod(Description:="(id:59) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_atrybutow_towarow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(59, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_atrybutow_towarow", _KEY, Me, False, "cdn.TwrAtrybuty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    ''' <summary>
    ''' Function variant of adding a product attribute. The result string is returned through the
    ''' framework rather than written into the response.
    ''' </summary>
    <WebMethod(Description:="(id:59) Parametry: _Twr_TwrID As String (par.wymagany), _DAt_DeAId As String (par.wymagany), _DAt_WartoscTxt As String (par.wymagany), _PrzenosicNaDostawy As String (par.wymagany), _PrzenosicNaDokumenty As String (par.wymagany), _Obowiazkowy As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_atrybutTWR(ByVal _Twr_TwrID As String, ByVal _DAt_DeAId As String, ByVal _DAt_WartoscTxt As String, ByVal _PrzenosicNaDostawy As String, ByVal _PrzenosicNaDokumenty As String, ByVal _Obowiazkowy As String, ByVal _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        Else
            If Sprawdz_upr_do_metody(59, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            ' The two id texts go straight to CInt without a prior check, so non-numeric text
            ' throws InvalidCastException here. The three flag texts are passed to
            ' Dodaj_atrybutTWR unchanged.
            Return GenerujDokumenty.Dodaj_atrybutTWR(CInt(_Twr_TwrID), CInt(_DAt_DeAId), _DAt_WartoscTxt, _PrzenosicNaDostawy, _PrzenosicNaDokumenty, _Obowiazkowy, "JK_dodaj_atrybutTWR", Me, _KEY)
        End If
    End Function

    ''' <summary>
    ''' Sub variant of JK_dodaj_atrybutTWR. It validates both ids with _Czy_Integer before
    ''' converting them and writes the outcome into the response body.
    ''' </summary>
    <WebMethod(Description:="(id:59) Parametry: _Twr_TwrID As String (par.wymagany), _DAt_DeAId As String (par.wymagany), _DAt_WartoscTxt As String (par.wymagany), _PrzenosicNaDostawy As String (par.wymagany), _PrzenosicNaDokumenty As String (par.wymagany), _Obowiazkowy As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_dodaj_atrybutTWR(ByVal _Twr_TwrID As String, ByVal _DAt_DeAId As String, ByVal _DAt_WartoscTxt As String, ByVal _PrzenosicNaDostawy As String, ByVal _PrzenosicNaDokumenty As String, ByVal _Obowiazkowy As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(59, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        ' The ids are checked in order and the first failure is written alone. If _Twr_TwrID
        ' fails, _DAt_DeAId is never checked. The result is kept in the class member _Last_Error,
        ' which the stock methods also compare against _Odp_OK.
        _Last_Error = _Czy_Integer("_Twr_TwrID", _Twr_TwrID, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("_DAt_DeAId", _DAt_DeAId, Me)
            If _Last_Error = _Odp_OK Then
                ' CInt runs only after both _Czy_Integer calls have returned _Odp_OK. The method
                ' name passed on differs from the Function variant's, which tells the two apart
                ' downstream.
                Context.Response.Write(GenerujDokumenty.Dodaj_atrybutTWR(CInt(_Twr_TwrID), CInt(_DAt_DeAId), _DAt_WartoscTxt, _PrzenosicNaDostawy, _PrzenosicNaDokumenty, _Obowiazkowy, "JK_JSON_dodaj_atrybutTWR", Me, _KEY))
            Else
                Context.Response.Write(_Last_Error)
            End If
        Else
            Context.Response.Write(_Last_Error)
        End If
    End Sub

    ''' <summary>
    ''' Returns the DAE_Lp and DAE_Wartosc columns of cdn.DefAtrElem, optionally limited to one
    ''' attribute id. The caller cannot choose the columns or the sort.
    ''' </summary>
    <WebMethod(Description:="(id:60) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_wartosci_atrybutu(ByVal _ID_Atrybutu As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(60, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        Dim idAtrybutu As Integer
        ' Integer.TryParse is stricter than the IsNumeric checks used elsewhere: "12" parses,
        ' while "1.5" and "12a" are rejected. Blank text skips parsing and counts as no filter.
        If _ID_Atrybutu.Trim <> "" AndAlso Not Integer.TryParse(_ID_Atrybutu.Trim, idAtrybutu) Then
            Context.Response.Write(Return_Blad("IsNumeric(_ID_Atrybutu:=" & _ID_Atrybutu & ")=false"))
        Else
            ' The condition is rebuilt from the parsed integer, not from the caller's text. For
            ' example, " 12 " becomes "DAE_DeAId = 12", and a blank id passes an empty condition
            ' and an empty sort.
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_wartosci_atrybutu", _KEY, Me, False, "cdn.DefAtrElem", "DAE_Lp, DAE_Wartosc", IIf(_ID_Atrybutu.Trim <> "", "DAE_DeAId = " & idAtrybutu.ToString, ""), "", 0, 0))
        End If
    End Sub

    ''' <summary>
    ''' Lists cdn.DefAtrybuty under permission id 60, which it shares with
    ''' JK_JSON_pobierz_liste_wartosci_atrybutu.
    ''' </summary>
    <WebMethod(Description:="(id:60) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_definicji_atrybutow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(60, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_definicji_atrybutow", _KEY, Me, False, "cdn.DefAtrybuty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    ''' <summary>
    ''' Lists CDN.Magazyny under permission id 61. The Mag_MagId values it returns are the ids that
    ''' JK_JSON_pobierz_stan_towaru_magazyn expects in _MAG_ID.
    ''' </summary>
    <WebMethod(Description:="(id:61) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_magazynow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(61, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Return
        End If
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_magazynow", _KEY, Me, False, "CDN.Magazyny", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

#End Region

#End Region


End Class
