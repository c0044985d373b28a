Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml
Imports ADODB.DataTypeEnum
Imports System.Data
Imports ADODB

Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

#Region "CDN"

#Region "CDN.Towary"


#Region "JK_pobierz_liste_towarow_pagination"
    ''' <summary>
    ''' Serves read-only web methods that return rows from tables under the CDN schema as a JSON
    ''' string, or an error string built by Return_Blad. Each method first refuses to run when the
    ''' Tylko_Pobieranie_XML setting equals TAK. It then asks Sprawdz_upr_do_metody about its
    ''' numeric id with the caller's _KEY. The list methods pass a table name plus trimmed column,
    ''' condition and sort text to the shared Pobierz_Liste. The stock methods instead confirm the
    ''' session with Czy_Sessja_Aktywna, build their own SQL for each product's latest quantity row
    ''' per warehouse on or before a given date, run it through
    ''' Tabela_WykonajPolecenie_ExecuteReader_Local and turn the resulting table into a JSON array
    ''' by hand.
    ''' </summary>
    <WebMethod(Description:="(id:16) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_towarow_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        ' These two guards run in this order in every method, so while the setting is TAK a caller
        ' gets the same refusal whatever key it sends. The setting is trimmed and upper-cased
        ' before the comparison, so " tak " also matches.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(16, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' Both values arrive as strings and are tested with IsNumeric before CInt, so text such as
        ' "abc" is reported instead of being converted. IsNumeric also accepts forms like "10.6"
        ' or "1e3", which CInt turns into 11 and 1000.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Trim is called on _Kolumny, _Warunek and _Sortowanie before the call, so none of
            ' them may be Nothing. Here the converted _Od and _Ile fill the last two positions,
            ' where the other list methods pass 0, 0.
            Return Pobierz_Liste("JK_pobierz_liste_towarow_pagination", _KEY, Me, False, "cdn.towary", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            ' Blank values are replaced by the word empty only so the message shows something
            ' readable. For _Od "10" and _Ile " ", the reply text is IsNumeric(_Od:=10)=false or
            ' IsNumeric(_Ile:=empty)=false, which names both values even though only one failed.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region "JK_pobierz_liste_towarow"
    <WebMethod(Description:="(id:17) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_towarow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(17, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' Same Pobierz_Liste path as the paginated method, with 0 and 0 in the last two positions
        ' instead of converted paging values.
        Return Pobierz_Liste("JK_pobierz_liste_towarow", _KEY, Me, False, "cdn.towary", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function
#End Region

#Region "JK_pobierz_liste_definicji_atrybutow"
    <WebMethod(Description:="(id:20) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_definicji_atrybutow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(17, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' Same shape as the product list; only the method name and the table cdn.DefAtrybuty
        ' differ, and permission is asked with id 17.
        Return Pobierz_Liste("JK_pobierz_liste_definicji_atrybutow", _KEY, Me, False, "cdn.DefAtrybuty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function
#End Region

#Region "JK_pobierz_liste_towarow_eSklep"
    <WebMethod(Description:="(id:18) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_towarow_eSklep(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(18, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' Reads cdn.TwrESklep through Pobierz_Liste, with this method's own name passed first as
        ' with every list call here.
        Return Pobierz_Liste("JK_pobierz_liste_towarow_eSklep", _KEY, Me, False, "cdn.TwrESklep", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function
#End Region

#Region "JK_pobierz_jezyki_towarow"
    <WebMethod(Description:="(id:19) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_jezyki_towarow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(19, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' The table name is passed in the case written here, CDN.TwrJezykObcy, while the other
        ' calls use cdn in lower case.
        Return Pobierz_Liste("JK_pobierz_jezyki_towarow", _KEY, Me, False, "CDN.TwrJezykObcy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function
#End Region

#Region "JK_pobierz_liste_atrybutow_towarow"
    <WebMethod(Description:="(id:20) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_atrybutow_towarow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(20, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' Follows the list pattern for cdn.TwrAtrybuty; only id 20 and the table name set it
        ' apart.
        Return Pobierz_Liste("JK_pobierz_liste_atrybutow_towarow", _KEY, Me, False, "cdn.TwrAtrybuty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function
#End Region

#Region "JK_pobierz_liste_wartosci_atrybutu"
    <WebMethod(Description:="(id:21) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_wartosci_atrybutu(_ID_Atrybutu As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(21, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")
        ' An empty id is accepted and means no filter. Only a non-empty value must pass IsNumeric,
        ' because it is later pasted into the condition text.
        If _ID_Atrybutu.Trim <> "" And Not IsNumeric(_ID_Atrybutu.Trim) Then Return Return_Blad("IsNumeric(_ID_Atrybutu:=" & _ID_Atrybutu & ")=false")

        ' Columns are fixed to DAE_Lp and DAE_Wartosc and the sort is empty, so the caller
        ' controls only the filter. An id " 7 " becomes the condition DAE_DeAId = 7, while an
        ' empty id yields an empty condition.
        Return Pobierz_Liste("JK_pobierz_liste_wartosci_atrybutu", _KEY, Me, False, "cdn.DefAtrElem", "DAE_Lp, DAE_Wartosc", _
                             CStr(IIf(_ID_Atrybutu.Trim <> "", "DAE_DeAId = " & _ID_Atrybutu.Trim, "")), "", 0, 0)
    End Function
#End Region

#Region "JK_pobierz_liste_magazynow"
    <WebMethod(Description:="(id:22) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_magazynow(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(22, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' The list pattern again, reading CDN.Magazyny under permission id 22.
        Return Pobierz_Liste("JK_pobierz_liste_magazynow", _KEY, Me, False, "CDN.Magazyny", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0)
    End Function
#End Region

#Region "JK_pobierz_stan_towaru"
    <WebMethod(Description:="(id:23) Parametry: _Data As String (par.wymagany), _Twr_ID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_stan_towaru(_Data As String, _Twr_ID As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(23, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' The log line records the date and product id as received but writes *** in place of the
        ' key.
        _writeFileLOG("JK_pobierz_stan_towaru " & "(_Data=" & _Data & ", _Twr_ID =" & _Twr_ID & ", _KEY =***)", Me)

        'Sprawdzenie aktywności Sesji
        If Czy_Sessja_Aktywna(_KEY, "JK_pobierz_stan_towaru", My.Settings._CzySprawdzacSesje.Trim.ToUpper = "TAK") Then

            ' The Try covers building the SQL, running it and assembling the JSON. Any exception
            ' in those steps is logged and returned through Return_Blad with its message.
            Try

                Dim strSQL As String
                ' Available quantity is computed in SQL as TwI_Ilosc minus TwI_Rezerwacje, so 12
                ' on hand with 5 reserved gives TwI_Dostepne 7. Every column is aliased, and these
                ' alias names become the JSON keys below.
                strSQL = "SELECT  CDN.Towary.Twr_TwrId as Twr_TwrId, Magazyny.Mag_MagId as Mag_MagId, CDN.Towary.Twr_Kod as Twr_Kod, " & _
                    "CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS TwI_Dostepne, CDN.TwrIlosci.TwI_Ilosc as TwI_Ilosc, CDN.TwrIlosci.TwI_Braki as TwI_Braki, CDN.TwrIlosci.TwI_Rezerwacje as TwI_Rezerwacje, CDN.TwrIlosci.TwI_Zamowienia as TwI_Zamowienia, " & _
                    "Magazyny.Mag_Symbol as Mag_Symbol"
                ' The derived table OSTSTANY groups quantity rows by product and warehouse and
                ' keeps the latest TwI_Data not after the requested date. Joining back on all
                ' three keys picks that row. With rows on days 5, 10 and 20 and a cutoff of day
                ' 15, only the day-10 row survives. Single quotes in _Data are doubled so it stays
                ' one literal, and style 102 makes CONVERT read it as yyyy.mm.dd.
                strSQL = strSQL & " FROM CDN.TwrIlosci INNER JOIN (SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, " & _
                                                        "MAX(TwrIlosci_1.TwI_Data) AS OSTDATA" & _
                                                        " FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN" & _
                                                        " CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId" & _
                                                        " WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, '" & Replace(_Data, "'", "''") & "', 102))" & _
                                                        " GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND" & _
                                                        "  OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId INNER JOIN" & _
                                                        " CDN.Magazyny AS Magazyny ON Magazyny.Mag_MagId = CDN.TwrIlosci.TwI_MagId INNER JOIN" & _
                                                        " CDN.Towary ON CDN.TwrIlosci.TwI_TwrId = CDN.Towary.Twr_TwrId"
                ' The product id is appended unquoted, so it must pass IsNumeric before the WHERE
                ' clause is added. A value such as "abc" returns an error naming it and never
                ' reaches the query.
                If Not IsNumeric(_Twr_ID) Then Return Return_Blad("IsNumeric(_Twr_ID:=" & _Twr_ID & ")=false")
                strSQL = strSQL & " WHERE TwI_TwrId=" & _Twr_ID
                ' The outcome of the query is judged afterwards through _Last_Error, not through
                ' the returned table alone.
                Dim DT As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(strSQL, False)
                ' When _Last_Error differs from _Odp_OK, that text itself becomes the response,
                ' before DT is read.
                If _Last_Error <> _Odp_OK Then Return _Last_Error
                If DT.Rows.Count > 0 Then
                    Dim data As String = ""
                    For Each dr As DataRow In DT.Rows
                        ' A comma goes before every object except the first, decided by whether
                        ' data is still blank, so three rows give a,b,c with no trailing comma.
                        If data.Trim <> "" Then data = data & ","
                        Dim item As String = ""
                        For Each dc As DataColumn In DT.Columns
                            If item.Trim <> "" Then item = item & ","
                            ' Each value passes through JK_DBNull with an empty-string fallback
                            ' and then through JSON_Tekst, and is always wrapped in quotes. A
                            ' quantity of 12 is therefore sent as a quoted string, not as a JSON
                            ' number.
                            item = item & """" & dc.ColumnName & """" & ":" & """" & JSON_Tekst(JK_DBNull(dr(dc.ColumnName), "").ToString) & """"
                        Next
                        ' Each row becomes one object, so a product held in two warehouses gives
                        ' two objects in the array.
                        data = data & "{" & item & "}"
                    Next
                    ' The assembled object list is handed to Return_OK_tablica with 1 as its
                    ' second argument.
                    Return Return_OK_tablica(data, 1)
                Else
                    ' An empty result, such as an id with no quantity row on or before the date,
                    ' is reported as an error instead of an empty array.
                    Return Return_Blad("Brak rekordów.")
                End If

            Catch ex As Exception
                _writeFileLOG("JK_pobierz_stan_towaru" & " => Błąd (ex):" & ex.Message, Me)
                Return Return_Blad(ex.Message)
            End Try

        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function
#End Region

#Region "JK_pobierz_stan_towaru_by_Warunek"
    <WebMethod(Description:="(id:23) Parametry: _Data As String (par.wymagany), _Warunek As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_stan_towaru_by_Warunek(_Data As String, _Warunek As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(23, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' Unlike the id-based method, the caller's condition is written to the log as received.
        ' The log label and the name given to the session check reuse JK_pobierz_stan_towaru.
        _writeFileLOG("JK_pobierz_stan_towaru " & "(_Data=" & _Data & ", _Warunek =" & _Warunek & ", _KEY =***)", Me)

        'Sprawdzenie aktywności Sesji
        If Czy_Sessja_Aktywna(_KEY, "JK_pobierz_stan_towaru", My.Settings._CzySprawdzacSesje.Trim.ToUpper = "TAK") Then

            ' Same Try scope as the id-based method, so a malformed condition that makes the query
            ' throw ends in the Catch below.
            Try

                Dim strSQL As String
                ' The SELECT list matches the id-based method exactly, so both return objects with
                ' the same keys.
                strSQL = "SELECT  CDN.Towary.Twr_TwrId as Twr_TwrId, Magazyny.Mag_MagId as Mag_MagId, CDN.Towary.Twr_Kod as Twr_Kod, " & _
                    "CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS TwI_Dostepne, CDN.TwrIlosci.TwI_Ilosc as TwI_Ilosc, CDN.TwrIlosci.TwI_Braki as TwI_Braki, CDN.TwrIlosci.TwI_Rezerwacje as TwI_Rezerwacje, CDN.TwrIlosci.TwI_Zamowienia as TwI_Zamowienia, " & _
                    "Magazyny.Mag_Symbol as Mag_Symbol"
                strSQL = strSQL & " FROM CDN.TwrIlosci INNER JOIN (SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, " & _
                                                        "MAX(TwrIlosci_1.TwI_Data) AS OSTDATA" & _
                                                        " FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN" & _
                                                        " CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId" & _
                                                        " WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, '" & Replace(_Data, "'", "''") & "', 102))" & _
                                                        " GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND" & _
                                                        "  OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId INNER JOIN" & _
                                                        " CDN.Magazyny AS Magazyny ON Magazyny.Mag_MagId = CDN.TwrIlosci.TwI_MagId INNER JOIN" & _
                                                        " CDN.Towary ON CDN.TwrIlosci.TwI_TwrId = CDN.Towary.Twr_TwrId"
                ' _Warunek is appended after WHERE as given, so it must be a complete SQL
                ' condition over the joined tables, for example TwI_TwrId IN (5,6). An empty value
                ' leaves a bare WHERE and the query fails into the Catch.
                strSQL = strSQL & " WHERE " & _Warunek
                Dim DT As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(strSQL, False)
                ' As in the id-based method, a non-OK _Last_Error is returned directly as the
                ' response.
                If _Last_Error <> _Odp_OK Then Return _Last_Error
                If DT.Rows.Count > 0 Then
                    Dim data As String = ""
                    For Each dr As DataRow In DT.Rows
                        If data.Trim <> "" Then data = data & ","
                        Dim item As String = ""
                        For Each dc As DataColumn In DT.Columns
                            If item.Trim <> "" Then item = item & ","
                            ' Values are serialized exactly as in the id-based method: DBNull
                            ' falls back to an empty string and every value is quoted.
                            item = item & """" & dc.ColumnName & """" & ":" & """" & JSON_Tekst(JK_DBNull(dr(dc.ColumnName), "").ToString) & """"
                        Next
                        data = data & "{" & item & "}"
                    Next
                    Return Return_OK_tablica(data, 1)
                Else
                    ' Returned when the condition matches no latest-date row.
                    Return Return_Blad("Brak rekordów.")
                End If

            Catch ex As Exception
                _writeFileLOG("JK_pobierz_stan_towaru" & " => Błąd (ex):" & ex.Message, Me)
                Return Return_Blad(ex.Message)
            End Try

        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function
#End Region

    ''' <summary>
    ''' Narrows the same stock query to one product in one warehouse. It uses permission id 24, and
    ''' its own name is given to the session check.
    ''' </summary>
    <WebMethod(Description:="(id:24) Parametry: _Data As String (par.wymagany), _MAG_ID As String (par.wymagany), _Twr_ID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_stan_towaru_magazyn(_Data As String, _MAG_ID As String, _Twr_ID As String, ByVal _KEY As String) As String
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then Return Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!")
        If Not Sprawdz_upr_do_metody(24, _KEY) Then Return Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")

        ' Only the method name is logged here, without the date or ids.
        _writeFileLOG("JK_pobierz_stan_towaru_magazyn", Me)

        'Sprawdzenie aktywności Sesji
        If Czy_Sessja_Aktywna(_KEY, "JK_pobierz_stan_towaru_magazyn", My.Settings._CzySprawdzacSesje.Trim.ToUpper = "TAK") Then

            Try

                Dim strSQL As String
                ' The SELECT list repeats the other stock methods, so the JSON keys stay identical
                ' across all three.
                strSQL = "SELECT  CDN.Towary.Twr_TwrId as Twr_TwrId, Magazyny.Mag_MagId as Mag_MagId, CDN.Towary.Twr_Kod as Twr_Kod, " & _
                    "CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS TwI_Dostepne, CDN.TwrIlosci.TwI_Ilosc as TwI_Ilosc, CDN.TwrIlosci.TwI_Braki as TwI_Braki, CDN.TwrIlosci.TwI_Rezerwacje as TwI_Rezerwacje, " & _
                    " CDN.TwrIlosci.TwI_Zamowienia as TwI_Zamowienia, " & _
                    "Magazyny.Mag_Symbol as Mag_Symbol"
                ' Same OSTSTANY latest-row-per-warehouse logic as above, with _Data quote-doubled
                ' and read with style 102.
                strSQL = strSQL & " FROM CDN.TwrIlosci INNER JOIN (SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, " & _
                                                        "MAX(TwrIlosci_1.TwI_Data) AS OSTDATA" & _
                                                        " FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN" & _
                                                        " CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId" & _
                                                        " WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, '" & Replace(_Data, "'", "''") & "', 102))" & _
                                                        "  GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND" & _
                                                        " OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId INNER JOIN" & _
                                                        " CDN.Magazyny AS Magazyny ON Magazyny.Mag_MagId = CDN.TwrIlosci.TwI_MagId INNER JOIN" & _
                                                        " CDN.Towary ON CDN.TwrIlosci.TwI_TwrId = CDN.Towary.Twr_TwrId"
                ' Both ids are appended unquoted, so both must pass IsNumeric. The message lists
                ' both values whichever one failed, e.g. _Twr_ID 5 with _MAG_ID x.
                If Not IsNumeric(_Twr_ID) Or Not IsNumeric(_MAG_ID) Then Return Return_Blad("IsNumeric(_Twr_ID:=" & _Twr_ID & ")=false or IsNumeric(_MAG_ID:=" & _MAG_ID & ")=false")
                ' Mag_MagId here resolves to the outer Magazyny alias, because Magazyny_1 exists
                ' only inside OSTSTANY. The result is one row unless several quantity rows share
                ' the latest date.
                strSQL = strSQL & " WHERE TwI_TwrId=" & _Twr_ID & " and Mag_MagId=" & _MAG_ID
                Dim DT As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(strSQL, False)
                ' A non-OK _Last_Error is returned directly, before DT is read.
                If _Last_Error <> _Odp_OK Then Return _Last_Error
                If DT.Rows.Count > 0 Then
                    Dim data As String = ""
                    For Each dr As DataRow In DT.Rows
                        If data.Trim <> "" Then data = data & ","
                        Dim item As String = ""
                        For Each dc As DataColumn In DT.Columns
                            If item.Trim <> "" Then item = item & ","
                            item = item & """" & dc.ColumnName & """" & ":" & """" & JSON_Tekst(JK_DBNull(dr(dc.ColumnName), "").ToString) & """"
                        Next
                        ' Each matching row still becomes its own object, so ties on the latest
                        ' date show up as extra objects.
                        data = data & "{" & item & "}"
                    Next
                    Return Return_OK_tablica(data, 1)
                Else
                    ' Returned when the product has no quantity row in that warehouse on or before
                    ' the date.
                    Return Return_Blad("Brak rekordów.")
                End If

            Catch ex As Exception
                ' Exceptions here go straight to Return_Blad without a log entry, unlike the other
                ' two stock methods.
                Return Return_Blad(ex.Message)
            End Try

        Else
            ' Returned when Czy_Sessja_Aktywna reports the session as inactive; no query is built
            ' in that case.
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function


#End Region

#End Region

End Class
