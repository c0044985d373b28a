' Creates a correction document in the logged-in session for an existing trade document identified
' by _TrnID. It then fills the correction's header and the customs amounts of its elements from
' two decoded row lists, and returns a result string carrying the new document ID. Control runs in
' a fixed order: log in, create the correction and link it to the original, apply header rows,
' apply element rows, recalculate customs amounts, save, log out. Every exit after a successful
' login logs out first, and failures come back as text from Return_Blad rather than as exceptions.
#Region "Imports"
Imports System
Imports System.Collections
Imports System.Data.OleDb
Imports ADODB
Imports CDNHlmn
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Pliki
Imports MilaTia.Module1
Imports MilaTia.Module_JK_Tabele
Imports Microsoft
#End Region

Partial Module GenerujDokumenty


#Region "DOKUMENTY SPRZEDAZY - HANDLOWE"

#Region "KOREKTA GRANICZNA"

    ''' <summary>
    ''' When login does not give _Odp_OK, the login result itself is returned unchanged. Otherwise
    ''' the result is the text from Return_OK_Tekst or Return_Blad. _TrnID both finds the original
    ''' document and becomes the correction's OryginalID.
    ''' </summary>
    Public Function Dodaj_dokumentHA_KorektaGraniczna(_TrnID As Integer, _JSON_Nag As String, _JSON_Elem As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        ' The call and both inputs are logged before any session work, so the request is recorded
        ' even if login fails.
        _writeFileLOG("dodaj_dokumentHA_KorektaGraniczna(_TrnID:= " & _TrnID & " ; _JSON_Nag:=" & _JSON_Nag.Trim & " ; _JSON_Elem:=" & _JSON_Elem.Trim & ")", _form)

        Dim login = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

        Dim XL_Result As String

        If login = _Odp_OK Then

            Dim Dokument As CDNHlmn.DokumentHaMag
            Try
                Dim Dok As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                Dokument = Dok.AddNew

                ' The original is read from the same collection that produced the new document,
                ' filtered on trn_trnid; its Rodzaj decides the correction's Rodzaj below.
                Dim Dok_Orginal As CDNHlmn.DokumentHaMag = Dok.Item(" trn_trnid = " & _TrnID & " ")

                ' Only an original Rodzaj of 301004 maps to 301009; any other value gives 301008,
                ' while TypDokumentu is 301 in both branches.
                If Dok_Orginal.Rodzaj = 301004 Then
                    Dokument.Rodzaj = 301009
                    Dokument.TypDokumentu = 301
                Else
                    Dokument.Rodzaj = 301008
                    Dokument.TypDokumentu = 301
                End If
                Dokument.Korekta = 5
            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try

            Try
                ' Linking to the original has its own Try, so a failure here is recorded with the
                ' document's Rodzaj, NumerObcy and PodID before logout.
                Dokument.OryginalID = _TrnID
            Catch ex As Exception
                Tabela_Result(Dokument.Rodzaj, -1, -1, Dokument.NumerObcy, Dokument.PodID, "dodaj_dokumentHA_KorektaGraniczna ###### " & vbNewLine & ex.Message)
                Wylogowanie_Z_Optimy(_form)
                XL_Result = Return_Blad(ex.Message)
                Return XL_Result
            End Try

            Try

                Dim num As OP_KASBOLib.Numerator

                ' The numerator is taken before the header loop so that a trn_ddfid row can set
                ' its DefinicjaDokumentu.
                num = Dokument.Numerator

                Dim tablica_nag As ArrayList = dekoduj_dane(_JSON_Nag)

                ' Each decoded row is read by position: element 1 is the column name and element 2
                ' the value. Rows with a blank value are skipped, names matching no Case are
                ' ignored, and matching is case-insensitive because both sides are upper-cased.
                For Each row_nag In tablica_nag
                    If row_nag(2).ToString().Trim() <> "" Then
                        Select Case row_nag(1).ToString().Trim().ToUpper()

                            Case "trn_ddfid".ToUpper
                                ' Id values go through CInt, so "12" selects DDf_DDfID = 12 while
                                ' "12a" throws and ends in the outer Catch.
                                num.DefinicjaDokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_DDfID = " & CInt(row_nag(2).ToString().Trim()))

                            Case "TrN_Bufor".ToUpper
                                Dokument.Bufor = row_nag(2).ToString().Trim()

                            Case "TrN_DataDok".ToUpper
                                ' Dates and Termin are assigned as trimmed strings, leaving the
                                ' conversion to the target property.
                                Dokument.DataDok = row_nag(2).ToString().Trim()

                            Case "TrN_DataOpe".ToUpper
                                Dokument.DataSprzedazy = row_nag(2).ToString().Trim()

                            Case "TrN_DataWys".ToUpper
                                Dokument.DataWys = row_nag(2).ToString().Trim()

                            Case "TrN_FPlId".ToUpper
                                Dokument.FormaPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & CInt(row_nag(2).ToString().Trim()))

                            Case "TrN_Termin".ToUpper
                                Dokument.Termin = row_nag(2).ToString().Trim()

                            Case "TrN_PodID".ToUpper
                                Dokument.Podmiot = Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & CInt(row_nag(2).ToString().Trim()))

                            Case "TrN_PodNazwa1".ToUpper
                                Dokument.PodNazwa1 = row_nag(2).ToString().Trim()

                            Case "TrN_PodNazwa2".ToUpper
                                Dokument.PodNazwa2 = row_nag(2).ToString().Trim()

                            Case "TrN_PodNazwa3".ToUpper
                                Dokument.PodNazwa3 = row_nag(2).ToString().Trim()

                            Case "TrN_PodUlica".ToUpper
                                Dokument.PodAdres.Ulica = row_nag(2).ToString().Trim()

                            Case "TrN_PodNrDomu".ToUpper
                                Dokument.PodAdres.NrDomu = row_nag(2).ToString().Trim()

                            Case "TrN_PodNrLokalu".ToUpper
                                Dokument.PodAdres.NrLokalu = row_nag(2).ToString().Trim()

                            Case "TrN_PodMiasto".ToUpper
                                Dokument.PodAdres.Miasto = row_nag(2).ToString().Trim()

                            Case "TrN_PodKodPocztowy".ToUpper
                                Dokument.PodAdres.KodPocztowyZKreska = row_nag(2).ToString().Trim()

                            Case "TrN_PodAdres2".ToUpper
                                Dokument.PodAdres.Dodatkowe = row_nag(2).ToString().Trim()

                                'ADRESY DOSTAWY
                            Case "TrN_OdbID".ToUpper
                                ' Delivery recipient rows follow the same pattern as the Pod rows
                                ' above, writing to Odbiorca and OdbAdres.
                                Dokument.Odbiorca = Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & CInt(row_nag(2).ToString().Trim()))

                            Case "TrN_OdbNazwa1".ToUpper
                                Dokument.OdbNazwa1 = row_nag(2).ToString().Trim()

                            Case "TrN_OdbNazwa2".ToUpper
                                Dokument.OdbNazwa2 = row_nag(2).ToString().Trim()

                            Case "TrN_OdbNazwa3".ToUpper
                                Dokument.OdbNazwa3 = row_nag(2).ToString().Trim()

                            Case "TrN_OdbUlica".ToUpper
                                Dokument.OdbAdres.Ulica = row_nag(2).ToString().Trim()

                            Case "TrN_OdbNrDomu".ToUpper
                                Dokument.OdbAdres.NrDomu = row_nag(2).ToString().Trim()

                            Case "TrN_OdbNrLokalu".ToUpper
                                Dokument.OdbAdres.NrLokalu = row_nag(2).ToString().Trim()

                            Case "TrN_OdbMiasto".ToUpper
                                Dokument.OdbAdres.Miasto = row_nag(2).ToString().Trim()

                            Case "TrN_OdbKodPocztowy".ToUpper
                                Dokument.OdbAdres.KodPocztowyZKreska = row_nag(2).ToString().Trim()

                            Case "TrN_OdbAdres2".ToUpper
                                Dokument.OdbAdres.Dodatkowe = row_nag(2).ToString().Trim()

                            Case "TrN_Opis".ToUpper
                                Dokument.Uwagi = row_nag(2).ToString().Trim()

                            Case "TrN_NumerObcy".ToUpper
                                Dokument.NumerObcy = row_nag(2).ToString().Trim()

                            Case "Trn_KatID".ToUpper
                                Dokument.Kategoria = Sesja.CreateObject("CDN.Kategorie").Item("Kat_KatID = " & CInt(row_nag(2).ToString().Trim()))

                            Case "Trn_Kategoria".ToUpper
                                Dokument.KategoriaOpis = row_nag(2).ToString().Trim()
                        End Select

                    End If
                Next


                Dim tablica_elem As ArrayList = dekoduj_dane(_JSON_Elem)
                Dim Elemty As Object = Dokument.Elementy
                ' Elem, KwotaCelna and KwotyCelne carry state across loop iterations, so each
                ' value row acts on whatever the latest TrE_LpPow and amount-selecting rows chose.
                Dim Elem As CDNHlmn.ElementHaMag = Nothing
                Dim KwotaCelna As CDNHlmn.KwotaCelnaElement = Nothing
                Dim KwotyCelne As Object = Nothing

                ' Element rows are order-dependent. TrE_LpPow must come first because it picks the
                ' element and its customs amounts. A name or KCe_KCeId row must precede the value
                ' rows. Otherwise KwotaCelna is Nothing, or still holds the amount from an
                ' earlier element.
                For Each row_elem In tablica_elem
                    If row_elem(2).ToString().Trim() <> "" Then
                        Select Case row_elem(1).ToString().Trim().ToUpper()

                            Case "TrE_LpPow".ToUpper
                                ' Picks an element already present in the correction's Elementy by
                                ' its TrE_LpPow number and caches that element's customs-amount
                                ' collection for the selecting rows below.
                                Elem = Dokument.Elementy.Item(" TrE_LpPow = " & CInt(row_elem(2).ToString().Trim()) & " ")

                                KwotyCelne = Elem.TraElemKwotyCelne

                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                            Case "KwotaCelna_Nazwa".ToUpper
                                For Each rowKC As CDNHlmn.KwotaCelnaElement In KwotyCelne
                                    ' The row's own value is not compared; any non-blank value
                                    ' selects the amount whose name equals this fixed label,
                                    ' trimmed and case-insensitive. If none matches, KwotaCelna
                                    ' keeps its previous value.
                                    If rowKC.Nazwa.ToString.Trim.ToUpper = "Wartość akcyzy".ToUpper Then
                                        KwotaCelna = rowKC
                                        Exit For
                                    End If
                                Next

                            Case "KCe_KCeId".ToUpper
                                ' The id is resolved to a name through the local CDN.KwotyCelne
                                ' table, and the element's amounts are matched by that name.
                                ' Rows(0) needs the id to exist; otherwise the access throws into
                                ' the outer Catch.
                                Dim dtKCE = Module_JK_Tabele.Tabela_Select_Local("*", "CDN.KwotyCelne", "KCe_KCeId = " & CInt(row_elem(2).ToString().Trim()) & " ", "", False, 0, 0)

                                For Each rowKC As CDNHlmn.KwotaCelnaElement In KwotyCelne
                                    If rowKC.Nazwa.ToString.Trim.ToUpper = dtKCE.Rows(0)("KCe_Nazwa").ToString.Trim.ToUpper Then
                                        KwotaCelna = rowKC
                                        Exit For
                                    End If
                                Next

                            Case "KwotaCelna_Wartosc".ToUpper
                                ' The dot is replaced by a comma before CDbl, which parses with
                                ' the current culture, so "12.50" becomes "12,50" and reads as
                                ' 12.5 where the comma is the decimal separator.
                                KwotaCelna.WartoscPLN = CDbl(row_elem(2).ToString().Trim().Replace(".", ","))

                            Case "KwotaCelna_WplywNaPlatnosc".ToUpper
                                ' Parsed the same way as the value row above.
                                KwotaCelna.WplywNaPlatnosc = CDbl(row_elem(2).ToString().Trim().Replace(".", ","))

                            Case Else
                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                        End Select


                    End If
                Next

                ' Recalculation runs on every element only after all rows are applied, so it sees
                ' each amount set above.
                For Each elementDok As CDNHlmn.ElementHaMag In Dokument.Elementy
                    elementDok.PrzeliczKwotyCelne()
                Next

                ' Nothing is persisted until this save; an exception earlier skips it and goes
                ' straight to the Catch, which logs out.
                Sesja.Save()

                Wylogowanie_Z_Optimy(_form)
                ' Dokument.ID is read after Save and wrapped as JSON, for example
                ' {"TrN_TrNID":1234}, before Return_OK_Tekst formats the result.
                XL_Result = Return_OK_Tekst("{""TrN_TrNID"":" & Dokument.ID & "}")

            Catch ex As Exception

                ' Records whatever Rodzaj, NumerObcy and PodID the document had when the failure
                ' happened, then logs out and returns the error text.
                Tabela_Result(Dokument.Rodzaj, -1, -1, Dokument.NumerObcy, Dokument.PodID, "dodaj_dokumentHA_KorektaGraniczna ###### " & vbNewLine & ex.Message)
                Wylogowanie_Z_Optimy(_form)
                XL_Result = Return_Blad(ex.Message)

            End Try

        Else
            XL_Result = login
        End If

        ' The single exit for the header-and-element stage and for a failed login; the earlier
        ' stages return directly from their own Catch blocks.
        Return XL_Result

    End Function

#End Region

#End Region

End Module
