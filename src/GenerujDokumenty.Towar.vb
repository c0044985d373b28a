' Provides Optima item (towar) operations: changing one price of an item, creating a new item from
' decoded JSON fields, adding an attribute to an item, and running the OSS VAT rate procedure for
' an item. Each function logs in with Logowanie_Do_Optimy using the key and then works through the
' shared Sesja object. It calls Sesja.Save where COM objects were changed, and logs out with
' Wylogowanie_Z_Optimy both on success and in the exception handler. It then returns text built by
' Return_OK_Tekst, Return_OK or Return_Blad. A failed login returns the login response unchanged
' and touches no data.
Imports System.Data.SqlClient
Imports ADODB
Imports CDNBase
Imports CDNHlmn
Imports CDNLib
Imports CDNTwrb1
Imports OP_KASBOLib
Imports IsolationLevel = System.Data.IsolationLevel

Partial Module GenerujDokumenty


#Region "Towary"

    ''' <summary>
    ''' Updates fields of the price row selected by TwC_TwCNumer on the item with Twr_TwrID equal to
    ''' _TwrId. Changes come from a decoded JSON list in which each entry holds the field name at
    ''' index 1 and the value at index 2. On success the response echoes both IDs, e.g.
    ''' {"_TwrId":15,"_TwCNumer":2}.
    ''' </summary>
    Function Towar_Ceny_Zmien(_TwrId As Integer, _TwCNumer As Integer, _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & "(_TwrId:=" & _TwrId & " ; _TwCNumer:=" & _TwCNumer & " ; _JSON:=" & _JSON.Trim & ")", _form)

        Dim _odp As String
        Dim _Odp_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Odp_Logowania = _Odp_OK Then
            Try
                Dim Towary As CDNTwrb1.Towary = Sesja.CreateObject("CDN.Towary")
                ' The item is located by a filter expression built from the integer ID, so no text
                ' from the caller reaches this filter.
                Dim Towar As CDNTwrb1.Towar = Towary.Item("Twr_TwrID = " & _TwrId)

                '---------------------------------------------------------------------
                Dim _jsonArray As System.Collections.ArrayList = Module1.dekoduj_dane(_JSON)

                '---------------------------------------------------------------------

                If Not IsNothing(_jsonArray) Then
                    ' The price row is fetched only when decoding produced a list. If dekoduj_dane
                    ' returns Nothing, nothing is changed, yet Sesja.Save still runs and an OK
                    ' response is returned.
                    Dim cena As CDNTwrb1.Cena = Towar.Ceny.Item(" TwC_TwCNumer = " & _TwCNumer)

                    For Each _pole In _jsonArray

                        ' Entries with a blank value are skipped, so a field cannot be cleared
                        ' through this call. Names are trimmed and upper-cased, so matching
                        ' ignores case. Unrecognised names are ignored, and when a name repeats,
                        ' the last entry wins.
                        If _pole.Item(2).ToString.Trim <> "" Then

                            Select Case _pole.Item(1).ToString.Trim.ToUpper
                                Case "TwC_Aktualizacja".ToUpper
                                    cena.Aktualizacja = _pole.Item(2).ToString.Trim

                                Case "TwC_Marza".ToUpper
                                    ' Dots become commas before assignment, e.g. "12.5" is passed
                                    ' as "12,5". MarzaWStu, Offset and Wartosc get the same
                                    ' treatment, while Aktualizacja and NazwaCeny are passed
                                    ' unchanged.
                                    cena.Marza = _pole.Item(2).ToString.Trim.Replace(".", ",")

                                Case "TwC_MarzaWStu".ToUpper
                                    cena.MarzaWStu = _pole.Item(2).ToString.Trim.Replace(".", ",")

                                Case "TwC_NazwaCeny".ToUpper
                                    cena.NazwaCeny = _pole.Item(2).ToString.Trim

                                Case "TwC_Offset".ToUpper
                                    cena.Offset = _pole.Item(2).ToString.Trim.Replace(".", ",")

                                Case "TwC_Wartosc".ToUpper
                                    cena.Wartosc = _pole.Item(2).ToString.Trim.Replace(".", ",")

                            End Select
                        End If
                    Next
                End If

                '---------------------------------------------------------------------

                Sesja.Save()

                ' Logging out happens here and again in the handler, so the Optima session is
                ' closed whether Save succeeded or threw.
                Wylogowanie_Z_Optimy(_form)
                _odp = Return_OK_Tekst("{""_TwrId"":" & _TwrId & ",""_TwCNumer"":" & _TwCNumer & "}")

            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                ' The exception message becomes the error response. If the exception comes before
                ' Sesja.Save, this function never calls Save.
                _odp = Module1.Return_Blad(ex.Message)
            End Try
        Else
            ' Any login answer other than _Odp_OK is passed back to the caller as it is.
            _odp = _Odp_Logowania
        End If

        Return _odp
    End Function

    ''' <summary>
    ''' Runs the stored procedure CDN.DodajUsunStawkiVatOSS for one item and returns that item's ID.
    ''' The item ID arrives as text.
    ''' </summary>
    Function Dodaj_Towar_dodaj_stawkiOSS(_TwrID As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        _writeFileLOG("dodaj_Towar(_TwrID:=" & _TwrID.Trim & ")", _form)

        Dim _odp As String
        Dim _Odp_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Odp_Logowania = _Odp_OK Then
            Try
                ' Integer.Parse throws on non-numeric or empty text; the Catch below turns that
                ' into a Return_Blad response. Only the parsed number is put into the filter and
                ' the SQL text.
                Dim twrIdLiczba As Integer = Integer.Parse(_TwrID.Trim)
                Dim Towary As CDNTwrb1.Towary = Sesja.CreateObject("CDN.Towary")
                Dim Towar As CDNTwrb1.Towar = Towary.Item(" Twr_TwrID = " & twrIdLiczba & " ")

                ' The item code is embedded as an SQL string literal with single quotes doubled,
                ' e.g. O'Neil becomes 'O''Neil'. The arguments are the ID, the code, 1, two empty
                ' strings and the two WS_Serwer settings. set nocount on suppresses row-count
                ' messages. The work is done by the procedure rather than through Sesja, so there
                ' is no Sesja.Save here.
                Module_JK_Tabele.Tabela_WykonajPolecenie_Local("set nocount on;exec [CDN].[DodajUsunStawkiVatOSS]  " & twrIdLiczba & ", '" & Towar.Kod.Replace("'", "''") & "', 1,'','','" & My.Settings.WS_Serwer & "','" & My.Settings.WS_Serwer_Konfiguracja & "' ;set nocount off;", False)

                Wylogowanie_Z_Optimy(_form)
                _odp = Return_OK_Tekst("{""Twr_TwrID"":" & Towar.ID & "}")
            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                _odp = Module1.Return_Blad(ex.Message)
            End Try
        Else
            _odp = _Odp_Logowania
        End If

        Return _odp
    End Function

    ''' <summary>
    ''' Creates a new item from a JSON list of name/value pairs, with the name at index 1 and the
    ''' value at index 2. It saves the item and returns the new Twr_TwrID.
    ''' </summary>
    Function Dodaj_Towar(_JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        _writeFileLOG("dodaj_Towar(_JSON:=" & _JSON.Trim & ")", _form)

        Dim _odp As String
        Dim _Odp_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Odp_Logowania = _Odp_OK Then
            Dim Towary As CDNTwrb1.Towary = Sesja.CreateObject("CDN.Towary")
            ' AddNew is called before the Try block, so an exception while creating these objects
            ' is not handled by the Catch below.
            Dim Towar As CDNTwrb1.Towar = Towary.AddNew()

            Try
                '---------------------------------------------------------------------
                Dim _jsonArray As System.Collections.ArrayList = Module1.dekoduj_dane(_JSON)

                '---------------------------------------------------------------------

                For Each _pole In _jsonArray

                    ' As with prices, blank values are skipped, names match without regard to
                    ' case, and a repeated name is overwritten by its last entry.
                    If _pole.Item(2).ToString.Trim <> "" Then

                        Select Case _pole.Item(1).ToString.Trim.ToUpper
                            Case "Twr_Kod".ToUpper
                                Towar.Kod = _pole.Item(2).ToString.Trim

                            Case "Twr_EdycjaOpisu".ToUpper
                                Towar.EdycjaOpisu = _pole.Item(2).ToString.Trim

                            Case "Twr_EdycjaNazwy".ToUpper
                                Towar.EdycjaNazwy = _pole.Item(2).ToString.Trim

                            Case "Twr_JMCalkowite".ToUpper
                                Towar.JMCalkowite = _pole.Item(2).ToString.Trim

                            Case "Twr_SplitPay".ToUpper
                                Towar.SplitPay = _pole.Item(2).ToString.Trim

                            Case "Twr_KV7ID".ToUpper
                                If _pole.Item(2).ToString.Trim <> "" Then
                                    ' The JPK_V7 code is turned into its ID by a query on
                                    ' CDN.KodyJPKV7, with quotes doubled. If no row matches,
                                    ' Rows(0) throws and the whole call ends with an error before
                                    ' the save.
                                    Dim TableKV7ID As DataTable = Module_JK_Tabele.Tabela_Select_Local("KV7_KV7ID", "CDN.KodyJPKV7", "KV7_Kod = '" & _pole.Item(2).ToString.Trim.Replace("'", "''") & "'", "", False, 0, 0)
                                    Towar.KV7ID = CInt(TableKV7ID.Rows(0).Item("KV7_KV7ID"))
                                End If

                            Case "Twr_KodDostawcy".ToUpper
                                Towar.KodDostawcy = _pole.Item(2).ToString.Trim

                            Case "Twr_EAN".ToUpper
                                Towar.EAN = _pole.Item(2).ToString.Trim

                            Case "Twr_NumerKat".ToUpper
                                Towar.NumerKat = _pole.Item(2).ToString.Trim

                            Case "Twr_TwGGIDNumer".ToUpper
                                Towar.TwGGIDNumer = _pole.Item(2).ToString.Trim

                            Case "Twr_Produkt".ToUpper
                                Towar.Produkt = _pole.Item(2).ToString.Trim

                            Case "Twr_Typ".ToUpper  '0 '<Option value="0">Towar</option><Option value="16">Usługa</option>
                                Towar.Typ = _pole.Item(2).ToString.Trim

                            Case "Twr_Nazwa".ToUpper
                                Towar.Nazwa = _pole.Item(2).ToString.Trim

                            Case "Twr_Opis".ToUpper
                                Towar.Opis = _pole.Item(2).ToString.Trim

                            Case "Twr_Stawka".ToUpper
                                ' A value of ZW or NP sets a zero rate with flag 1 or 4; any other
                                ' value is parsed as a number with flag 2. The sale and purchase
                                ' rate and flag are always set together. Example: "23" gives
                                ' Stawka 23 and Flaga 2, and "np" matches NP because the value is
                                ' upper-cased.
                                Select Case _pole.Item(2).ToString.Trim.ToUpper
                                    Case "ZW".ToUpper
                                        Towar.Stawka = 0
                                        Towar.StawkaZak = 0
                                        Towar.Flaga = 1 'Zwolniony</option><Option value="2">Opodatkowany</option><Option value="1">Zwolniony</option><Option value="4">Nie podlega</option>
                                        Towar.FlagaZak = 1
                                    Case "NP".ToUpper
                                        Towar.Stawka = 0
                                        Towar.StawkaZak = 0
                                        Towar.Flaga = 4 'Zwolniony</option><Option value="2">Opodatkowany</option><Option value="1">Zwolniony</option><Option value="4">Nie podlega</option>
                                        Towar.FlagaZak = 4
                                    Case Else
                                        ' CDbl parses with the current culture, so after the dot
                                        ' becomes a comma, "8.5" reads as 8.5 only where the comma
                                        ' is the decimal separator. Text that is not a number
                                        ' throws and ends the call with an error.
                                        Towar.Stawka = CDbl(_pole.Item(2).ToString.Trim.Replace(".", ","))
                                        Towar.StawkaZak = CDbl(_pole.Item(2).ToString.Trim.Replace(".", ","))
                                        Towar.Flaga = 2
                                        Towar.FlagaZak = 2
                                End Select


                            Case "Twr_JM".ToUpper
                                Towar.JM = _pole.Item(2).ToString.Trim
                            Case Else
                                ' Unrecognised field names land here and leave the item unchanged.
                                Dim tmp As Object = _pole.Item(2).ToString.Trim
                        End Select

                    End If


                Next

                '---------------------------------------------------------------------

                Sesja.Save()

                Wylogowanie_Z_Optimy(_form)
                ' The ID is read from the new item after Sesja.Save, e.g. {"Twr_TwrID":123}.
                _odp = Return_OK_Tekst("{""Twr_TwrID"":" & Towar.ID & "}")

            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                _odp = Module1.Return_Blad(ex.Message)
            End Try

        Else
            _odp = _Odp_Logowania
        End If
        Return _odp
    End Function

    ''' <summary>
    ''' Adds one attribute, chosen by its definition ID, to the item with the given Twr_TwrID, and
    ''' sets its value and three flags.
    ''' </summary>
    Function Dodaj_atrybutTWR(_Twr_TwrID As Integer, _DAt_DeAId As Integer, _DAt_WartoscTxt As String, _PrzenosicNaDostawy As String, _PrzenosicNaDokumenty As String, _Obowiazkowy As String, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        Dim _odp As String

        ' Session validity for _KEY is checked before logging in. An inactive session yields the
        ' "Sesja wygasła." error without any login.
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim _Odp_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp_Logowania = _Odp_OK Then
                Try
                    Dim towar As CDNTwrb1.Towar = Sesja.CreateObject("CDN.Towary").Item(" Twr_TwrID = " & _Twr_TwrID & " ")
                    Dim TwrAtrybut As CDNTwrb1.TwrAtrybutClass = towar.Atrybuty.AddNew

                    ' Both Kod and DeAID are copied from the definition record, so the new
                    ' attribute refers to the definition loaded by _DAt_DeAId.
                    Dim DefAtrybut As CDNTwrb1.DefAtrybutClass = Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & _DAt_DeAId & " ")

                    TwrAtrybut.Kod = DefAtrybut.Kod
                    TwrAtrybut.DeAID = DefAtrybut.ID
                    TwrAtrybut.Wartosc = _DAt_WartoscTxt
                    ' The three flag arguments arrive as strings, and any conversion happens when
                    ' they are assigned to the attribute properties.
                    TwrAtrybut.CzyObowiazkowyDostawy = _Obowiazkowy
                    TwrAtrybut.CzyPrzenosicNaDostawy = _PrzenosicNaDostawy
                    TwrAtrybut.CzyPrzenosic = _PrzenosicNaDokumenty

                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)
                    ' Success carries an empty payload, unlike the other functions, which return
                    ' IDs.
                    _odp = Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    _odp = Module1.Return_Blad(ex.Message)
                End Try
            Else
                _odp = _Odp_Logowania
            End If
        Else
            _odp = Module1.Return_Blad("Sesja wygasła.")
        End If

        Return _odp
    End Function

#End Region

End Module
