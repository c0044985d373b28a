Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports ADODB
Imports System.Text
Imports System.Data
Imports CDNBase
Imports CDNTwrb1
Imports CDNHeal
Imports CDNHlmn
Imports System.Xml
Imports OP_KASBOLib

Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

#Region "XLS"

    ''' <summary>
    ''' Unlike the Function-based methods below, whose string result the web-service framework
    ''' serializes, this Sub writes its JSON straight into Context.Response. Each branch writes its
    ''' own payload and then leaves, so any new branch must write one response before Exit Sub.
    ''' </summary>
    <WebMethod(Description:="(id:69) Parametry: _Czy_Pobierac_z_Bazy As String <Tak/Nie>(par.wymagany), _TwrIDs As String, _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_zdjec_towarow(_Czy_Pobierac_z_Bazy As String, _TwrIDs As String, _KEY As String)
        ' The XML-only switch is checked before anything else. It is compared after upper-casing
        ' and trimming, so " tak " also matches, and then every method outside XML download
        ' refuses with the same message.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        ' Permission is checked by method id 69 together with the key, before the log call on the
        ' next line, so a refused call never reaches _writeFileLOG or the session check.
        If Sprawdz_upr_do_metody(69, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
        _writeFileLOG("JK_JSON_pobierz_liste_zdjec_towarow", Me)
        If Czy_Sessja_Aktywna(_KEY, "JK_JSON_pobierz_liste_zdjec_towarow", True) = True Then

            Try
                ' Each comma-separated piece must parse as an Integer before the raw list is
                ' pasted into the SQL below. "12, 7" passes; "12,,7" fails on its empty piece, and
                ' "12;7" fails as one unparsable piece. An empty or blank list skips this loop and
                ' removes the ID filter entirely. A Nothing value throws on Trim and lands in the
                ' Catch below.
                If _TwrIDs.Trim <> "" Then
                    For Each _Id As String In _TwrIDs.Split(","c)
                        Dim _Liczba As Integer
                        If Not Integer.TryParse(_Id.Trim, _Liczba) Then
                            Context.Response.Write(Return_Blad("Niepoprawna lista _TwrIDs."))
                            Exit Sub
                        End If
                    Next
                End If

                ' The query yields one row per product code (GROUP BY Twr_Kod), and only for
                ' products that have at least one DaneBinarneLinki row with DBL_Typ = 4, because
                ' both INNER JOINs drop products without such a link.
                Dim _Polecenie As String

                _Polecenie = "SELECT CDN.Towary.Twr_Kod"
                _Polecenie = _Polecenie & " FROM CDN.Towary INNER JOIN CDN.DaneBinarneLinki ON CDN.Towary.Twr_TwrId = CDN.DaneBinarneLinki.DBL_TwrID INNER JOIN CDN.DaneBinarne ON CDN.DaneBinarneLinki.DBL_DabId = CDN.DaneBinarne.DAB_DABID"
                ' With _TwrIDs = "3,5" the clause becomes " Twr_TwrID in (3,5) and
                ' (CDN.DaneBinarneLinki.DBL_Typ = 4)". With an empty list the IIf yields "" and
                ' only the DBL_Typ test remains. The untrimmed original string is inserted, so the
                ' spaces in "3, 5" pass through unchanged.
                _Polecenie = _Polecenie & " WHERE  " & IIf(_TwrIDs.Trim <> "", " Twr_TwrID in (" & _TwrIDs & ") and ", "") & "   (CDN.DaneBinarneLinki.DBL_Typ = 4) GROUP BY CDN.Towary.Twr_Kod"

                Dim _Dt_obrazki As DataTable
                ' This helper reports failure through the shared _Last_Error rather than by
                ' throwing, so the check must come right after the call, before _Dt_obrazki is
                ' touched.
                _Dt_obrazki = Tabela_WykonajPolecenie_ExecuteReader_Local(_Polecenie, False)
                If _Last_Error <> _Odp_OK Then
                    ' The stored error text is written unchanged, without being wrapped by
                    ' Return_Blad.
                    Context.Response.Write(_Last_Error)
                    Exit Sub
                End If
                ' An empty result ends with "Brak rekordów." before any login is attempted, so a
                ' query that finds nothing never opens or closes a session in the helper.
                If _Dt_obrazki.Rows.Count > 0 Then

                    Dim res As New StringBuilder

                    ' The login result is compared to _Odp_OK. Any other value is itself written
                    ' as the response at the Else below, so the caller sees the login's own
                    ' message.
                    Dim _logowanie_do_opt As String = GenerujDokumenty.Logowanie_Do_Optimy("JK_pobierz_liste_zdjec_towarow", Me, _KEY)
                    If _logowanie_do_opt = _Odp_OK Then

                        ' Joins the per-product results into a comma-separated list, with a
                        ' separator before every item after the first. For codes A, B and C the
                        ' output is {"Zdjecia":[rA,rB,rC]}. Each rX is whatever Zapisz_zdjecia
                        ' returns, inserted verbatim, so it must already be a valid JSON value.
                        For Each Wiersz_Tabeli As DataRow In _Dt_obrazki.Rows
                            If res.Length > 0 Then
                                res.Append(",")
                            End If
                            ' The flag is True only when _Czy_Pobierac_z_Bazy trims and
                            ' upper-cases to "TAK". "Nie", "" or any other text gives False.
                            res.Append(GenerujDokumenty.Zapisz_zdjecia(Wiersz_Tabeli("Twr_Kod"), Me, _Czy_Pobierac_z_Bazy.Trim().ToUpper() = "TAK"))
                        Next
                        ' Logout comes after the loop, so one login covers all rows. The success
                        ' payload is written only after logout.
                        GenerujDokumenty.Wylogowanie_Z_Optimy(Me)
                        Context.Response.Write(Return_OK_Tekst("{""Zdjecia"":[" & res.ToString() & "]}"))
                    Else
                        Context.Response.Write(_logowanie_do_opt)
                    End If
                Else
                    Context.Response.Write(Return_Blad("Brak rekordów."))
                End If
            Catch ex As Exception
                Context.Response.Write(Return_Blad(ex.Message))
            End Try
        Else
            ' The Else branch runs when Czy_Sessja_Aktywna returns anything but True for this key.
            Context.Response.Write(Return_Blad("Sesja wygasła."))
        End If
    End Sub

#End Region

#Region "Kontrahenci"

    ''' <summary>
    ''' Same guard order as above: the XML-only switch, then permission id 70, then the work. The
    ''' whole result of Pobierz_Liste over CDN.DefCeny is written to the response. The two trailing
    ''' zeros occupy the slots where the paginated document list passes its offset and count.
    ''' </summary>
    <WebMethod(Description:="(id:70) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_cen(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(70, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_cen", _KEY, Me, False, "CDN.DefCeny", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    ''' <summary>
    ''' Identical to the price-definition list except for permission id 71 and the source table
    ''' CDN.TwrCeny.
    ''' </summary>
    <WebMethod(Description:="(id:71) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_cen_towarow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")) : Exit Sub
        If Sprawdz_upr_do_metody(71, _KEY) = False Then Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_cen_towarow", _KEY, Me, False, "CDN.TwrCeny", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    ''' <summary>
    ''' The Function-style methods return their error text instead of writing it. The JSON is handed
    ''' to GenerujDokumenty.Dodaj_kontrahenta unparsed, along with the method name and the key.
    ''' </summary>
    <WebMethod(Description:="(id:72) Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_kontrahenta(_JSON As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(72, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Dodaj_kontrahenta(_JSON, "JK_dodaj_kontrahenta", Me, _KEY)
    End Function

    ''' <summary>
    ''' CInt converts _KntID before the helper runs. There is no Try here, so non-numeric text
    ''' throws out of the web method instead of producing a Return_Blad payload.
    ''' </summary>
    <WebMethod(Description:="(id:73) Parametry: _KntID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_osoby_kontrahenta(_KntID As String, _JSON As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(73, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Dodaj_osoby_kontrahenta(CInt(_KntID), _JSON, "JK_dodaj_osoby_kontrahenta", Me, _KEY)
    End Function

    ''' <summary>
    ''' Parameters are bound by name, so their order here only matters to positional callers. _KntID
    ''' is passed on as text without CInt, unlike the person-adding method above.
    ''' </summary>
    <WebMethod(Description:="(id:74) Parametry: _JSON As String (par.wymagany), _KntID As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_zmien_kontrahenta(_JSON As String, _KEY As String, _KntID As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(74, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Zmien_kontrahenta(_JSON, "JK_zmien_kontrahenta", Me, _KEY, _KntID)
    End Function

    ''' <summary>
    ''' Both IDs go through CInt before the call, while the attribute value _DAt_WartoscTxt is
    ''' passed on as text. The request must use the declared parameter names _Knt_KntID, _DAt_DeAId
    ''' and _DAt_WartoscTxt.
    ''' </summary>
    <WebMethod(Description:="(id:75) Parametry: _KntID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Knt_Kod As String (20) Unikalny kod kontrahenta , Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_atrybut_kontrahenta(_Knt_KntID As String, _DAt_DeAId As String, _DAt_WartoscTxt As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(75, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Dodaj_atrybutKNT(CInt(_Knt_KntID), CInt(_DAt_DeAId), _DAt_WartoscTxt, "JK_dodaj_atrybut_kontrahenta", Me, _KEY)
    End Function

    ''' <summary>
    ''' A generic list over cdn.KntAtrybuty with the same trimmed column, condition and sort
    ''' arguments, and no paging values.
    ''' </summary>
    <WebMethod(Description:="(id:76) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_atrybutow_kontrahentów(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(76, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return Pobierz_Liste("JK_pobierz_liste_atrybutow_kontrahentów", _KEY, Me, False, "cdn.KntAtrybuty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function

#End Region

#Region "Dokumenty HA"

    ''' <summary>
    ''' Both _Od and _Ile must pass IsNumeric before CInt converts them. For example, _Od = "20" and
    ''' _Ile = "10" reach Pobierz_Liste as 20 and 10. The operator is And, not AndAlso, so both
    ''' checks always run.
    ''' </summary>
    <WebMethod(Description:="(id:77) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_dokumentowHA_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(77, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Return Pobierz_Liste("JK_pobierz_liste_dokumentowHA_pagination", _KEY, Me, False, "cdn.tranag", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            ' The "empty" substitution only makes the message readable. With _Od = " " and _Ile =
            ' "x" the text is "IsNumeric(_Od:=empty)=false or IsNumeric(_Ile:=x)=false". Both
            ' values are shown even when only one failed.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    ''' <summary>
    ''' Reads the same cdn.tranag table as the paginated variant but passes 0 and 0 in the offset
    ''' and count slots.
    ''' </summary>
    <WebMethod(Description:="(id:78) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_dokumentowHA(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(78, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return Pobierz_Liste("JK_pobierz_liste_dokumentowHA", _KEY, Me, False, "cdn.tranag", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function

    ''' <summary>
    ''' Header and line items arrive as two separate JSON strings and are passed unparsed to
    ''' Dodaj_dokumentHA.
    ''' </summary>
    <WebMethod(Description:="(id:79) Parametry: _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_dokumentHA(_JSON_Nag As String, _JSON_Elem As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(79, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Dodaj_dokumentHA(_JSON_Nag, _JSON_Elem, "JK_dodaj_dokumentHA", Me, _KEY)
    End Function

    ''' <summary>
    ''' This method, the ones below in this group, the delivery list and both delivery-setting
    ''' methods all check permission id 79, so a key allowed id 79 can call every one of them.
    ''' _Typ_Korekty is converted by CInt but not range-checked here, so a value such as 5 reaches
    ''' the helper unchanged.
    ''' </summary>
    <WebMethod(Description:="(id:79) Parametry: _TrnID As String (par.wymagany), _Typ_Korekty As String (par.wymagany; 0 - zwrot całkowity; 1 - ilości; 2 - wartości), _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_dokumentHA_Korekta_DokumentuHA(_TrnID As String, _Typ_Korekty As String, _JSON_Nag As String, _JSON_Elem As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(79, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Dodaj_dokumentHA_Korekta_DokumentuHA(CInt(_TrnID), CInt(_Typ_Korekty), _JSON_Nag, _JSON_Elem, "JK_dodaj_dokumentHA_Korekta_DokumentuHA", Me, _KEY)
    End Function

    ''' <summary>
    ''' Only _TrnID is converted. Both JSON strings go on unparsed to
    ''' Dodaj_dokumentHA_KorektaGraniczna.
    ''' </summary>
    <WebMethod(Description:="(id:79) Parametry: _TrnID As String (par.wymagany), _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_dokumentHA_KorektaGraniczna(_TrnID As String, _JSON_Nag As String, _JSON_Elem As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(79, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Dodaj_dokumentHA_KorektaGraniczna(CInt(_TrnID), _JSON_Nag, _JSON_Elem, "JK_dodaj_dokumentHA_KorektaGraniczna", Me, _KEY)
    End Function

#End Region

#Region "Korekta Graniczna"

    ''' <summary>
    ''' A generic list over cdn.KwotyCelne, guarded by permission id 90.
    ''' </summary>
    <WebMethod(Description:="(id:90) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_nazw_KorektaGraniczna(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(90, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return Pobierz_Liste("JK_pobierz_liste_nazw_KorektaGraniczna", _KEY, Me, False, "cdn.KwotyCelne", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function

#End Region

#Region "Pobieranie atrybutów dostaw towaru"

    ''' <summary>
    ''' Both IDs go through CInt, with no Try around them. The last argument here is False, while
    ''' the two delivery-setting methods below pass True.
    ''' </summary>
    <WebMethod(Description:="(id:79) Parametry: _TwrID As String (par.wymagany), _MagID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_dostaw_towaru(_TwrID As String, _MagID As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(79, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Pobierz_liste_dostaw_towaru(CInt(_TwrID), CInt(_MagID), "JK_pobierz_liste_dostaw_towaru", Me, _KEY, False)
    End Function

#End Region

#Region "Ustaw dostawy dla pozycji dokumentu HA"

    ''' <summary>
    ''' The request binds by the declared name _TrnID, which reaches
    ''' Ustaw_dostawy_pozycji_dokumentuHA as text without conversion, together with the unparsed
    ''' delivery JSON.
    ''' </summary>
    <WebMethod(Description:="(id:79) Parametry: _TwrID As String (par.wymagany), _JSON_Dostawy As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_ustaw_dostawy_pozycji_dokumentuHA(_TrnID As String, _JSON_Dostawy As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(79, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Ustaw_dostawy_pozycji_dokumentuHA(_TrnID, _JSON_Dostawy, "JK_ustaw_dostawy_pozycji_dokumentuHA", Me, _KEY, True)
    End Function

    ''' <summary>
    ''' Same shape as the method above, including the True flag, but the work goes to
    ''' Dodaj_dostawy_pozycji_dokumentuHA.
    ''' </summary>
    <WebMethod(Description:="(id:79) Parametry: _TwrID As String (par.wymagany), _JSON_Dostawy As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_dostawy_pozycji_dokumentuHA(_TrnID As String, _JSON_Dostawy As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(79, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Dodaj_dostawy_pozycji_dokumentuHA(_TrnID, _JSON_Dostawy, "JK_dodaj_dostawy_pozycji_dokumentuHA", Me, _KEY, True)
    End Function

#End Region

#Region "Import dokumentów HA"

    ''' <summary>
    ''' The body text is handed to Dodaj_dokumentHA_Assecobs as a single string, without being
    ''' parsed here. Permission is checked against id 80.
    ''' </summary>
    <WebMethod(Description:="(id:80) Parametry: _Soap_1_1_Body As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_dokumentHA_Assecobs(_Soap_1_1_Body As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Sprawdz_upr_do_metody(80, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Return GenerujDokumenty.Dodaj_dokumentHA_Assecobs(_Soap_1_1_Body, "JK_dodaj_dokumentHA_Assecobs", Me, _KEY)
    End Function

#End Region


End Class
