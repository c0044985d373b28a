Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System
Imports System.Web
Imports ADODB
Imports System.Data.SqlClient
Imports System.Net.Json
Imports System.Math
Imports System.Xml.Serialization
Imports System.Web.Services.Description
Imports System.Net.Mail

Partial Public Class MilaTia
    Inherits System.Web.Services.WebService



#Region "Dokumenty ADVANCED HA"


#Region "Korekta dokumentu HA"
    ''' <summary>
    ''' Creates a correction of the HA document _TrnID. Both _TrnID and _Typ_Korekty go through CInt
    ''' and, with the two JSON parts, to GenerujDokumenty.Dodaj_dokumentHA_Korekta_DokumentuHA. Its
    ''' text is written to the response.
    ''' </summary>
    <WebMethod(Description:="(id:100) Parametry: _TrnID As String (par.wymagany), _Typ_Korekty As String (par.wymagany; 0 - zwrot całkowity; 1 - ilości; 2 - wartości), _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_dodaj_dokumentHA_Korekta_DokumentuHA(_TrnID As String, _Typ_Korekty As String, _JSON_Nag As String, _JSON_Elem As String, _KEY As String)
        ' In this Sub the gate messages are written as bare text. Several Subs below wrap the same
        ' messages with Return_Blad, so a client of this file can receive either form.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            ' Exit Sub is needed after each write. Without it, the permission check and the
            ' document call would still run and append their output to the same response.
            Exit Sub
        End If
        ' The permission check uses id 79, the same id the delivery methods below check.
        If Not Sprawdz_upr_do_metody(79, _KEY) Then
            Context.Response.Write("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            Exit Sub
        End If
        Context.Response.Write(GenerujDokumenty.Dodaj_dokumentHA_Korekta_DokumentuHA(CInt(_TrnID), CInt(_Typ_Korekty), _JSON_Nag, _JSON_Elem, "JK_JSON_dodaj_dokumentHA_Korekta_DokumentuHA", Me, _KEY))
    End Sub
#End Region
#Region "Korekta graniczna HA"
    ''' <summary>
    ''' Creates a border correction for document _TrnID through
    ''' GenerujDokumenty.Dodaj_dokumentHA_KorektaGraniczna. Only _TrnID is converted; the JSON parts
    ''' are passed as received.
    ''' </summary>
    <WebMethod(Description:="(id:100) Parametry: _TrnID As String (par.wymagany), _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_dodaj_dokumentHA_KorektaGraniczna(_TrnID As String, _JSON_Nag As String, _JSON_Elem As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(79, _KEY) Then
            Context.Response.Write("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            Exit Sub
        End If
        Context.Response.Write(GenerujDokumenty.Dodaj_dokumentHA_KorektaGraniczna(CInt(_TrnID), _JSON_Nag, _JSON_Elem, "JK_JSON_dodaj_dokumentHA_KorektaGraniczna", Me, _KEY))
    End Sub
#End Region

#Region "Korekta graniczna LISTA"
    ''' <summary>
    ''' Lists rows of cdn.KwotyCelne with caller-supplied columns, condition and sort. Gate errors
    ''' here go through Return_Blad, and permission id 106 is the same one
    ''' JK_JSON_pobierz_liste_pozycji_dokumentuHA checks.
    ''' </summary>
    <WebMethod(Description:="(id:100) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_pobierz_liste_nazw_KorektaGraniczna(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(106, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_nazw_KorektaGraniczna", _KEY, Me, False, "cdn.KwotyCelne", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub
#End Region


    ''' <summary>
    ''' Writes the deliveries of one product in one warehouse. _TwrID and _MagID are converted with
    ''' CInt and passed to GenerujDokumenty.Pobierz_liste_dostaw_towaru with a final False, where
    ''' the two delivery-setting methods below pass True.
    ''' </summary>
    <WebMethod(Description:="(id:79) Parametry: _TrnID As String (par.wymagany), _MagID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_pobierz_liste_dostaw_towaru(_TwrID As String, _MagID As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(79, _KEY) Then
            Context.Response.Write("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            Exit Sub
        End If
        Context.Response.Write(GenerujDokumenty.Pobierz_liste_dostaw_towaru(CInt(_TwrID), CInt(_MagID), "JK_JSON_pobierz_liste_dostaw_towaru", Me, _KEY, False))
    End Sub

    <WebMethod(Description:="(id:79) Parametry: _TrnID As String (par.wymagany), _JSON_Dostawy As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_ustaw_dostawy_pozycji_dokumentuHA(_TrnID As String, _JSON_Dostawy As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(79, _KEY) Then
            Context.Response.Write("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            Exit Sub
        End If
        ' _TrnID is passed on as a string, so any conversion or check of it happens inside
        ' Ustaw_dostawy_pozycji_dokumentuHA.
        Context.Response.Write(GenerujDokumenty.Ustaw_dostawy_pozycji_dokumentuHA(_TrnID, _JSON_Dostawy, "JK_JSON_ustaw_dostawy_pozycji_dokumentuHA", Me, _KEY, True))
    End Sub

    <WebMethod(Description:="(id:79) Parametry: _TrnID As String (par.wymagany), _JSON_Dostawy As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_dodaj_dostawy_pozycji_dokumentuHA(_TrnID As String, _JSON_Dostawy As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(79, _KEY) Then
            Context.Response.Write("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            Exit Sub
        End If
        ' Takes the same inputs and final True flag as JK_JSON_ustaw_dostawy_pozycji_dokumentuHA,
        ' but delegates to Dodaj_dostawy_pozycji_dokumentuHA.
        Context.Response.Write(GenerujDokumenty.Dodaj_dostawy_pozycji_dokumentuHA(_TrnID, _JSON_Dostawy, "JK_JSON_dodaj_dostawy_pozycji_dokumentuHA", Me, _KEY, True))
    End Sub

    ''' <summary>
    ''' Adds the items in _JSON_Elem to document _TrnID. It uses permission id 101 and writes its
    ''' gate errors wrapped by Return_Blad.
    ''' </summary>
    <WebMethod(Description:="(id:101) Parametry: _TrnID As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_dodaj_pozycje_dokumentHA(_TrnID As String, _JSON_Elem As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(101, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(GenerujDokumenty.Dodaj_pozycje_dokumentuHA(_TrnID, _JSON_Elem, "JK_JSON_dodaj_pozycje_dokumentHA", Me, _KEY, True))
    End Sub

    ''' <summary>
    ''' Changes the header of document _TrnID through GenerujDokumenty.Zmien_dokumentHA, passing the
    ''' id as a string.
    ''' </summary>
    <WebMethod(Description:="(id:102) Parametry: _TrnID As String (par.wymagany), _JSON_Nag As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_zmien_dokumentHA(_TrnID As String, _JSON_Nag As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(102, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(GenerujDokumenty.Zmien_dokumentHA(_TrnID, _JSON_Nag, "JK_JSON_zmien_dokumentHA", Me, _KEY))
    End Sub

    ''' <summary>
    ''' Deletes a document. _ID_Dokumentu is converted with CInt before
    ''' GenerujDokumenty.Usun_dokumentHA is called.
    ''' </summary>
    <WebMethod(Description:="(id:103) Parametry: _ID_Dokumentu As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_usun_dokumentHA(_ID_Dokumentu As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(103, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(GenerujDokumenty.Usun_dokumentHA(CInt(_ID_Dokumentu), "JK_JSON_usun_dokumentHA", Me, _KEY))
    End Sub

    ''' <summary>
    ''' Converts document _ID_Dokumentu to the document type given in _NEW_TrN_TypDokumentu. Both
    ''' values go through CInt before GenerujDokumenty.Przeksztalc_dokumentHA is called.
    ''' </summary>
    <WebMethod(Description:="(id:104) Parametry: _ID_Dokumentu As String (par.wymagany), _NEW_TrN_TypDokumentu As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_przeksztalc_dokumentHA(_ID_Dokumentu As String, _NEW_TrN_TypDokumentu As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(104, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(GenerujDokumenty.Przeksztalc_dokumentHA(CInt(_ID_Dokumentu), CInt(_NEW_TrN_TypDokumentu), "JK_JSON_przeksztalc_dokumentHA", Me, _KEY))
    End Sub

    ''' <summary>
    ''' Paged list of cdn.traelem rows. _Od and _Ile must both pass IsNumeric before CInt turns them
    ''' into offset and count, and no fixed filter is added to _Warunek.
    ''' </summary>
    <WebMethod(Description:="(id:105) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_pobierz_liste_pozycji_dokumentuHA_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(105, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_pozycji_dokumentuHA_pagination", _KEY, Me, False, "cdn.traelem", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
        Else
            ' Blank values become the word empty so the error names the missing parameter. _Od = "
            ' " and _Ile = "10a" give "IsNumeric(_Od:=empty)=false or IsNumeric(_Ile:=10a)=false".
            If _Od.Trim = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim = "" Then
                _Ile = "empty"
            End If
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub
    ''' <summary>
    ''' Unpaged counterpart of the method above, with 0 and 0 in place of offset and count.
    ''' </summary>
    <WebMethod(Description:="(id:106) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_pobierz_liste_pozycji_dokumentuHA(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(106, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_pozycji_dokumentuHA", _KEY, Me, False, "cdn.traelem", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    ''' <summary>
    ''' Changes one item, _TreID, of document _TrnID. Both ids go as strings to
    ''' GenerujDokumenty.Zmien_pozycje_dokumentuHA.
    ''' </summary>
    <WebMethod(Description:="(id:107) Parametry: _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_zmien_pozycje_dokumentuHA(_TrnID As String, _TreID As String, _JSON_Elem As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(107, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(GenerujDokumenty.Zmien_pozycje_dokumentuHA(_TrnID, _TreID, _JSON_Elem, "JK_JSON_zmien_pozycje_dokumentuHA", Me, _KEY))
    End Sub
    'Sprawdzanie Cron-a i KEY ważności, i poprawności zakończenia operacji
    <WebMethod(Description:="(id:108) Parametry: _Cron_ID As String (par.wymagany), _Cron_KEY As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")> _
    Public Sub JK_JSON_Sprawdz_Cron(_Cron_ID As String, _Cron_KEY As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(108, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' _Czy_Integer checks that _Cron_ID is an integer, and its result is kept in the shared
        ' _Last_Error. The query runs only when that equals _Odp_OK, and only an id that passed
        ' this check is concatenated into the condition below.
        _Last_Error = _Czy_Integer("JK_Sprawdz_Cron", _Cron_ID, Me)
        If _Last_Error = _Odp_OK Then
            ' Both keys are replaced by *** in the log, so only the cron id is recorded.
            Call _writeFileLOG("JK_JSON_Sprawdz_Cron  _Cron_ID:=" & _Cron_ID & " _Cron_KEY:=***" & " _KEY:=***", Me)
            Try
                ' Reads the result, finished flag and success flag of one cron row joined to its
                ' session. A row comes back only when the cron id matches and the session key
                ' equals _Cron_KEY. Nothing becomes an empty string and each quote is doubled, so
                ' ab'c is compared as 'ab''c'. The fourth argument is True here, unlike every
                ' other list call in these files.
                Context.Response.Write(Pobierz_Liste("JK_JSON_Sprawdz_Cron", _KEY, Me, True, "JK_Cron INNER JOIN JK_Session ON JK_Cron.JK_Cron_SessionID = JK_Session.JK_Session_ID", "JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie", "JK_Cron_ID = " & _Cron_ID & " and JK_Session_KEY ='" & If(_Cron_KEY, "").Replace("'", "''") & "'", "", 0, 0))
            Catch ex As Exception
                ' An exception from the list call is reported with a BŁĄD prefix instead of
                ' escaping the Sub.
                Context.Response.Write(Return_Blad("BŁĄD sprawdzenia Cron-a! " & ex.Message))
            End Try
        End If
        ' This line is reached on every path past the two gates, so the current _Last_Error text
        ' follows anything already written. When _Czy_Integer rejected the id, it is the whole
        ' response.
        Context.Response.Write(_Last_Error)
    End Sub
#End Region
End Class
