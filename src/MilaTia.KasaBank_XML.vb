Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Xml.Serialization
Imports JK_Bibliotekax_4

Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Adds further web methods that hand back their JSON as the function result: a constant list
    ''' of extra column codes, paged lists over payment forms and the KB account, report, entry and
    ''' bank-name tables, and add, edit and delete wrappers around GenerujDokumenty helpers. The
    ''' column-code method checks only the Tylko_Pobieranie_XML switch, logs the call with
    ''' _writeFileLOG and returns fixed text. Every other method checks the switch and then
    ''' Sprawdz_upr_do_metody with group 10. All of those except the payment-form list first require
    ''' licence version 3. Edit and delete run _Czy_Integer on the text ID before CInt, and the
    ''' GenerujDokumenty helpers receive fixed labels without the _XML suffix rather than the
    ''' reflected method name.
    ''' </summary>
    <WebMethod(Description:="(id:8) Parametry: Brak. Zwracana wartość: Lista kolumn predefiniowanych (dodatkowych) możliwych do użycia w zapytaniu " & _
                               "{""success"":true,""results"":[""tablica JSON""],""totalcount"":0}")>
    Public Function JK_Lista_Kolumn_Predefiniowanych_KB() As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        _writeFileLOG("JK_Lista_Kolumn_Predefiniowanych_KB", Me)

        Return Return_OK_Tekst("[{""Nazwa banku"":""P_NAZWA_BANKU"",""RKB obroty"":""P_RKB_Obroty"",""RKB przychody"":""P_RKB_Przychody"",""RKB rozchody"":""P_RKB_Rozchody"",""RKB stan końcowy"":""P_RKB_Stkoncowy""}]")
    End Function

    ''' <summary>
    ''' Paged list over cdn.FormyPlatnosci. Unlike the other list functions in this file, it has no
    ''' licence-version check, so it answers under any licence once the switch and key pass.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_form_platnosci_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ' Group 10 is the same access group the KB add, edit and delete methods use, so one key
        ' decision covers both payment-form reads and KB writes.
        If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Trim(_Kolumny) and Trim(_Warunek) use the VB Trim function, which returns "" for
            ' Nothing. _Sortowanie.Trim is a call on the string object itself.
            Return Pobierz_Liste("JK_pobierz_liste_form_platnosci_pagination" _
                                        , _KEY _
                                        , Me _
                                        , False _
                                        , "cdn.FormyPlatnosci" _
                                        , Trim(_Kolumny) _
                                        , Trim(_Warunek) _
                                        , _Sortowanie.Trim _
                                        , CInt(_Od) _
                                        , CInt(_Ile) _
                                        )
        Else
            ' If both paging values are blank, the reply reads "IsNumeric(_Od:=empty)=false or
            ' IsNumeric(_Ile:=empty)=false". Non-blank values are echoed exactly as sent.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
    ''' <summary>
    ''' Paged list over cdn.BnkRachunki. The label given to Pobierz_Liste is
    ''' "JK_pobierz_liste_rejestrow_KB_pagination", not this method's name.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Rejestr_pobierz_liste_pagination_XML(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String

        ' The licence test wraps the whole body, so with any version other than 3 neither the
        ' switch nor the key is examined; the Else branch answers directly.
        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            ' Paging text is tested before CInt, so a value such as "abc" returns the IsNumeric
            ' message rather than raising a conversion exception.
            If IsNumeric(_Od) And IsNumeric(_Ile) Then
                Return Pobierz_Liste("JK_pobierz_liste_rejestrow_KB_pagination" _
                                            , _KEY _
                                            , Me _
                                            , False _
                                            , "cdn.BnkRachunki" _
                                            , _Kolumny.Trim _
                                            , _Warunek.Trim _
                                            , _Sortowanie.Trim _
                                            , CInt(_Od) _
                                            , CInt(_Ile) _
                                            )
            Else
                If _Od.Trim = "" Then _Od = "empty"
                If _Ile.Trim = "" Then _Ile = "empty"
                Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
            End If
        Else
            ' The refusal names the licence currently held via _Licencja_Wersja and states that
            ' version 3 is required.
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If
    End Function

    ''' <summary>
    ''' Paged list over cdn.BnkRaporty. Gates and argument handling are identical to the register
    ''' list above; only the table and label change.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Raport_pobierz_liste_pagination_XML(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            If IsNumeric(_Od) And IsNumeric(_Ile) Then
                ' The trimmed column, filter and sort text plus the converted offset and count
                ' reach Pobierz_Liste in the same order as every other paged call here.
                Return Pobierz_Liste("JK_pobierz_liste_raportow_KB_pagination" _
                                            , _KEY _
                                            , Me _
                                            , False _
                                            , "cdn.BnkRaporty" _
                                            , _Kolumny.Trim _
                                            , _Warunek.Trim _
                                            , _Sortowanie.Trim _
                                            , CInt(_Od) _
                                            , CInt(_Ile) _
                                            )
            Else
                If _Od.Trim = "" Then _Od = "empty"
                If _Ile.Trim = "" Then _Ile = "empty"
                Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
            End If
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If
    End Function

    ''' <summary>
    ''' Paged list over cdn.BnkZapisy, gated by licence 3, the XML-only switch and access group 10,
    ''' in that order.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Zapis_pobierz_liste_pagination_XML(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            If IsNumeric(_Od) And IsNumeric(_Ile) Then
                ' The label "JK_pobierz_liste_zapisow_KB_pagination" is what Pobierz_Liste
                ' receives to identify this call.
                Return Pobierz_Liste("JK_pobierz_liste_zapisow_KB_pagination" _
                                            , _KEY _
                                            , Me _
                                            , False _
                                            , "cdn.BnkZapisy" _
                                            , _Kolumny.Trim _
                                            , _Warunek.Trim _
                                            , _Sortowanie.Trim _
                                            , CInt(_Od) _
                                            , CInt(_Ile) _
                                            )
            Else
                If _Od.Trim = "" Then _Od = "empty"
                If _Ile.Trim = "" Then _Ile = "empty"
                Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
            End If
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If
    End Function

    ''' <summary>
    ''' Paged list over cdn.BnkNazwy, following the same licence, switch, access and numeric checks
    ''' as the other KB lists.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Banki_pobierz_liste_pagination_XML(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            If IsNumeric(_Od) And IsNumeric(_Ile) Then
                ' Only the table name and label distinguish this call from the other KB paged
                ' lists.
                Return Pobierz_Liste("JK_pobierz_liste_urzedow_pagination" _
                                            , _KEY _
                                            , Me _
                                            , False _
                                            , "cdn.BnkNazwy" _
                                            , _Kolumny.Trim _
                                            , _Warunek.Trim _
                                            , _Sortowanie.Trim _
                                            , CInt(_Od) _
                                            , CInt(_Ile) _
                                            )
            Else
                If _Od.Trim = "" Then _Od = "empty"
                If _Ile.Trim = "" Then _Ile = "empty"
                Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
            End If
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If
    End Function

    ''' <summary>
    ''' Creates a payment form from the JSON body through GenerujDokumenty and returns the helper's
    ''' reply unchanged. No ID is involved, so there is no integer check.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Forma_Platnosci_dodaj_XML(ByVal _JSON As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            ' The label "KB_Forma_Platnosci_dodaj" is fixed text, so renaming this method does not
            ' change what the helper receives.
            Return GenerujDokumenty.KB_Forma_Platnosci_dodaj_Class(_JSON, "KB_Forma_Platnosci_dodaj", Me, _KEY)
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If

    End Function

    ''' <summary>
    ''' Edits the payment form whose ID comes as text in _BRa_BRaID; the JSON body is forwarded
    ''' untouched.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _BRa_BRaID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Forma_Platnosci_edytuj_XML(ByVal _BRa_BRaID As String, ByVal _JSON As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            ' _Czy_Integer gets the fixed label "KB_Forma_Platnosci_edytuj" and the raw ID. Only a
            ' result equal to _Odp_OK lets the helper run.
            _Last_Error = _Czy_Integer("KB_Forma_Platnosci_edytuj", _BRa_BRaID, Me)
            If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.KB_Forma_Platnosci_edytuj_Class(CInt(_BRa_BRaID), _JSON, "KB_Forma_Platnosci_edytuj", Me, _KEY)
            ' Either the check's own message or the helper's reply is returned, whichever
            ' _Last_Error holds last.
            Return _Last_Error
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If

    End Function

    ''' <summary>
    ''' Deletes a payment form by its text ID; there is no JSON body, and the ID is validated before
    ''' conversion.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Forma_Platnosci_usun_XML(ByVal _BRa_BRaID As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            _Last_Error = _Czy_Integer("KB_Forma_Platnosci_usun", _BRa_BRaID, Me)
            ' CInt is reached only after _Czy_Integer returned _Odp_OK, and the delete helper's
            ' reply then replaces the check result.
            If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.KB_Forma_Platnosci_usun_Class(CInt(_BRa_BRaID), "KB_Forma_Platnosci_usun", Me, _KEY)
            Return _Last_Error
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If

    End Function

    ''' <summary>
    ''' Creates a KB report from the JSON body. After licence, switch and access checks, the
    ''' GenerujDokumenty reply is returned as is.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Raport_dodaj_XML(ByVal _JSON As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            ' The helper receives "KB_Raport_dodaj" as its label together with this service
            ' instance and the key.
            Return GenerujDokumenty.KB_Raport_dodaj_Class(_JSON, "KB_Raport_dodaj", Me, _KEY)
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If

    End Function

    ''' <summary>
    ''' Edits a KB report identified by _BRp_BRpID, validating that text with _Czy_Integer before
    ''' converting it.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _BRp_BRpID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Raport_edytuj_XML(ByVal _BRp_BRpID As String, ByVal _JSON As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            _Last_Error = _Czy_Integer("KB_Raport_edytuj", _BRp_BRpID, Me)
            ' The report edit helper gets the converted ID, the unchanged JSON, the label
            ' "KB_Raport_edytuj", this instance and the key.
            If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.KB_Raport_edytuj_Class(CInt(_BRp_BRpID), _JSON, "KB_Raport_edytuj", Me, _KEY)
            Return _Last_Error
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If

    End Function

    ''' <summary>
    ''' Deletes a KB report by its text ID, which is passed in as _BRp_BRpID.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Raport_usun_XML(ByVal _BRp_BRpID As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            _Last_Error = _Czy_Integer("KB_Raport_usun", _BRp_BRpID, Me)
            ' On a valid ID, the delete helper's reply overwrites _Last_Error; otherwise
            ' _Czy_Integer's message is what gets returned.
            If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.KB_Raport_usun_Class(CInt(_BRp_BRpID), "KB_Raport_usun", Me, _KEY)
            Return _Last_Error
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If

    End Function

    ''' <summary>
    ''' Adds a KB register entry like the Sub KB_Rejestr_dodaj, but returns the reply instead of
    ''' writing to Context.Response. It also calls the GenerujDokumenty helper by qualified name.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Rejestr_dodaj_XML(ByVal _JSON As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            ' The fixed label "KB_Rejestr_dodaj" equals the text the Sub obtains through
            ' reflection.
            Return GenerujDokumenty.KB_Rejestr_dodaj_Class(_JSON, "KB_Rejestr_dodaj", Me, _KEY)
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If

    End Function

    ''' <summary>
    ''' Edits a KB register entry by text ID, returning either the validation message or the
    ''' helper's JSON.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _BRa_BRaID As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Rejestr_edytuj_XML(ByVal _BRa_BRaID As String, ByVal _JSON As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            ' _Czy_Integer is labelled "KB_Rejestr_edytuj", the same name the Sub version reports,
            ' so both entry points identify themselves identically to it.
            _Last_Error = _Czy_Integer("KB_Rejestr_edytuj", _BRa_BRaID, Me)
            ' The ID conversion and helper call happen only when the check returned exactly
            ' _Odp_OK.
            If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.KB_Rejestr_edytuj_Class(CInt(_BRa_BRaID), _JSON, "KB_Rejestr_edytuj", Me, _KEY)
            Return _Last_Error
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If

    End Function

    ''' <summary>
    ''' Deletes a KB register entry by text ID, with no JSON body, returning the result rather than
    ''' writing it to the response.
    ''' </summary>
    <WebMethod(Description:="(id:10) " & _
                           "Parametry: _BRa_BRaID As String (par.wymagany), _KEY As String (par.wymagany). " & _
                           "Zwracana wartość: wykonanie poprawne " & _
                           "{""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, " & _
                           "jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function KB_Rejestr_usun_XML(ByVal _BRa_BRaID As String, ByVal _KEY As String) As String

        If _Licencja_WersjaNr = 3 Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Sprawdz_upr_do_metody(10, _KEY) = False Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

            _Last_Error = _Czy_Integer("KB_Rejestr_usun", _BRa_BRaID, Me)
            ' The delete helper runs only after a successful ID check; its reply, or the check's
            ' message, becomes the return value.
            If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.KB_Rejestr_usun_Class(CInt(_BRa_BRaID), "KB_Rejestr_usun", Me, _KEY)
            Return _Last_Error
        Else
            Return Return_Blad("Posiadasz licencję " & _Licencja_Wersja & ", do uruchomienia tej metody wymagana jest licencja PLUS 3!")
        End If

    End Function

End Class
