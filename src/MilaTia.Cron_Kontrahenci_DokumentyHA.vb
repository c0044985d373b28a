Option Explicit On
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System
Imports System.Web.Script.Serialization
Imports System.Data
Imports CDNBase
Imports CDNTwrb1
Imports CDNHeal
Imports System.Net.Mail
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports System.Xml
Imports MilaTia.Module1
Imports Newtonsoft.Json
Imports CDNHlmn
Imports OP_KASBOLib


Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

#Region "Optima Wydruki raportowanie"
    <WebMethod(Description:="(id:92) Parametry:
                            _Wydruk_Filtr As String (par.wymagany), 
                            _Wydruk_TYP As String (par.wymagany), 
                            _Wydruk_ID As String (par.wymagany), 
                            _Wydruk_Nazwa As String (par.wymagany),
                            _KEY As String (par.wymagany). 
                            Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0},
                            jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Wydruk_Generuj_Crone(_Wydruk_Filtr As String, _Wydruk_TYP As String, _Wydruk_ID As String, _Wydruk_Nazwa As String, _KEY As String) As String
        If Sprawdz_upr_do_metody(92, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If
        _Last_Error = _Czy_Integer("JK_Wydruk_Generuj_Crone", _Wydruk_TYP, Me)
        If _Last_Error <> _Odp_OK Then
            Return _Last_Error
        End If
        _Last_Error = _Czy_Integer("JK_Wydruk_Generuj_Crone", _Wydruk_ID, Me)
        If _Last_Error <> _Odp_OK Then
            Return _Last_Error
        End If
        _writeFileLOG("JK_Wydruk_Generuj_Crone  
    _Wydruk_TYP:=" & _Wydruk_TYP & "  
    _Wydruk_ID:=" & _Wydruk_ID & "  
    _Wydruk_Nazwa:=" & _Wydruk_Nazwa & " 
    _KEY:=***", Me)
        Try
            Dim dt As DataTable
            dt = Tabela_Select_Local("*", "JK_Session",
                      "JK_Session_KEY='" & _KEY.Replace("'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)
            If dt.Rows.Count > 0 Then
                Dim _Wartosci As String = dt.Rows(0)("JK_Session_ID") & ",'Wydruk','" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "','','',0,0,N'" & _Wydruk_Filtr.Replace("'", "''") & "#" & _Wydruk_TYP & "#" & _Wydruk_ID & "#" & _Wydruk_Nazwa.Replace("'", "''") & "#" & _KEY.Replace("'", "''") & "'"
                Return Return_OK_Tekst("{""JK_Cron_ID"":" & Tabela_Insert_Local("JK_Cron", "JK_Cron_SessionID, JK_Cron_Dzialanie, JK_Cron_Start, JK_Cron_Koniec, JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie, JK_Cron_JSON", _Wartosci, "JK_Cron_ID", "JK_Cron_ID", True) & "}")
            Else
                Return Return_Blad("Sesja wygasła.")
            End If
        Catch ex As Exception
            Return Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)
        End Try
    End Function

    <WebMethod(Description:="(id:93) Parametry:
                            _Warunek As String (par.opcjonalny), 

                            _KEY As String (par.wymagany). 
                            Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0},
                            jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Wydruk_Spis(_Warunek As String, _Od As String, _Ile As String, _KEY As String) As String
        If Sprawdz_upr_do_metody(93, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If

        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Dim tablica As String = "CDN.Wydruki INNER JOIN CDN.WdrPodlaczeniaWydrukow ON CDN.Wydruki.Wdr_ID = CDN.WdrPodlaczeniaWydrukow.WdPW_WdrID AND 
             CDN.Wydruki.Wdr_Standardowy = CDN.WdrPodlaczeniaWydrukow.WdPW_Standardowy INNER JOIN
             CDN.WdrZestawy ON CDN.WdrPodlaczeniaWydrukow.WdPW_WdZID = CDN.WdrZestawy.WdZ_ID AND 
             CDN.WdrPodlaczeniaWydrukow.WdPW_Standardowy = CDN.WdrZestawy.WdZ_Standardowy INNER JOIN
             CDN.WdrPodlaczeniaZestawow ON CDN.WdrZestawy.WdZ_ID = CDN.WdrPodlaczeniaZestawow.WdPZ_WdZID"
            Dim pola As String = "CDN.WdrZestawy.WdZ_Nazwa AS Nazwa_Zestawu, CDN.Wydruki.Wdr_Nazwa AS Nazwa_Wydruku, CASE WHEN WdZ_Standardowy = 1 THEN 0 ELSE 1 END AS _Wydruk_TYP, CDN.Wydruki.Wdr_ID AS _Wydruk_ID"
            Dim warunki As String = "Wdr_Rodzaj=1" & IIf(_Warunek.Trim <> "", " and " & _Warunek.Trim, "")
            Dim sortowanie As String = "CDN.WdrPodlaczeniaZestawow.WdPZ_ProcID, CDN.WdrPodlaczeniaZestawow.WdPZ_KontID, CDN.WdrPodlaczeniaZestawow.WdPZ_Lp, Nazwa_Zestawu, " & " Nazwa_Wydruku"

            Return Pobierz_Liste("JK_Wydruk_Spis", _KEY, Me, True, tablica, pola, warunki, sortowanie, CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    <WebMethod(Description:="(id:94) Parametry:
                            _Cron_ID As String (par.wymagany), 
                            _Cron_KEY As String (par.wymagany), 
                            _KEY As String (par.wymagany). 
                            Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0},
                            jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Sprawdz_Cron(_Cron_ID As String, _Cron_KEY As String, _KEY As String) As String
        If Sprawdz_upr_do_metody(94, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If
        _Last_Error = _Czy_Integer("JK_Sprawdz_Cron", _Cron_ID, Me)
        If _Last_Error <> _Odp_OK Then
            Return _Last_Error
        End If
        _writeFileLOG("JK_Sprawdz_Cron  
    _Cron_ID:=" & _Cron_ID & " 
    _Cron_KEY:=*** 
    _KEY:=***", Me)
        Try
            Return Pobierz_Liste("JK_Sprawdz_Cron", _KEY, Me, True, "JK_Cron INNER JOIN JK_Session ON JK_Cron.JK_Cron_SessionID = JK_Session.JK_Session_ID",
                           "JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie", ("JK_Cron_ID = " & _Cron_ID & " and JK_Session_KEY ='" & _Cron_KEY.Replace("'", "''") & "'"), "", 0, 0)
        Catch ex As Exception
            Return Return_Blad("BŁĄD sprawdzenia Cron-a! " & ex.Message)
        End Try
    End Function
#End Region

#Region "Optima Kontrahenci HA"

    <WebMethod(Description:="(id:95) Parametry: 
  _JSON As String (par.wymagany), 
 _KEY As String (par.wymagany). 
  Pola wymagane w _JSON:
  Knt_Kod As String (20) Unikalny kod kontrahenta 
,  Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. 
Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0},
jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_dodaj_kontrahenta(_JSON As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(95, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(Dodaj_kontrahenta(_JSON, "JK_JSON_dodaj_kontrahenta", Me, _KEY))
    End Sub




    <WebMethod(Description:="(id:96) Parametry:  
 _KntID As String (par.wymagany), 
 _JSON As String (par.wymagany), 
 _KEY As String (par.wymagany). 
  Pola wymagane w _JSON:
  Knt_Kod As String (20) Unikalny kod kontrahenta 
,  Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. 
Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0},
jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_dodaj_osoby_kontrahenta(_KntID As String, _JSON As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(96, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(Dodaj_osoby_kontrahenta(_KntID, _JSON, "JK_JSON_dodaj_osoby_kontrahenta", Me, _KEY))
    End Sub
    <WebMethod(Description:="(id:97) Parametry:
  _JSON As String (par.wymagany), 
  _KntID As String (par.wymagany), 
 _KEY As String (par.wymagany). 
  Pola wymagane w _JSON:
  Knt_Kod As String (20) Unikalny kod kontrahenta 
,  Knt_Nazwa1 As String (50) Pierwsza linia nazwy kontrahenta. 
Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0},
jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_zmien_kontrahenta(_JSON As String, _KEY As String, _KntID As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(97, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(Zmien_kontrahenta(_JSON, "JK_JSON_zmien_kontrahenta", Me, _KEY, _KntID))
    End Sub
    <WebMethod(Description:="Parametry: 
_KntID As String (par.wymagany),_Fpl_Nazwa As String (par.wymagany),_BNa_Numer As String (par.wymagany),_Opis As String (par.wymagany),_RachunekNr As String (par.wymagany), _Waluta As String,_KEY As String (par.wymagany). ")>
    Public Function JK_dodaj_rachunek_KNT(_KntID As String, _Fpl_Nazwa As String, _BNa_Numer As String, _Opis As String, _RachunekNr As String, _Waluta As String, _KEY As String) As String
        Return Dodaj_rachunek_KNT(_KntID, _Fpl_Nazwa, _BNa_Numer, _Opis, _RachunekNr, _Waluta, "JK_dodaj_rachunek_KNT", Me, _KEY)
    End Function

    <WebMethod(Description:="Parametry: 
_KntID As String (par.wymagany),_Fpl_Nazwa As String (par.wymagany),_BNa_Numer As String (par.wymagany),_Opis As String (par.wymagany),_RachunekNr As String (par.wymagany), _Waluta As String, _KEY As String (par.wymagany). ")>
    Public Sub JK_JSON_dodaj_rachunek_KNT(_KntID As String, _Fpl_Nazwa As String, _BNa_Numer As String, _Opis As String, _RachunekNr As String, _Waluta As String, _KEY As String)
        Context.Response.Write(Dodaj_rachunek_KNT(_KntID, _Fpl_Nazwa, _BNa_Numer, _Opis, _RachunekNr, _Waluta, "JK_dodaj_rachunek_KNT", Me, _KEY))
    End Sub


#End Region


#Region "Optima Dokumenty HA"
    <WebMethod(Description:="(id:98) Parametry:
                            _Kolumny As String (par.opcjonalny),
                            _Warunek As String (par.opcjonalny),
                            _Sortowanie As String (par.wymagany), 
                            _Od As Integer (par.wymagany), 
                            _Ile As Integer (par.wymagany), 
                            _KEY As String (par.wymagany). 
                            Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0},
                             jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_dokumentowHA_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(98, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_dokumentowHA_pagination", _KEY, Me, False, "cdn.tranag", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile)))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub
    <WebMethod(Description:="(id:99) Parametry: 
  _Kolumny As String (par.opcjonalny),
  _Warunek As String (par.opcjonalny),
  _Sortowanie As String (par.opcjonalny), 
  _KEY As String (par.wymagany). 
  Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0},
                            jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_dokumentowHA(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(99, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_dokumentowHA", _KEY, Me, False, "cdn.tranag", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0))
    End Sub

    <WebMethod(Description:="(id:79) Parametry:
  _TrnID As String (par.wymagany), 
 _KEY As String (par.wymagany). 
Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0},
jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_rozliczen_dokumentuHA(_TrnID As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(106, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Dim pola As String = "CDN.BnkZapisy.BZp_NumerPelny AS RozliczenieNumerPelny, 
                            CDN.BnkZapisy.BZp_NumerObcy AS RozliczenieNumerObcy, 
                            CDN.BnkZapisy.BZp_KwotaRoz AS RozliczenieKwota, 
                            CDN.BnkZapisy.BZp_Waluta AS RozliczenieWaluta, 
                            CDN.BnkZdarzenia.BZd_Kwota AS DokumentKwota, 
                            CDN.BnkZdarzenia.BZd_KwotaRoz AS DokumentKwotaRozliczonaRazem, 
                            CDN.BnkZdarzenia.BZd_WalutaDok AS DokumentuWaluta"

        Dim tabele As String = "CDN.BnkRozKwoty INNER JOIN CDN.BnkZdarzenia ON CDN.BnkRozKwoty.BRK_PDokID = CDN.BnkZdarzenia.BZd_BZdID INNER JOIN CDN.TraNag ON CDN.BnkZdarzenia.BZd_DokumentID = CDN.TraNag.TrN_TrNID INNER JOIN CDN.BnkZapisy ON CDN.BnkRozKwoty.BRK_LDokID = CDN.BnkZapisy.BZp_BZpID"

        If Not IsNumeric(_TrnID) Then
            Context.Response.Write(Return_Blad("IsNumeric(_TrnID:=" & _TrnID & ")=false"))
            Exit Sub
        End If
        Dim warunki As String = "(CDN.BnkZdarzenia.BZd_DokumentTyp = 1) AND (CDN.BnkZdarzenia.BZd_DokumentID = " & _TrnID & ")"

        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_rozliczen_dokumentuHA", _KEY, Me, False, tabele.Trim, pola.Trim, warunki.Trim, "", 0, 0))
    End Sub

    <WebMethod(Description:="(id:79) Parametry:
  _TrnID As String (par.wymagany), 
  _Od As Integer (par.wymagany), 
  _Ile As Integer (par.wymagany), 
 _KEY As String (par.wymagany). 
Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0},
jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_rozliczen_dokumentuHA_pagination(_TrnID As String, _Od As String, _Ile As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If
        If Sprawdz_upr_do_metody(106, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If
        Dim pola As String = "CDN.BnkZapisy.BZp_NumerPelny AS RozliczenieNumerPelny, 
                            CDN.BnkZapisy.BZp_NumerObcy AS RozliczenieNumerObcy, 
                            CDN.BnkZapisy.BZp_KwotaRoz AS RozliczenieKwota, 
                            CDN.BnkZapisy.BZp_Waluta AS RozliczenieWaluta, 
                            CDN.BnkZdarzenia.BZd_Kwota AS DokumentKwota, 
                            CDN.BnkZdarzenia.BZd_KwotaRoz AS DokumentKwotaRozliczonaRazem, 
                            CDN.BnkZdarzenia.BZd_WalutaDok AS DokumentuWaluta"

        Dim tabele As String = "CDN.BnkRozKwoty INNER JOIN CDN.BnkZdarzenia ON CDN.BnkRozKwoty.BRK_PDokID = CDN.BnkZdarzenia.BZd_BZdID INNER JOIN CDN.TraNag ON CDN.BnkZdarzenia.BZd_DokumentID = CDN.TraNag.TrN_TrNID INNER JOIN CDN.BnkZapisy ON CDN.BnkRozKwoty.BRK_LDokID = CDN.BnkZapisy.BZp_BZpID"

        If Not IsNumeric(_TrnID) Then
            Return Return_Blad("IsNumeric(_TrnID:=" & _TrnID & ")=false")
        End If
        Dim warunki As String = "(CDN.BnkZdarzenia.BZd_DokumentTyp = 1) AND (CDN.BnkZdarzenia.BZd_DokumentID = " & _TrnID & ")"


        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Return Pobierz_Liste("JK_pobierz_liste_kategorii_pagination", _KEY, Me, False, tabele.Trim, pola.Trim, warunki.Trim, "", CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    <WebMethod(Description:="(id:12) Parametry:
                            _TrnID As String (par.wymagany),
                            _KEY As String (par.wymagany).
                            Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0},
 jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_rozliczen_dokumentuHA(_TrnID As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        End If
        If Sprawdz_upr_do_metody(106, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        End If

        Dim pola As String = "CDN.BnkZapisy.BZp_NumerPelny AS RozliczenieNumerPelny, 
                            CDN.BnkZapisy.BZp_NumerObcy AS RozliczenieNumerObcy, 
                            CDN.BnkZapisy.BZp_KwotaRoz AS RozliczenieKwota, 
                            CDN.BnkZapisy.BZp_Waluta AS RozliczenieWaluta, 
                            CDN.BnkZdarzenia.BZd_Kwota AS DokumentKwota, 
                            CDN.BnkZdarzenia.BZd_KwotaRoz AS DokumentKwotaRozliczonaRazem, 
                            CDN.BnkZdarzenia.BZd_WalutaDok AS DokumentuWaluta"

        Dim tabele As String = "CDN.BnkRozKwoty INNER JOIN CDN.BnkZdarzenia ON CDN.BnkRozKwoty.BRK_PDokID = CDN.BnkZdarzenia.BZd_BZdID INNER JOIN CDN.TraNag ON CDN.BnkZdarzenia.BZd_DokumentID = CDN.TraNag.TrN_TrNID INNER JOIN CDN.BnkZapisy ON CDN.BnkRozKwoty.BRK_LDokID = CDN.BnkZapisy.BZp_BZpID"

        If Not IsNumeric(_TrnID) Then
            Return Return_Blad("IsNumeric(_TrnID:=" & _TrnID & ")=false")
        End If
        Dim warunki As String = "(CDN.BnkZdarzenia.BZd_DokumentTyp = 1) AND (CDN.BnkZdarzenia.BZd_DokumentID = " & _TrnID & ")"

        Return Pobierz_Liste("JK_pobierz_liste_rozliczen_dokumentuHA", _KEY, Me, False, tabele.Trim, pola.Trim, warunki.Trim, "", 0, 0)
    End Function

    <WebMethod(Description:="(id:100) Parametry: 
  _JSON_Nag As String (par.wymagany), 
  _JSON_Elem As String (par.wymagany), 
 _KEY As String (par.wymagany). 
Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0},
jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_dodaj_dokumentHA(_JSON_Nag As String, _JSON_Elem As String, _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Sprawdz_upr_do_metody(100, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        Context.Response.Write(Dodaj_dokumentHA(_JSON_Nag, _JSON_Elem, "JK_JSON_dodaj_dokumentHA", Me, _KEY))
    End Sub



#End Region

End Class
