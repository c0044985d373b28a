' Provides two helpers for HA warehouse documents in Optima. The first lists the deliveries
' available for a product in a warehouse as a JSON-style string. The second sets quantities on
' chosen deliveries of items in an existing buffered HA document and saves it. Both first call
' Logowanie_Do_Optimy and continue only when it returns _Odp_OK; otherwise they hand that result
' back unchanged. After a successful login, results are wrapped by Return_OK_Tekst or Return_Blad,
' and when _Wyloguj_Z_Optimy is True every exit path calls Wylogowanie_Z_Optimy. The listing works
' in its own session from Login.CreateSession, while the update edits and saves through the shared
' Sesja.
Imports System.Web
Imports System.Collections
Imports System.Web.Services
Imports CDNBase
Imports CDNHlmn
Imports CDNTwrb1
Imports CDNHeal
Imports System.Data.SqlClient
Imports System.Net.Json

Partial Module GenerujDokumenty


#Region "HA"

    'Pobiera liste dostaw dopuszczalnych na dany towar i magazyn 
    Public Function Pobierz_liste_dostaw_towaru(_TwrID As Integer, _MagID As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String, Optional _Wyloguj_Z_Optimy As Boolean = True) As String
        _writeFileLOG("pobierz_liste_dostaw_towaru(_TwrID :=" & _TwrID & ")", _form)
        Dim _Logowanie_Do_Optimy As String = GenerujDokumenty.Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Logowanie_Do_Optimy = _Odp_OK Then
            Dim AppSession As CDNBase.AdoSession = Nothing
            Try
                ' A separate session from Sesja; it is disposed before returning.
                AppSession = Login.CreateSession()
                Dim Towary As CDNTwrb1.Towary
                Dim Towar As CDNTwrb1.Towar
                Towary = AppSession.CreateObject("CDN.Towary")
                Towar = Towary.Item(" Twr_TwrID = " & _TwrID & " ")
                ' Only active products (Nieaktywny = 0) are listed; an archived product ends in
                ' the error returned below.
                If Towar.Nieaktywny = 0 Then
                    Dim Dokument As CDNHlmn.DokumentHaMag
                    Dim Dokumenty As CDNHlmn.DokumentyHaMag
                    Dokumenty = AppSession.CreateObject("CDN.DokumentyHaMag")
                    'Dokument PZ
                    Dokument = Dokumenty.AddNew
                    Dokument.DataDok = Now
                    Dokument.Rodzaj = 306000
                    Dokument.TypDokumentu = 306
                    Dokument.MagazynZrodlowyID = _MagID
                    Dim Element As CDNHlmn.ElementHaMag
                    Element = Dokument.Elementy.AddNew
                    Element.TowarID = Towar.ID
                    ' Element.Dostawy is read only after UstawDostawy has been called on the
                    ' element, the same order Ustaw_dostawy_pozycji_dokumentuHA follows.
                    Element.UstawDostawy()
                    Dim Dostawy As Object = Element.Dostawy
                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                    Dim Dostawa As CDNHlmn.DostawaElem
                    'JSON page:
                    '{"date":"2022-06-24", "MagID":65,"dostawy":[{TrSIdDost}, {Ilosc}, {Cecha1},{cecha1-wartosc},{cecha2},{cecha2-wartosc}],[{TrSIdDost}, {Ilosc}, {Cecha1},{cecha1-wartosc},{cecha2},{cecha2-wartosc},[{TrSIdDost}, {Ilosc}, {Cecha1},{cecha1-wartosc},{cecha2},{cecha2-wartosc}]
                    Dim JSON_STR As String = ""
                    ' Builds the header, e.g. a document dated 2022-06-24 in warehouse 65 gives
                    ' {"date":"2022-06-24", "MagID":65,"dostawy":[ with the "###0" format printing
                    ' the ID without grouping separators.
                    JSON_STR = "{""date"":""" & Format(Dokument.DataDok, "yyyy-MM-dd") & """, ""MagID"":" & Format(Dokument.MagazynZrodlowyID, "###0") & ",""dostawy"":["
                    Dim JSON_dostawy As String
                    JSON_dostawy = ""
                    Dim ij As Integer = 0
                    For Each Dostawa In Dostawy
                        ' The buffer is reset on each delivery and starts with a comma from the
                        ' second delivery on, so the arrays end up separated by commas.
                        JSON_dostawy = Microsoft.VisualBasic.IIf(ij > 0, ",", "")
                        ' Each delivery becomes an array of single-key objects; an available
                        ' quantity of 12,5 is formatted to four decimals and its comma turned into
                        ' a dot, giving "IloscDostepna":12.5000.
                        JSON_dostawy &= "[{""TrSIdDost"":" & Dostawa.TrSIdDost & "},{""IloscDostepna"":" & Format(Dostawa.IloscDostepna, "##########0.0000").Replace(",", ".") & "},{""JM"":""" & Dostawa.JM & """}"
                        ' The Trim check is true once the line above has run, so each feature pair
                        ' is comma-prefixed. Features are emitted only when their DeAId is
                        ' non-zero, and their formatted values also get commas replaced by dots.
                        If Dostawa.Cecha1_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha1"":""" & Dostawa.Cecha1_Kod & """},{""Wartosc1"":""" & Dostawa.Cecha1_WartoscSformatowana.Replace(",", ".") & """}"
                        If Dostawa.Cecha2_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha2"":""" & Dostawa.Cecha2_Kod & """},{""Wartosc2"":""" & Dostawa.Cecha2_WartoscSformatowana.Replace(",", ".") & """}"
                        If Dostawa.Cecha3_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha3"":""" & Dostawa.Cecha3_Kod & """},{""Wartosc3"":""" & Dostawa.Cecha3_WartoscSformatowana.Replace(",", ".") & """}"
                        If Dostawa.Cecha4_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha4"":""" & Dostawa.Cecha4_Kod & """},{""Wartosc4"":""" & Dostawa.Cecha4_WartoscSformatowana.Replace(",", ".") & """}"
                        If Dostawa.Cecha5_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha5"":""" & Dostawa.Cecha5_Kod & """},{""Wartosc5"":""" & Dostawa.Cecha5_WartoscSformatowana.Replace(",", ".") & """}"
                        If Dostawa.Cecha6_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha6"":""" & Dostawa.Cecha6_Kod & """},{""Wartosc6"":""" & Dostawa.Cecha6_WartoscSformatowana.Replace(",", ".") & """}"
                        If Dostawa.Cecha7_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha7"":""" & Dostawa.Cecha7_Kod & """},{""Wartosc7"":""" & Dostawa.Cecha7_WartoscSformatowana.Replace(",", ".") & """}"
                        If Dostawa.Cecha8_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha8"":""" & Dostawa.Cecha8_Kod & """},{""Wartosc8"":""" & Dostawa.Cecha8_WartoscSformatowana.Replace(",", ".") & """}"
                        If Dostawa.Cecha9_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha9"":""" & Dostawa.Cecha9_Kod & """},{""Wartosc9"":""" & Dostawa.Cecha9_WartoscSformatowana.Replace(",", ".") & """}"
                        If Dostawa.Cecha10_DeAId <> 0 Then JSON_dostawy &= Microsoft.VisualBasic.IIf(Microsoft.VisualBasic.Trim(JSON_dostawy) <> "", ",", "") & "{""Cecha10"":""" & Dostawa.Cecha10_Kod & """},{""Wartosc10"":""" & Dostawa.Cecha10_WartoscSformatowana.Replace(",", ".") & """}"
                        JSON_dostawy &= "]"
                        JSON_STR &= JSON_dostawy
                        ij += 1
                    Next
                    ' With no deliveries the result ends as "dostawy":[]}.
                    JSON_STR &= "]}"
                    AppSession.Dispose()
                    If _Wyloguj_Z_Optimy Then GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst(JSON_STR)
                Else
                    AppSession.Dispose()
                    If _Wyloguj_Z_Optimy Then GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("Towar jest Archiwalny!")
                End If
            Catch ex As Exception
                ' AppSession is still Nothing if CreateSession threw, hence the check before
                ' disposing.
                If AppSession IsNot Nothing Then AppSession.Dispose()
                If _Wyloguj_Z_Optimy Then GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try
        End If
        ' Reached only when login did not return _Odp_OK; no logout is attempted in that case.
        Return _Logowanie_Do_Optimy
    End Function

    'UstawDostawy, pozycji dokumentuHA
    '_JSON_Dostawy = [["TrE_TreId",4123],["TrSIdDost",57942],["Ilosc",1],["TrE_TreId",4123],["TrSIdDost",57942],["Ilosc",1]]
    Public Function Ustaw_dostawy_pozycji_dokumentuHA(_TrnID As String, _JSON_Dostawy As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String, Optional _Wyloguj_Z_Optimy As Boolean = True) As String
        _writeFileLOG("ustaw_dostawy_pozycji_dokumentuHA(_TrnID :=" & _TrnID.Trim & " ; _JSON_Dostawy:=" & _JSON_Dostawy.Trim & ")", _form)
        Dim _Logowanie_Do_Optimy As String = GenerujDokumenty.Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If _Logowanie_Do_Optimy = _Odp_OK Then
            Try
                Dim Dokumenty As CDNHlmn.DokumentyHaMag
                Dim Dokument As CDNHlmn.DokumentHaMag
                Dokumenty = Sesja.CreateObject("CDN.DokumentyHaMag")
                ' CLng on a non-numeric _TrnID throws, and the Catch block turns this into a
                ' Return_Blad result.
                Dokument = Dokumenty.Item(" Trn_TrnID = " & CLng(_TrnID.Trim) & " ")
                ' Deliveries can be changed only while the document is still in the buffer (Bufor
                ' = 1).
                If Dokument.Bufor <> 1 Then
                    If _Wyloguj_Z_Optimy Then GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("Dokument NIE jest w BUFORZE!")
                End If
                ' Only documents whose TypSubElementu is 2 are accepted; the error text names the
                ' other case as a reservation.
                If Dokument.TypSubElementu <> 2 Then
                    If _Wyloguj_Z_Optimy Then GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("Dokument NIE jest ustawiony jako POBRANIE tylko jako REZERWACJA!")
                End If
                'wypełniamy grid elementów
                Dim _Lista_Pol_JSON As ArrayList = dekoduj_dane(_JSON_Dostawy)
                Dim Elementy As Object = Dokument.Elementy
                Dim Element As CDNHlmn.ElementHaMag = Nothing
                Dim Dostawy As CDNBase.ClientCollectionClass = Nothing
                Dim Dostawa As CDNHlmn.DostawaElem = Nothing
                Dim FindDostawa As Boolean = False
                For Each _Pole_JSON In _Lista_Pol_JSON
                    ' Entries with a blank value are skipped entirely, so they neither select an
                    ' element nor change a quantity.
                    If Microsoft.VisualBasic.Trim(_Pole_JSON(2).ToString) <> "" Then
                        'na początku wskazujemy każdego ElementHaMag, a do niego ustawiamy dostawy poprzez ((ElementHaMag)Element).UstawDostawy()
                        'następnie Dostawy poprzez Dostawy = ((ElementHaMag)Element).Dostawy();
                        'w tym miejscu przeszukaniu  ustawia się ilość 
                        Select Case Microsoft.VisualBasic.Trim(_Pole_JSON(1).ToString).ToUpper
                            Case "TrE_TreId".ToUpper
                                ' Selecting an item recomputes its deliveries and clears
                                ' FindDostawa, so an Ilosc entry is applied only after a TrSIdDost
                                ' match inside this item.
                                Element = Elementy.item(" Tre_TreID = " & CLng(Microsoft.VisualBasic.Trim(_Pole_JSON(2).ToString)))
                                Element.UstawDostawy()
                                Dostawy = Element.Dostawy()
                                FindDostawa = False
                            Case "TrSIdDost".ToUpper
                                ' Needs a preceding TrE_TreId entry; without one Dostawy is
                                ' Nothing, Count throws, and the error is returned through the
                                ' Catch block. When no delivery matches, FindDostawa and Dostawa
                                ' keep their earlier values.
                                For i As Integer = 0 To Dostawy.Count - 1
                                    ' TrSIdDost is compared with the trimmed text value, relying
                                    ' on Visual Basic's late-bound conversion between the two.
                                    If Dostawy.item(i).TrSIdDost = Microsoft.VisualBasic.Trim(_Pole_JSON(2).ToString) Then
                                        Dostawa = Dostawy.item(i)
                                        FindDostawa = True
                                        Exit For
                                    End If
                                Next i
                            Case "Ilosc".ToUpper
                                If FindDostawa Then
                                    ' The dot is swapped for a comma before assignment, so an
                                    ' input of 1.5 is assigned as "1,5" and converted by the
                                    ' late-bound property setter.
                                    Dostawa.Ilosc = Microsoft.VisualBasic.Trim(_Pole_JSON(2).ToString).Replace(".", ",")
                                End If
                        End Select
                    End If
                Next
                ' Runs once after the loop and only on the item last selected by TrE_TreId. If the
                ' list selected none, Element is Nothing and the exception is returned as an
                ' error.
                Element.UsunDostawy()
                ' Persists all quantity changes made through Sesja in this call; nothing is saved
                ' if any earlier step threw.
                Sesja.Save()

                If _Wyloguj_Z_Optimy Then GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                ' On success the caller receives the document ID, e.g. {"TrN_TrNID":4123}.
                Return Return_OK_Tekst("{""TrN_TrNID"":" & Dokument.ID & "}")
            Catch ex As Exception
                If _Wyloguj_Z_Optimy Then GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try
        End If
        Return _Logowanie_Do_Optimy
    End Function

#End Region

End Module
