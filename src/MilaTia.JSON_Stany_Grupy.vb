Imports System.Web.Services
Imports ICSoft.COREDatabaseTypeProvider.My.Resources
Imports System.Xml
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Web
Imports MilaTia.JsonObject
Imports System.Net.Json
Imports ADODB
Imports IAIFormatExportKlienci
Imports System.String
Imports System.Data.SqlTypes
Imports SOLLAZO.Tools
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports IOPSQLLib.IOPObjects


Partial Public Class MilaTia
    Inherits System.Web.Services.WebService

#Region "PLUGIN - Stany towarów"
    ''' <summary>
    ''' Looks up the stock of one product in each warehouse as of a given date and writes it as a
    ''' JSON array straight into the HTTP response body. The Sub returns nothing to the web service
    ''' framework, so callers read the raw text that Context.Response.Write produces.
    ''' </summary>
    <WebMethod(Description:="(id:62) Parametry: _Data As String (par.wymagany), _Twr_ID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_stan_towaru(ByVal _Data As String, ByVal _Twr_ID As String, ByVal _KEY As String)
        ' The guards run in a fixed order: the XML-only setting, then the method permission, then
        ' logging, then the session check. When the setting equals "TAK" (after ToUpper and Trim),
        ' the method writes the error and leaves before the permission check or any logging.
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        ' The permission check passes the numeric id 62 with the caller's key.
        ' JK_JSON_pobierz_stan_towaru_by_Warunek passes the same id 62.
        If Not Sprawdz_upr_do_metody(62, _KEY) Then : Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub : End If
        _writeFileLOG("JK_JSON_pobierz_stan_towaru", Me)
        ' The third argument is True only when _CzySprawdzacSesje, trimmed and upper-cased, equals
        ' "TAK". Any other value, including an empty one, passes False.
        If Czy_Sessja_Aktywna(_KEY, "JK_JSON_pobierz_stan_towaru", (My.Settings._CzySprawdzacSesje.Trim.ToUpper = "TAK")) Then
            Try
                Dim query As String = ""
                ' TwI_Dostepne is computed in SQL as quantity minus reservations. For example,
                ' TwI_Ilosc 10 and TwI_Rezerwacje 3 give TwI_Dostepne 7, and it can go negative if
                ' reservations exceed the quantity.
                query = "SELECT  CDN.Towary.Twr_TwrId as Twr_TwrId, Magazyny.Mag_MagId as Mag_MagId, CDN.Towary.Twr_Kod as Twr_Kod, CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS TwI_Dostepne, CDN.TwrIlosci.TwI_Ilosc as TwI_Ilosc, CDN.TwrIlosci.TwI_Braki as TwI_Braki, CDN.TwrIlosci.TwI_Rezerwacje as TwI_Rezerwacje, CDN.TwrIlosci.TwI_Zamowienia as TwI_Zamowienia, Magazyny.Mag_Symbol as Mag_Symbol"
                ' For each product and warehouse pair, the derived table OSTSTANY finds the latest
                ' TwI_Data not later than _Data. Joining back on product, warehouse and that date
                ' keeps only the stock row valid on the requested day. Each single quote in _Data
                ' is doubled so the text stays inside its SQL string literal.
                query &= " FROM CDN.TwrIlosci INNER JOIN (SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, '" & Microsoft.VisualBasic.Strings.Replace(_Data, "'", "''") & "', 102)) GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND  OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Magazyny AS Magazyny ON Magazyny.Mag_MagId = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Towary ON CDN.TwrIlosci.TwI_TwrId = CDN.Towary.Twr_TwrId"
                ' Val reads the leading numeric part of the text and CLng rounds it to a whole
                ' number. "15abc" gives 15, "7.5" gives 8 (banker's rounding), and "abc" gives 0,
                ' so the filter becomes TwI_TwrId=0.
                query &= " WHERE TwI_TwrId=" & CLng(Val(_Twr_ID))

                Dim tablica As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(query, False)
                ' After writing _Last_Error the method does not exit. Execution continues to the
                ' row check, so any later output is appended to the same response body.
                If _Last_Error <> _Odp_OK Then : Context.Response.Write(_Last_Error) : End If

                ' An empty result is reported as the error "Brak rekordów.", not as an empty
                ' success array.
                If tablica.Rows.Count > 0 Then
                    Dim _Return_JSON As String = ""
                    For Each wiersz As DataRow In tablica.Rows
                        ' A comma is added before every row object except the first. The
                        ' accumulated text is blank only before the first row has been appended.
                        If _Return_JSON.Trim <> "" Then : _Return_JSON &= "," : End If

                        Dim _wartosc_JSON As String = ""

                        For Each kolumna As DataColumn In tablica.Columns
                            If _wartosc_JSON.Trim <> "" Then : _wartosc_JSON &= "," : End If
                            ' Every column is written as a quoted string, numbers included. Each
                            ' cell goes through JK_DBNull with an empty-string fallback and then
                            ' JSON_Tekst. A row with Twr_TwrId 5 and Twr_Kod ABC yields
                            ' "Twr_TwrId":"5","Twr_Kod":"ABC".
                            _wartosc_JSON &= """" & kolumna.ColumnName & """:""" & JSON_Tekst(JK_DBNull(wiersz(kolumna.ColumnName), "").ToString) & """"
                        Next

                        _Return_JSON &= "{" & _wartosc_JSON & "}"
                    Next
                    ' The comma-joined objects, without brackets, are handed to Return_OK_tablica
                    ' together with the fixed second argument 1.
                    Context.Response.Write(Return_OK_tablica(_Return_JSON, 1))
                Else
                    Context.Response.Write(Return_Blad("Brak rekordów."))
                End If
            Catch ex As Exception
                ' Any exception raised while building or running the query is reduced to its
                ' Message and written as an error JSON.
                Context.Response.Write(Return_Blad(ex.Message))
            End Try
        Else
            ' Reached when Czy_Sessja_Aktywna returns False for the key.
            Context.Response.Write(Return_Blad("Sesja wygasła."))
        End If
    End Sub

    ''' <summary>
    ''' Returns the same dated stock query as JK_JSON_pobierz_stan_towaru, but the caller supplies
    ''' the whole WHERE condition instead of a product id. The permission id is the same, 62.
    ''' </summary>
    <WebMethod(Description:="(id:62) Parametry: _Data As String (par.wymagany), _Warunek As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_stan_towaru_by_Warunek(ByVal _Data As String, ByVal _Warunek As String, ByVal _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(62, _KEY) Then : Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub : End If
        ' Logging and the session check both use the name "JK_JSON_pobierz_stan_towaru", so
        ' entries from this method carry the other method's label.
        _writeFileLOG("JK_JSON_pobierz_stan_towaru", Me)
        If Czy_Sessja_Aktywna(_KEY, "JK_JSON_pobierz_stan_towaru", (My.Settings._CzySprawdzacSesje.Trim.ToUpper = "TAK")) Then
            Try
                Dim query As String = ""
                query = "SELECT  CDN.Towary.Twr_TwrId as Twr_TwrId, Magazyny.Mag_MagId as Mag_MagId, CDN.Towary.Twr_Kod as Twr_Kod, CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS TwI_Dostepne, CDN.TwrIlosci.TwI_Ilosc as TwI_Ilosc, CDN.TwrIlosci.TwI_Braki as TwI_Braki, CDN.TwrIlosci.TwI_Rezerwacje as TwI_Rezerwacje, CDN.TwrIlosci.TwI_Zamowienia as TwI_Zamowienia, Magazyny.Mag_Symbol as Mag_Symbol"
                query &= " FROM CDN.TwrIlosci INNER JOIN (SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, '" & Microsoft.VisualBasic.Strings.Replace(_Data, "'", "''") & "', 102)) GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND  OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Magazyny AS Magazyny ON Magazyny.Mag_MagId = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Towary ON CDN.TwrIlosci.TwI_TwrId = CDN.Towary.Twr_TwrId"
                ' _Warunek is appended after WHERE without changes, so it must be a non-empty SQL
                ' condition over the joined columns. The aliases Twr_, Mag_ and TwI_ are the ones
                ' in scope here.
                query &= " WHERE " & _Warunek

                Dim tablica As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(query, False)
                If _Last_Error <> _Odp_OK Then : Context.Response.Write(_Last_Error) : End If

                If tablica.Rows.Count > 0 Then
                    Dim _Return_JSON As String = ""
                    For Each wiersz As DataRow In tablica.Rows
                        If _Return_JSON.Trim <> "" Then : _Return_JSON &= "," : End If

                        Dim _wartosc_JSON As String = ""

                        For Each kolumna As DataColumn In tablica.Columns
                            If _wartosc_JSON.Trim <> "" Then : _wartosc_JSON &= "," : End If
                            _wartosc_JSON &= """" & kolumna.ColumnName & """:""" & JSON_Tekst(JK_DBNull(wiersz(kolumna.ColumnName), "").ToString) & """"
                        Next

                        _Return_JSON &= "{" & _wartosc_JSON & "}"
                    Next
                    Context.Response.Write(Return_OK_tablica(_Return_JSON, 1))
                Else
                    Context.Response.Write(Return_Blad("Brak rekordów."))
                End If
            Catch ex As Exception
                Context.Response.Write(Return_Blad(ex.Message))
            End Try
        Else
            Context.Response.Write(Return_Blad("Sesja wygasła."))
        End If
    End Sub

    ''' <summary>
    ''' Dated stock for a single product in a single warehouse. It uses its own permission id 63 and
    ''' its own name for logging and the session check.
    ''' </summary>
    <WebMethod(Description:="(id:63) Parametry: _Data As String (par.wymagany), _MAG_ID As String (par.wymagany), _Twr_ID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_stan_towaru_magazyn(ByVal _Data As String, ByVal _MAG_ID As String, ByVal _Twr_ID As String, ByVal _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(63, _KEY) Then : Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub : End If
        _writeFileLOG("JK_JSON_pobierz_stan_towaru_magazyn", Me)
        If Czy_Sessja_Aktywna(_KEY, "JK_JSON_pobierz_stan_towaru_magazyn", (My.Settings._CzySprawdzacSesje.Trim.ToUpper = "TAK")) Then
            Try
                Dim query As String = ""
                query = "SELECT  CDN.Towary.Twr_TwrId as Twr_TwrId, Magazyny.Mag_MagId as Mag_MagId, CDN.Towary.Twr_Kod as Twr_Kod, CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS TwI_Dostepne, CDN.TwrIlosci.TwI_Ilosc as TwI_Ilosc, CDN.TwrIlosci.TwI_Braki as TwI_Braki, CDN.TwrIlosci.TwI_Rezerwacje as TwI_Rezerwacje,  CDN.TwrIlosci.TwI_Zamowienia as TwI_Zamowienia, Magazyny.Mag_Symbol as Mag_Symbol"
                query &= " FROM CDN.TwrIlosci INNER JOIN (SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, '" & Microsoft.VisualBasic.Strings.Replace(_Data, "'", "''") & "', 102))  GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND" & _
                 " OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Magazyny AS Magazyny ON Magazyny.Mag_MagId = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Towary ON CDN.TwrIlosci.TwI_TwrId = CDN.Towary.Twr_TwrId"
                ' Both ids go through Val and CLng in the same way as in
                ' JK_JSON_pobierz_stan_towaru. A non-numeric _MAG_ID therefore becomes 0 and no
                ' row can match.
                query &= " WHERE TwI_TwrId=" & CLng(Val(_Twr_ID)) & " and Mag_MagId=" & CLng(Val(_MAG_ID))

                Dim tablica As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(query, False)
                If _Last_Error <> _Odp_OK Then : Context.Response.Write(_Last_Error) : End If

                If tablica.Rows.Count > 0 Then
                    Dim _Return_JSON As String = ""
                    For Each wiersz As DataRow In tablica.Rows
                        If _Return_JSON.Trim <> "" Then : _Return_JSON &= "," : End If

                        Dim _wartosc_JSON As String = ""

                        For Each kolumna As DataColumn In tablica.Columns
                            If _wartosc_JSON.Trim <> "" Then : _wartosc_JSON &= "," : End If
                            _wartosc_JSON &= """" & kolumna.ColumnName & """:""" & JSON_Tekst(JK_DBNull(wiersz(kolumna.ColumnName), "").ToString) & """"
                        Next

                        _Return_JSON &= "{" & _wartosc_JSON & "}"
                    Next
                    Context.Response.Write(Return_OK_tablica(_Return_JSON, 1))
                Else
                    Context.Response.Write(Return_Blad("Brak rekordów."))
                End If
            Catch ex As Exception
                Context.Response.Write(Return_Blad(ex.Message))
            End Try
        Else
            Context.Response.Write(Return_Blad("Sesja wygasła."))
        End If
    End Sub

#End Region

#Region "GRUPY TOWARÓW"

    ''' <summary>
    ''' Lists rows of CDN.TwrGrupy through Pobierz_Liste. A fixed type filter is always combined
    ''' with any caller condition. Unlike the stock methods, the session handling happens inside
    ''' Pobierz_Liste, not here.
    ''' </summary>
    <WebMethod(Description:="(id:64) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_grup_towaru(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(64, _KEY) Then : Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub : End If
        ' The caller's condition is wrapped in its own parentheses and joined with AND, so an OR
        ' inside it cannot bypass the fixed filter. For example, "A=1 OR B=2" becomes "(
        ' (TwG_GIDTyp = 16) AND (TwG_GrOTyp = - 16) )  and ( A=1 OR B=2 )". A blank condition
        ' leaves only the fixed part.
        _Warunek = " ( (TwG_GIDTyp = 16) AND (TwG_GrOTyp = - 16) ) " & IIf(_Warunek.Trim <> "", " and ( " & _Warunek & " ) ", "")
        ' The non-paged listing methods pass 0 and 0 in the positions where the paged variants
        ' pass _Od and _Ile.
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_grup_towaru", _KEY, Me, False, "CDN.TwrGrupy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub


    ''' <summary>
    ''' Paged version of JK_JSON_pobierz_liste_grup_towaru with the same fixed filter. _Od and _Ile
    ''' arrive as text and are checked before anything else runs.
    ''' </summary>
    <WebMethod(Description:="(id:65) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_grup_towaru_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(65, _KEY) Then : Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub : End If

        ' IsNumeric accepts decimal text, and CInt then rounds it to the nearest even value at
        ' halves: "1.5" gives 2 and "2.5" gives 2. Numeric text outside the Integer range, such as
        ' "3000000000", passes IsNumeric but makes CInt throw OverflowException.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            _Warunek = " ( (TwG_GIDTyp = 16) AND (TwG_GrOTyp = - 16) ) " & IIf(_Warunek.Trim <> "", " and ( " & _Warunek & " ) ", "")
            Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_grup_towaru_pagination", _KEY, Me, False, "CDN.TwrGrupy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile)))
        Else
            ' Blank or whitespace-only values are replaced with "empty" only so the error text
            ' shows them. For example, _Od "" and _Ile "x" produce "IsNumeric(_Od:=empty)=false or
            ' IsNumeric(_Ile:=x)=false".
            If _Od.Trim = "" Then : _Od = "empty" : End If
            If _Ile.Trim = "" Then : _Ile = "empty" : End If

            Context.Response.Write(Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false"))
        End If
    End Sub

    ''' <summary>
    ''' Reads the same CDN.TwrGrupy table as JK_JSON_pobierz_liste_grup_towaru, but with a different
    ''' fixed filter and its own permission id 66.
    ''' </summary>
    <WebMethod(Description:="(id:66) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_grup_towarow(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(66, _KEY) Then : Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub : End If
        ' This fixed filter uses - 16 in both comparisons, whereas
        ' JK_JSON_pobierz_liste_grup_towaru uses 16 for TwG_GIDTyp. The caller's condition is
        ' wrapped in the same way.
        _Warunek = " ( (TwG_GIDTyp = - 16) AND (TwG_GrOTyp = - 16) ) " & IIf(_Warunek.Trim <> "", " and ( " & _Warunek & " ) ", "")
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_grup_towarow", _KEY, Me, False, "CDN.TwrGrupy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    <WebMethod(Description:="(id:67) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_grup_towarow_jezyki(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(67, _KEY) Then : Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub : End If
        ' No fixed filter is added here. The caller's columns, condition and sort are only trimmed
        ' and passed to Pobierz_Liste for CDN.TwrGrupyJezykObcy.
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_grup_towarow_jezyki", _KEY, Me, False, "CDN.TwrGrupyJezykObcy", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

    <WebMethod(Description:="(id:68) Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_pobierz_liste_grup_towarow2(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _KEY As String)
        If My.Settings.Tylko_Pobieranie_XML.ToUpper.Trim = "TAK" Then
            Context.Response.Write(Return_Blad("Włączono tylko pobieranie plików XML! Pozostałe funkcje NIE działają!"))
            Exit Sub
        End If
        If Not Sprawdz_upr_do_metody(68, _KEY) Then : Context.Response.Write(Return_Blad("Włączono ograniczenie dostępu do metod hasłem - wynik kontroli: Brak uprawnień do metody!")) : Exit Sub : End If
        ' Reads CDN.TwrGrupyView and adds no fixed filter, so the result depends entirely on the
        ' caller's condition.
        Context.Response.Write(Pobierz_Liste("JK_JSON_pobierz_liste_grup_towarow2", _KEY, Me, False, "CDN.TwrGrupyView", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, 0, 0))
    End Sub

#End Region

End Class
