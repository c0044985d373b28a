Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Text
Imports System.Data
Imports ADODB
Imports Heal_Dokument_Lib


Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

#Region "Grupy towarów"
    <WebMethod(Description:="(id:25) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_grup_towaru(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, _KEY As String) As String
        ' The read-only switch is checked first. When the setting equals TAK after trimming and
        ' upper-casing, so ' tak ' counts as well, every method here answers with this error
        ' before any key or session check.
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(25, _KEY) = False Then 'Ograniczenie dostępu przez hasło
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            ' The fixed type pair is always kept, and the caller's text is put inside its own
            ' parentheses, so an OR in it cannot widen the result past the pair. For _Warunek =
            ' "a=1 or b=2" the result is " ( (TwG_GIDTyp = 16) AND (TwG_GrOTyp = - 16) )  and (
            ' a=1 or b=2 ) ". For a blank _Warunek only the fixed part remains.
            _Warunek = " ( (TwG_GIDTyp = 16) AND (TwG_GrOTyp = - 16) ) " & IIf(_Warunek.Trim <> "", " and ( " & _Warunek & " ) ", "")
            ' The first argument names this method for Pobierz_Liste and the table is fixed. The
            ' last two arguments are 0 and 0, where the paged variant passes _Od and _Ile.
            Return Pobierz_Liste("JK_pobierz_liste_grup_towaru", _KEY, Me, False, "CDN.TwrGrupy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
        End If
    End Function

    ''' <summary>
    ''' Paged variant of JK_pobierz_liste_grup_towaru, with the same fixed filter and table. _Od and
    ''' _Ile arrive as strings and must both be numeric before the query runs.
    ''' </summary>
    <WebMethod(Description:="(id:26) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_grup_towaru_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(26, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ElseIf IsNumeric(_Od) And IsNumeric(_Ile) Then
            _Warunek = " ( (TwG_GIDTyp = 16) AND (TwG_GrOTyp = - 16) ) " & IIf(_Warunek.Trim <> "", " and ( " & _Warunek & " ) ", "")
            ' CInt turns the two validated strings into the offset and row count that
            ' Pobierz_Liste receives.
            Return Pobierz_Liste("JK_pobierz_liste_grup_towaru_pagination", _KEY, Me, False, "CDN.TwrGrupy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            ' Blank values are replaced by the word empty so the error text shows which parameter
            ' was missing. _Od = "" and _Ile = "x" give "IsNumeric(_Od:=empty)=false or
            ' IsNumeric(_Ile:=x)=false".
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function

    ''' <summary>
    ''' Differs from JK_pobierz_liste_grup_towaru only in the fixed filter. Here TwG_GIDTyp must be
    ''' -16 as well, so the two methods return disjoint sets of CDN.TwrGrupy rows.
    ''' </summary>
    <WebMethod(Description:="(id:27) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_grup_towarow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(27, _KEY) = False Then 'Ograniczenie dostępu przez hasło
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            ' Same wrapping rule as in JK_pobierz_liste_grup_towaru: the fixed pair comes first
            ' and the caller's condition follows AND inside parentheses. A blank _Warunek leaves
            ' only the pair.
            _Warunek = " ( (TwG_GIDTyp = - 16) AND (TwG_GrOTyp = - 16) ) " & IIf(_Warunek.Trim <> "", " and ( " & _Warunek & " ) ", "")
            Return Pobierz_Liste("JK_pobierz_liste_grup_towarow", _KEY, Me, False, "CDN.TwrGrupy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
        End If
    End Function

    ''' <summary>
    ''' Reads CDN.TwrGrupyJezykObcy with no fixed filter. The caller's condition, columns and sort
    ''' are passed on trimmed and otherwise unchanged.
    ''' </summary>
    <WebMethod(Description:="(id:28) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_grup_towarow_jezyki(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(28, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Pobierz_Liste("JK_pobierz_liste_grup_towarow_jezyki", _KEY, Me, False, "CDN.TwrGrupyJezykObcy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
        End If
    End Function

    ''' <summary>
    ''' Reads CDN.TwrGrupyView with no fixed filter added. JK_pobierz_liste_grup_towarow, by
    ''' contrast, adds its type pair on the base table.
    ''' </summary>
    <WebMethod(Description:="(id:29) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_grup_towarow2(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(29, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Pobierz_Liste("JK_pobierz_liste_grup_towarow2", _KEY, Me, False, "CDN.TwrGrupyView", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
        End If
    End Function

#End Region

#Region "Towary - zdjęcia"
    ''' <summary>
    ''' Collects the codes of products that have linked binary data of type 4, optionally limited to
    ''' a list of product ids. It calls Zapisz_zdjecia for each code inside one Logowanie_Do_Optimy
    ''' / Wylogowanie_Z_Optimy pair and returns the joined results as the Zdjecia array.
    ''' </summary>
    <WebMethod(Description:="(id:30) Parametry: _Czy_Pobierac_z_Bazy As String <Tak/Nie>(par.wymagany), _TwrIDs As String, _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_zdjec_towarow(ByVal _Czy_Pobierac_z_Bazy As String, _TwrIDs As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(30, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            ' The call is logged before the session check, so calls rejected for an expired key
            ' are logged too.
            _writeFileLOG("JK_pobierz_liste_zdjec_towarow", Me)
            ' Only an active session for _KEY reaches the query. Otherwise the Else branch answers
            ' Sesja wygasła.
            If Czy_Sessja_Aktywna(_KEY, "JK_pobierz_liste_zdjec_towarow", True) Then
                Try ' Zabezpiecznie przed wyrzuceniem eksepszyn (exeption)
                    ' The id list is rebuilt from parsed integers, so only digits, minus signs and
                    ' commas reach the SQL IN clause. For example, " 12, 007 ,3" becomes "12,7,3".
                    ' An empty item, as in "1,,2", or a non-number fails TryParse, and the whole
                    ' call returns an error. A blank _TwrIDs skips this step and means no id
                    ' filter.
                    If _TwrIDs.Trim <> "" Then
                        Dim _Lista_ID As New List(Of String)
                        For Each _id As String In _TwrIDs.Split(","c)
                            Dim _liczba As Integer
                            If Not Integer.TryParse(_id.Trim, _liczba) Then Return Return_Blad("Niepoprawna lista _TwrIDs.")
                            _Lista_ID.Add(_liczba.ToString)
                        Next
                        _TwrIDs = String.Join(",", _Lista_ID)
                    End If
                    Dim _SELECT As String = "SELECT CDN.Towary.Twr_Kod"
                    _SELECT += " FROM CDN.Towary INNER JOIN CDN.DaneBinarneLinki ON CDN.Towary.Twr_TwrId = CDN.DaneBinarneLinki.DBL_TwrID INNER JOIN CDN.DaneBinarne ON CDN.DaneBinarneLinki.DBL_DabId = CDN.DaneBinarne.DAB_DABID"
                    ' With ids the clause reads "Twr_TwrID in (12,7,3) and
                    ' (CDN.DaneBinarneLinki.DBL_Typ = 4)"; without them only the DBL_Typ test
                    ' stays. GROUP BY Twr_Kod returns each product code once, even when several
                    ' binary records are linked to it.
                    _SELECT &= " WHERE  " & IIf(_TwrIDs.Trim <> "", " Twr_TwrID in (" & _TwrIDs & ") and ", "") & "   (CDN.DaneBinarneLinki.DBL_Typ = 4) GROUP BY CDN.Towary.Twr_Kod"
                    Dim _Tabela_RET As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(_SELECT, False)
                    ' Failure of the query is read from the shared _Last_Error field, not from the
                    ' returned table, and its text is returned to the caller unchanged.
                    If _Last_Error <> _Odp_OK Then
                        Return _Last_Error
                    Else
                        ' With no matching rows the method returns Brak rekordów. without logging
                        ' in at all.
                        If _Tabela_RET.Rows.Count > 0 Then
                            Dim _Lista_kodow_zdjec As New StringBuilder
                            ' Login happens once per call and only when there is work to do. Every
                            ' Zapisz_zdjecia call runs between this login and
                            ' Wylogowanie_Z_Optimy, and a login result other than _Odp_OK is
                            ' returned as the response.
                            Dim _ret As String = Logowanie_Do_Optimy("JK_pobierz_liste_zdjec_towarow", Me, _KEY)
                            If _ret = _Odp_OK Then
                                For Each _wiersz As DataRow In _Tabela_RET.Rows
                                    ' A comma goes before every item except the first, so three
                                    ' codes give "r1,r2,r3". Each Zapisz_zdjecia result is
                                    ' inserted verbatim, so it must already be a valid JSON array
                                    ' element.
                                    If _Lista_kodow_zdjec.Length > 0 Then _Lista_kodow_zdjec.Append(",")
                                    ' The flag is True only when _Czy_Pobierac_z_Bazy equals TAK
                                    ' after trimming and upper-casing. Tak, ' tak' and TAK pass;
                                    ' Nie, a blank value or any other text gives False.
                                    _Lista_kodow_zdjec.Append(Zapisz_zdjecia(CStr(_wiersz.Item("Twr_Kod")), Me, CBool(IIf(_Czy_Pobierac_z_Bazy.Trim.ToUpper = "TAK", True, False))))
                                Next
                                Wylogowanie_Z_Optimy(Me)
                            Else
                                Return _ret
                            End If
                            ' The accumulated list is wrapped as {"Zdjecia":[...]} and handed to
                            ' Return_OK_Tekst, which builds the success response.
                            Return Return_OK_Tekst("{""Zdjecia"":[" & _Lista_kodow_zdjec.ToString & "]}")
                        Else
                            Return Return_Blad("Brak rekordów.")
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception in the id parsing, query, login or image handling becomes an
                    ' error response carrying only its message.
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return Return_Blad("Sesja wygasła.")
            End If
        End If
    End Function
#End Region

#Region "Cenniki"
    ''' <summary>
    ''' Returns rows of CDN.DefCeny using the caller's columns, condition and sort, with no fixed
    ''' filter added.
    ''' </summary>
    <WebMethod(Description:="(id:31) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_cen(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(31, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Pobierz_Liste("JK_pobierz_liste_cen", _KEY, Me, False, "CDN.DefCeny", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
        End If
    End Function

    ''' <summary>
    ''' Same pass-through listing as JK_pobierz_liste_cen, but reading CDN.TwrCeny.
    ''' </summary>
    <WebMethod(Description:="(id:32) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_cen_towarow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(32, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Pobierz_Liste("JK_pobierz_liste_cen_towarow", _KEY, Me, False, "CDN.TwrCeny", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
        End If
    End Function

    ''' <summary>
    ''' Changes the prices of one product. _TwrID and _TwCNumer are converted with CInt and passed,
    ''' with the JSON body, to Towar_Ceny_Zmien, whose text is returned.
    ''' </summary>
    <WebMethod(Description:="(id:32) Parametry: _TwrID As String (par.wymagany), _TwCNumer As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Towar_Ceny_Zmien(ByVal _TwrID As String, ByVal _TwCNumer As String, ByVal _JSON As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(32, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Towar_Ceny_Zmien(CInt(_TwrID), CInt(_TwCNumer), _JSON, "JK_Towar_Ceny_Zmien", Me, _KEY)
        End If
    End Function

    ''' <summary>
    ''' Same call as JK_Towar_Ceny_Zmien, but as a Sub. It writes each result, including the gate
    ''' errors, straight to Context.Response instead of returning it as the web-method result, so
    ''' the client receives the JSON text itself.
    ''' </summary>
    <WebMethod(Description:="(id:32) Parametry: _TwrID As String (par.wymagany), _TwCNumer As String (par.wymagany), _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_Towar_Ceny_Zmien(ByVal _TwrID As String, ByVal _TwCNumer As String, ByVal _JSON As String, _KEY As String)
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
        ElseIf Sprawdz_upr_do_metody(32, _KEY) = False Then
            Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!"))
        Else
            Context.Response.Write(Towar_Ceny_Zmien(CInt(_TwrID), CInt(_TwCNumer), _JSON, "JK_JSON_Towar_Ceny_Zmien", Me, _KEY))
        End If
    End Sub
#End Region

#Region "Towar - receptury"
    ''' <summary>
    ''' Adds a recipe from a header JSON and an items JSON by delegating to Towar_Receptura_dodaj.
    ''' The permission check here is made with id 79.
    ''' </summary>
    <WebMethod(Description:="(id:32) Parametry: _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Towar_Receptura_dodaj(ByVal _JSON_Nag As String, ByVal _JSON_Elem As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(79, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Towar_Receptura_dodaj(_JSON_Nag, _JSON_Elem, "JK_Towar_Receptura_dodaj", Me, _KEY)
        End If
    End Function

    ''' <summary>
    ''' Lists recipe headers from CDN.ProdReceptury. It pairs with
    ''' JK_Towar_Receptury_Pozycje_pobierz_liste, which reads recipe components from
    ''' CDN.ProdSkladniki with the same pass-through arguments.
    ''' </summary>
    <WebMethod(Description:="(id:32) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Towar_Receptury_pobierz_liste(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(32, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Pobierz_Liste("JK_Towar_Receptury_pobierz_liste", _KEY, Me, False, "CDN.ProdReceptury", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
        End If
    End Function

    <WebMethod(Description:="(id:32) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Towar_Receptury_Pozycje_pobierz_liste(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(32, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Pobierz_Liste("JK_Towar_Receptury_Pozycje_pobierz_liste", _KEY, Me, False, "CDN.ProdSkladniki", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
        End If
    End Function

    ''' <summary>
    ''' _PdRId is typed Integer, so the web-service layer converts it before the body runs. The id
    ''' and the header JSON go to Towar_Receptura_Zmien, whose text is returned.
    ''' </summary>
    <WebMethod(Description:="(id:32) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Towar_Receptura_Zmien(ByVal _PdRId As Integer, ByVal _JSON_Nag As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(32, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Towar_Receptura_Zmien(_PdRId, _JSON_Nag, "JK_Towar_Receptura_Zmien", Me, _KEY)
        End If
    End Function

    ''' <summary>
    ''' Deletes the recipe with id _PdRId through Towar_Receptura_Usun, after the same read-only and
    ''' permission gates.
    ''' </summary>
    <WebMethod(Description:="(id:32) Parametry: _PdRId As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Towar_Receptura_Usun(ByVal _PdRId As Integer, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(32, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Towar_Receptura_Usun(_PdRId, "JK_Towar_Receptura_Usun", Me, _KEY)
        End If
    End Function


    ''' <summary>
    ''' Changes one recipe component, identified by _PdSId, with the data in _JSON_Elem through
    ''' Towar_Receptura_Pozycja_Zmien.
    ''' </summary>
    <WebMethod(Description:="(id:32) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Towar_Receptura_Pozycja_Zmien(ByVal _PdSId As Integer, ByVal _JSON_Elem As String, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(32, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Towar_Receptura_Pozycja_Zmien(_PdSId, _JSON_Elem, "JK_Towar_Receptura_Zmien", Me, _KEY)
        End If
    End Function


    ''' <summary>
    ''' Deletes one recipe component by _PdEId through Towar_Receptura_Pozycja_Usun. The integer id
    ''' is converted by the web-service layer before the call.
    ''' </summary>
    <WebMethod(Description:="(id:32) Parametry: _PdEId As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Towar_Receptura_Pozycja_Usun(ByVal _PdEId As Integer, _KEY As String) As String
        If My.MySettings.Default.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        ElseIf Sprawdz_upr_do_metody(32, _KEY) = False Then
            Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        Else
            Return Towar_Receptura_Pozycja_Usun(_PdEId, "JK_Towar_Receptura_Pozycja_Usun", Me, _KEY)
        End If
    End Function
#End Region

End Class
