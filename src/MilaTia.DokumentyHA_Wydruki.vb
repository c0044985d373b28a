Imports System.Web.Services

Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

#Region "!!Obsługa Faktury VAT "
    ''' <summary>
    ''' Adds positions to an existing commercial document: the ID is passed on as text together with
    ''' the element JSON, and the work is done by Dodaj_pozycje_dokumentuHA. Like every web method
    ''' in this class it first runs the two guards below, in the same order, and returns their error
    ''' JSON without touching the document when either fails.
    ''' </summary>
    <WebMethod(Description:="(id:81) Parametry: _TrnID As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_pozycje_dokumentHA(_TrnID As String,
                                              _JSON_Elem As String,
                                              _KEY As String) As String
        ' The switch is compared after ToUpper and Trim, so "tak", "Tak" or " TAK " all put the
        ' service in XML-only mode; any other value, including an empty one, leaves the method
        ' available.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ' The numeric argument is this method's id from its description (81 here). Each method
        ' passes its own id, so access can be granted per method for the given _KEY.
        If Not Sprawdz_upr_do_metody(81, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' The method's own name and Me are passed along with the caller's key, so the shared
        ' helper receives the calling method's name and the service instance.
        Return Dodaj_pozycje_dokumentuHA(_TrnID, _JSON_Elem, "JK_dodaj_pozycje_dokumentHA", Me, _KEY, True)
    End Function

    ''' <summary>
    ''' Updates a document header from _JSON_Nag. The document ID stays a string here and is
    ''' interpreted by Zmien_dokumentHA.
    ''' </summary>
    <WebMethod(Description:="(id:82) Parametry: _TrnID As String (par.wymagany), _JSON_Nag As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_zmien_dokumentHA(_TrnID As String,
                                      _JSON_Nag As String,
                                      _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(82, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' The header JSON is handed over unchanged. Parsing and validation happen in
        ' Zmien_dokumentHA, and its JSON reply is returned unchanged.
        Return Zmien_dokumentHA(_TrnID, _JSON_Nag, "JK_zmien_dokumentHA", Me, _KEY)
    End Function

    ''' <summary>
    ''' Deletes a whole document by its numeric ID, guarded by permission id 83.
    ''' </summary>
    <WebMethod(Description:="(id:83) Parametry: _ID_Dokumentu As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_dokumentHA(_ID_Dokumentu As String,
                                     _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(83, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' CInt runs before the helper is called, so a non-numeric _ID_Dokumentu raises a
        ' conversion exception here rather than producing the error JSON.
        Return Usun_dokumentHA(CInt(_ID_Dokumentu), "JK_usun_dokumentHA", Me, _KEY)
    End Function

    ''' <summary>
    ''' Deletes a single position from a document. The document ID is converted to Integer, while
    ''' the position ID is passed on as the raw string.
    ''' </summary>
    <WebMethod(Description:="(id:84) Parametry: _ID_Dokumentu As String (par.wymagany),_ID_Pozycji As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_pozycjeHA(_ID_Dokumentu As String, _ID_Pozycji As String,
                                    _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(84, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' Only _ID_Dokumentu goes through CInt. _ID_Pozycji reaches Usun_pozycjeHA unchanged, so
        ' its format is checked there.
        Return Usun_pozycjeHA(CInt(_ID_Dokumentu), _ID_Pozycji, "JK_usun_pozycjeHA", Me, _KEY)
    End Function

    ''' <summary>
    ''' Converts one document into another document type. Both the document ID and the target type
    ''' code are converted to Integer before the helper runs.
    ''' </summary>
    <WebMethod(Description:="(id:85) Parametry: _ID_Dokumentu As String (par.wymagany), _NEW_TrN_TypDokumentu As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_przeksztalc_dokumentHA(_ID_Dokumentu As String, _NEW_TrN_TypDokumentu As String,
                                            _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(85, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' Both CInt conversions happen before Przeksztalc_dokumentHA is called. For example, "15"
        ' and "302" become 15 and 302, while an empty string raises an exception at this point.
        Return Przeksztalc_dokumentHA(CInt(_ID_Dokumentu), CInt(_NEW_TrN_TypDokumentu), "JK_przeksztalc_dokumentHA", Me, _KEY)
    End Function

    ''' <summary>
    ''' Batch variant of the conversion: _ID_Dokumentu holds a list of document IDs and is passed as
    ''' text, so Przeksztalc_dokumentyHA splits and converts it. Only the target type goes through
    ''' CInt.
    ''' </summary>
    <WebMethod(Description:="(id:86) Parametry: lista _ID_Dokumentów As String (par.wymagany), _NEW_TrN_TypDokumentu As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_przeksztalc_dokumentyHA(_ID_Dokumentu As String, _NEW_TrN_TypDokumentu As String,
                                           _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(86, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' The ID list is forwarded untouched. Only the type code is parsed here.
        Return Przeksztalc_dokumentyHA(_ID_Dokumentu, CInt(_NEW_TrN_TypDokumentu), "JK_przeksztalc_dokumentyHA", Me, _KEY)
    End Function

    ''' <summary>
    ''' Batch conversion that can also replace positions: _Kasuj_Pozycje decides whether existing
    ''' positions are removed, and _JSON_Elem supplies the positions to insert.
    ''' </summary>
    <WebMethod(Description:="(id:87) Parametry: lista _ID_Dokumentów As String (par.wymagany), _NEW_TrN_TypDokumentu As String (par.wymagany), _Kasuj_Pozycje As String (par.wymagany <Tak/Nie>), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_przeksztalc_dokumentyHA_DleteInsert(_ID_Dokumentu As String, _NEW_TrN_TypDokumentu As String,
                                                 _Kasuj_Pozycje As String, _JSON_Elem As String,
                                                 _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(87, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' The flag becomes True only when the trimmed, upper-cased text equals "TAK", so "tak" and
        ' " Tak " give True. "Nie", "yes", an empty string or any other text gives False.
        Return Przeksztalc_dokumentyHA_DleteInsert(_ID_Dokumentu, CInt(_NEW_TrN_TypDokumentu), CBool(IIf(_Kasuj_Pozycje.Trim().ToUpper() = "TAK", True, False)), _JSON_Elem, "JK_przeksztalc_dokumentyHA_DleteInsert", Me, _KEY)
    End Function

    ''' <summary>
    ''' Turns a document into an advance document for the given amount, with permission id 88.
    ''' </summary>
    <WebMethod(Description:="(id:88) Parametry: _ID_Dokumentu_FPF As String (par.wymagany), _Kwota_Zaliczki As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_przeksztalc_dokumentHA_FPF_do_Zaliczki(_ID_Dokumentu_FPF As String, _Kwota_Zaliczki As String,
                                                         _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(88, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' CDbl parses the amount with the server's current culture, so whether "1234,56" or
        ' "1234.56" is accepted depends on that culture setting. Unparsable text raises an
        ' exception before the helper runs.
        Return Przeksztalc_dokumentHA_FPF_do_Zaliczki(CInt(_ID_Dokumentu_FPF), CDbl(_Kwota_Zaliczki), "JK_przeksztalc_dokumentHA_FPF_do_Zaliczki", Me, _KEY)
    End Function

    ''' <summary>
    ''' Advance conversion with optional position replacement and optional numbering data. _NumerNr,
    ''' _Rejestr, _DDfID and _DDf_Symbol may be left blank.
    ''' </summary>
    <WebMethod(Description:="(id:89) Parametry: _TrN_TrNID_FPF As String (par.wymagany), _Kwota_Zaliczki As String (par.wymagany), _Kasuj_Pozycje As String (par.wymagany <Tak/Nie>), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany), _NumerNr As String (par.opcja), _Rejestr As String (par.opcja), _DDfID As String (par.opcja), _DDf_Symbol As String (par.opcja; jeżeli podano _DDfID oraz _DDf_Symbol, zostanie użyty _DDf_Symbol) . Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_przeksztalc_dokumentHA_FPF_do_Zaliczki_DleteInsert(_TrN_TrNID_FPF As String, _Kwota_Zaliczki As String,
                                                         _Kasuj_Pozycje As String, _JSON_Elem As String,
                                                         _KEY As String, _NumerNr As String, _Rejestr As String, _DDfID As String, _DDf_Symbol As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(89, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' Blank or whitespace-only optional values are replaced by Nothing so the helper can tell
        ' "not given" apart from a real value. VB's Trim returns an empty string for Nothing, so
        ' null inputs end up as Nothing too.
        If Trim(_DDf_Symbol) = "" Then _DDf_Symbol = Nothing
        If Trim(_DDfID) = "" Then _DDfID = Nothing
        If Trim(_NumerNr) = "" Then _NumerNr = Nothing
        If Trim(_Rejestr) = "" Then _Rejestr = Nothing
        ' _NumerNr is converted with CInt after the blank check, so a blank number reaches the
        ' helper as 0. The same "TAK" rule as above turns _Kasuj_Pozycje into a Boolean.
        Return Przeksztalc_dokumentHA_FPF_do_Zaliczki_DleteInsert(CInt(_TrN_TrNID_FPF), CDbl(_Kwota_Zaliczki), CBool(IIf(_Kasuj_Pozycje.Trim().ToUpper() = "TAK", True, False)), _JSON_Elem, "JK_przeksztalc_dokumentHA_FPF_do_Zaliczki_DleteInsert", Me, _KEY, CInt(_NumerNr), _Rejestr, _DDfID, _DDf_Symbol)
    End Function

    ''' <summary>
    ''' Paged list of document positions from cdn.traelem. It has no WebMethod attribute, so ASMX
    ''' does not publish it as an operation, and it applies only the XML-only switch before
    ''' validating the paging arguments.
    ''' </summary>
    Public Function JK_pobierz_liste_pozycji_dokumentuHA_pagination(_Kolumny As String, _Warunek As String,
            _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ' Both paging values must pass IsNumeric before either is converted with CInt. The
        ' non-short-circuit And evaluates both tests, which is harmless here because neither test
        ' has side effects.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Return Pobierz_Liste("JK_pobierz_liste_pozycji_dokumentuHA_pagination", _KEY, Me, False,
                     "cdn.traelem", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            ' Blank paging values are replaced with the word "empty" so the error text shows which
            ' value was missing. For example, _Od="" and _Ile="10" give
            ' "IsNumeric(_Od:=empty)=false or IsNumeric(_Ile:=10)=false".
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            ' Non-blank values are echoed as received, so "abc" appears literally in the message.
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    ''' <summary>
    ''' Unpaged list of positions from cdn.traelem. Columns, filter and sort are optional and passed
    ''' through Pobierz_Liste.
    ''' </summary>
    <WebMethod(Description:="(id:90) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_pozycji_dokumentuHA(_Kolumny As String, _Warunek As String,
                                      _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(90, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' The same table and helper as the paged variant, but the offset and count are fixed at 0
        ' and 0. The three text arguments are trimmed first, so a Nothing value would fail on
        ' .Trim.
        Return Pobierz_Liste("JK_pobierz_liste_pozycji_dokumentuHA", _KEY, Me, False, "cdn.traelem", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function

    ''' <summary>
    ''' Changes one position, identified by _TrnID and _TreID, using _JSON_Elem; both IDs are passed
    ''' as strings.
    ''' </summary>
    <WebMethod(Description:="(id:91) Parametry: _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_zmien_pozycje_dokumentuHA(_TrnID As String, _TreID As String,
                                          _JSON_Elem As String,
                                          _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(91, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' The IDs are forwarded without conversion, so Zmien_pozycje_dokumentuHA is responsible
        ' for parsing and validating them.
        Return Zmien_pozycje_dokumentuHA(_TrnID, _TreID, _JSON_Elem, "JK_zmien_pozycje_dokumentuHA", Me, _KEY)
    End Function

#End Region

#Region "!!Zapis Wydruków do plików PDF!!"

    ''' <summary>
    ''' Generates a PDF printout for a document and writes the JSON reply straight into the HTTP
    ''' response instead of returning it. The caller therefore receives the raw JSON text rather
    ''' than a serialized return value.
    ''' </summary>
    <WebMethod(Description:="(id:92) Parametry: TrnID as String (par.wymagany), Standardowy As String (par.wymagany), Wydruk_ID As String (par.wymagany), Plik_Wynikowy_Sciezka As String (par.opcjonalny), Wydruk_Nazwa As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""Plik_Wynikowy_Sciezka"":""c:\"",""Wydruk_Nazwa"":""Wydruk.pdf""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_Generuj_Wydruk(ByVal TrnID As Integer, ByVal Standardowy As Integer, ByVal Wydruk_ID As String, ByVal Plik_Wynikowy_Sciezka As String, ByVal Wydruk_Nazwa As String, ByVal _KEY As String)
        ' Each early exit writes its error JSON to the response and then leaves the Sub, so only
        ' one JSON reply is ever written.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(92, _KEY) Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
            Exit Sub
        End If
        ' The filter is built as text from the integer TrnID, for example 42 gives "Trn_TrnID =
        ' 42". Standardowy is inverted: 1 becomes 0, and 0, 2 or any other value becomes 1.
        ' Wydruk_ID goes through CInt, and the document kind is fixed to Handlowy.
        Context.Response.Write(Generuj_Wydruk("JK_Generuj_Wydruk", Me, _KEY, "Trn_TrnID = " & TrnID, CInt(IIf(Standardowy = 1, 0, 1)), CInt(Wydruk_ID), Plik_Wynikowy_Sciezka, Wydruk_Nazwa, JK_Wydruki_WEB_Class.Rodzaj_Dokumentu.Handlowy, Nothing))
    End Sub

    ''' <summary>
    ''' Same printout generation as JK_JSON_Generuj_Wydruk under the same permission id 92, but the
    ''' JSON is returned as the method result.
    ''' </summary>
    <WebMethod(Description:="(id:92) Parametry: TrnID as String (par.wymagany), Standardowy As String (par.wymagany), Wydruk_ID As String (par.wymagany), Plik_Wynikowy_Sciezka As String (par.opcjonalny), Wydruk_Nazwa As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""Plik_Wynikowy_Sciezka"":""c:\"",""Wydruk_Nazwa"":""Wydruk.pdf""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Generuj_Wydruk(ByVal TrnID As Integer, ByVal Standardowy As Integer, ByVal Wydruk_ID As String, ByVal Plik_Wynikowy_Sciezka As String, ByVal Wydruk_Nazwa As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(92, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' The arguments are identical to the Sub variant, including the "JK_Generuj_Wydruk" name,
        ' so both entry points behave the same apart from how the reply is delivered.
        Return Generuj_Wydruk("JK_Generuj_Wydruk", Me, _KEY, "Trn_TrnID = " & TrnID, CInt(IIf(Standardowy = 1, 0, 1)), CInt(Wydruk_ID), Plik_Wynikowy_Sciezka, Wydruk_Nazwa, JK_Wydruki_WEB_Class.Rodzaj_Dokumentu.Handlowy, Nothing)
    End Function

    ''' <summary>
    ''' Reads a generated printout file and writes its contents, Base64-encoded inside JSON,
    ''' directly to the response.
    ''' </summary>
    <WebMethod(Description:="(id:92) Parametry: Sciezka_Pliku_Wydruku As String (par.opcjonalny), Nazwa_Wydruku As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""Dane_Wydruku_Base64"":""fsdfsdfffwr3rer""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_Pobierz_Wydruk(ByVal Sciezka_Pliku_Wydruku As String, ByVal Nazwa_Wydruku As String, ByVal _KEY As String)
        Dim data_base64 As String
        ' The session check runs before the XML-only switch and permission id 92, so an inactive
        ' session always produces "Sesja wygasła." regardless of those settings.
        If Czy_Sessja_Aktywna(_KEY, "JK_pobierz_liste_SQL_pagination", True) = True Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then
                Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
                Exit Sub
            End If
            If Not Sprawdz_upr_do_metody(92, _KEY) Then
                Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
                Exit Sub
            End If
            ' The path is built from JK_LastChar applied to the folder and "\" followed by the
            ' file name. The whole file is read into memory. There is no Try block here, so a read
            ' failure propagates as an exception instead of an error JSON.
            data_base64 = Convert.ToBase64String(IO.File.ReadAllBytes(JK_LastChar(Sciezka_Pliku_Wydruku, "\") & Nazwa_Wydruku))
            ' Base64 output contains only letters, digits, "+", "/" and "=", so it can be
            ' concatenated into the JSON string without escaping.
            Context.Response.Write(Return_OK_Tekst("{""Dane_Wydruku_Base64"":""" & data_base64 & """}"))
        Else
            ' Only this branch handles an inactive session, and it writes the error without
            ' reading any file.
            Context.Response.Write(Return_Blad("Sesja wygasła."))
        End If
    End Sub

    ''' <summary>
    ''' Function variant of reading a printout as Base64. It applies the same session-first order as
    ''' the Sub but returns the JSON instead of writing it.
    ''' </summary>
    <WebMethod(Description:="(id:92) Parametry: Sciezka_Pliku_Wydruku As String (par.opcjonalny), Nazwa_Wydruku As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""Dane_Wydruku_Base64"":""fsdfsdfffwr3rer""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Pobierz_Wydruk(ByVal Sciezka_Pliku_Wydruku As String, ByVal Nazwa_Wydruku As String, ByVal _KEY As String) As String
        Dim data_base64 As String
        ' Session activity is tested first, then the XML-only switch, then permission id 92, and
        ' each failure returns its own error JSON.
        If Czy_Sessja_Aktywna(_KEY, "JK_pobierz_liste_SQL_pagination", True) = True Then
            If My.Settings.Tylko_Pobieranie_XML.ToUpper().Trim() = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
            If Not Sprawdz_upr_do_metody(92, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
            ' File access is wrapped so that a missing file, a bad path or an access problem is
            ' returned to the caller as error JSON.
            Try
                data_base64 = Convert.ToBase64String(IO.File.ReadAllBytes(JK_LastChar(Sciezka_Pliku_Wydruku, "\") & Nazwa_Wydruku))
                Return Return_OK_Tekst("{""Dane_Wydruku_Base64"":""" & data_base64 & """}")
            Catch ex As Exception
                ' The exception message becomes the "error" text of the reply, so the caller sees
                ' the framework's own description of the failure.
                Return Return_Blad(ex.Message)
            End Try
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

#End Region

End Class
