' Creates a warehouse "HA" document in Optima from two JSON strings: one holds header fields and
' the other holds item fields. Both strings are decoded by dekoduj_dane into lists whose entries
' carry a field name at index 1 and a value at index 2. The header is filled first, then the items
' are added, then the shared Sesja is saved. Any third-party KSeF subjects are attached after that
' save, followed by a second save. Logowanie_Do_Optimy must succeed before Sesja is used, and
' Wylogowanie_Z_Optimy is called on both the success and the error path.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web
Imports MilaTia.OptimaJKDB
Imports ADODB
Imports JK_Bibliotekax_4
Imports CDNHeal
Imports OP_KASBOLib
Imports System.Reflection
Imports System.Collections.Generic
Imports CDNHlmn

Partial Module GenerujDokumenty

#Region "Generowanie dokumentu HA Magazyn"
    ''' <summary>
    ''' Returns the result of Return_OK_Tekst with the new document ID on success, or the result of
    ''' Return_Blad with a message on any validation, login or processing failure.
    ''' </summary>
    Public Function Dodaj_dokumentHA(_JSON_Nag As String _
                                          , _JSON_Elem As String _
                                          , _Funkcja_Wolajaca As String _
                                          , _form As Object _
                                          , _KEY As String _
                                           ) As String

        ' The call is logged before any validation, so even rejected requests leave a trace of
        ' both JSON inputs.
        _writeFileLOG("dodaj_dokumentHA(_JSON_Nag:=" & _JSON_Nag.Trim & " ; _JSON_Elem:=" & _JSON_Elem.Trim & ")", _form)

        ' Parametry JSON_nagłówek i JSON_Elementy nie mogą być wartością pustą

        If _JSON_Nag.Trim = "" Then Return Return_Blad("Błąd! JSON_Nag nie może być pusty!")
        If _JSON_Elem.Trim = "" Then Return Return_Blad("Błąd! JSON_Elem nie może być pusty!")

        'Logowanie do Optimy -----------------------------------------------------------------------------------

        Dim odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        ' A failed login returns its own answer unchanged, and no document object is created.
        If odp <> _Odp_OK Then Return odp

        'Logowanie do Optimy -----------------------------------------------------------------------------------

        ' dodanie nagłówka:

        Dim Dok As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
        ' Nag is created outside the Try so the Catch block can still read its kind, foreign
        ' number and contractor when reporting an error.
        Dim Nag As CDNHlmn.DokumentHaMag = Dok.AddNew()

        Try

            Dim Lista_Pola_Nag As ArrayList = dekoduj_dane(_JSON_Nag)

            Dim Num As OP_KASBOLib.Numerator = Nag.Numerator
            ' The series and number are only collected during the loop and applied afterwards.
            ' This way they land on the numerator after trn_ddfid has set its definition, whatever
            ' the order of fields in the JSON.
            Dim _Nag_trn_numernr As String = ""
            Dim _Nag_trn_seriadokumentu As String = ""

            'KSeFPodmioty
            Dim KSeFPodmioty3_KntIDL As New List(Of Int32)
            Dim KSeFPodmioty3_RolaL As New List(Of Int32)

            ' Wypełnienie pól nagłówka:

            For Each Lista_Pola_Nag_Pozycja In Lista_Pola_Nag

                ' A field whose value is empty after trimming is skipped entirely, so the document
                ' keeps its default for that property.
                If Lista_Pola_Nag_Pozycja(2).ToString.Trim <> "" Then

                    ' Field names are matched case-insensitively because both the incoming name
                    ' and every Case label are upper-cased. A name that matches no Case is
                    ' silently ignored.
                    Select Case Lista_Pola_Nag_Pozycja(1).ToString.Trim.ToUpper

                        Case "TrN_Rodzaj".ToUpper : Nag.Rodzaj = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_TypDokumentu".ToUpper : Nag.TypDokumentu = Lista_Pola_Nag_Pozycja(2).ToString.Trim


                        Case "trn_ddfid".ToUpper ' Identyfikator wzorca numeracji 

                            ' The numbering definition is looked up by DDf_DDfID. For example, a
                            ' value of 5 builds the filter "DDf_DDfID = 5".
                            Num.DefinicjaDokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_DDfID = " & CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim))
                            oo()

                        Case "trn_numernr".ToUpper
                            _Nag_trn_numernr = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                            oo()

                        Case "trn_seriadokumentu".ToUpper
                            _Nag_trn_seriadokumentu = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                            oo()


                        Case "trn_OryginalID".ToUpper : Nag.OryginalID = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        ' Several JSON keys differ from the property they fill: TrN_DataOpe sets
                        ' DataSprzedazy, TrN_Opis sets Uwagi and TrN_TrSTyp sets TypSubElementu.
                        Case "tN_NumerPelnyPrw".ToUpper : Nag.NumerPelnyPrw = Lista_Pola_Nag_Pozycja(2).ToString.Trim

                        Case "TrN_BlokadaPlatnosci".ToUpper : Nag.BlokadaPlatnosci = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_Bufor".ToUpper : Nag.Bufor = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_DataDok".ToUpper : Nag.DataDok = CDate(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        Case "TrN_DataOpe".ToUpper : Nag.DataSprzedazy = CDate(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        Case "TrN_DataWys".ToUpper : Nag.DataWys = CDate(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        Case "TrN_TypNB".ToUpper : Nag.TypNB = CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        ' Payment form, contractors and categories are loaded as objects from
                        ' Sesja collections by numeric ID. CInt rejects a non-numeric value, and
                        ' that error ends in the Catch.
                        Case "TrN_FPlId".ToUpper : Nag.FormaPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim))
                        Case "TrN_Termin".ToUpper : Nag.Termin = CDate(Lista_Pola_Nag_Pozycja(2).ToString.Trim)

                        Case "TrN_PodID".ToUpper : Nag.Podmiot = Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim))
                        Case "TrN_PodNazwa1".ToUpper : Nag.PodNazwa1 = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_PodNazwa2".ToUpper : Nag.PodNazwa2 = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_PodNazwa3".ToUpper : Nag.PodNazwa3 = Lista_Pola_Nag_Pozycja(2).ToString.Trim

                        Case "KSeFPodmioty3_KntID".ToUpper, "TrN_KSeFPodmioty3_KntID".ToUpper
                            KSeFPodmioty3_KntIDL.Add(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        Case "KSeFPodmioty3_Rola".ToUpper, "Trn_KSeFPodmioty3_Rola".ToUpper
                            KSeFPodmioty3_RolaL.Add(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        Case "Trn_Finalny".ToUpper : Nag.Finalny = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "Trn_Export".ToUpper : Nag.Export = Lista_Pola_Nag_Pozycja(2).ToString.Trim


                        Case "TrN_PodUlica".ToUpper : Nag.PodAdres.Ulica = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_PodNrDomu".ToUpper : Nag.PodAdres.NrDomu = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_PodNrLokalu".ToUpper : Nag.PodAdres.NrLokalu = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_PodMiasto".ToUpper : Nag.PodAdres.Miasto = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_PodKodPocztowy".ToUpper : Nag.PodAdres.KodPocztowyZKreska = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_PodAdres2".ToUpper : Nag.PodAdres.Dodatkowe = Lista_Pola_Nag_Pozycja(2).ToString.Trim

                        Case "TrN_PodNipE".ToUpper : Nag.PodNipE = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_PodNipKraj".ToUpper : Nag.PodNipKraj = Lista_Pola_Nag_Pozycja(2).ToString.Trim


                        Case "TrN_OdbID".ToUpper : Nag.Odbiorca = Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim))
                        Case "TrN_OdbNazwa1".ToUpper : Nag.OdbNazwa1 = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_OdbNazwa2".ToUpper : Nag.OdbNazwa2 = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_OdbNazwa3".ToUpper : Nag.OdbNazwa3 = Lista_Pola_Nag_Pozycja(2).ToString.Trim

                        Case "TrN_OdbUlica".ToUpper : Nag.OdbAdres.Ulica = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_OdbNrDomu".ToUpper : Nag.OdbAdres.NrDomu = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_OdbNrLokalu".ToUpper : Nag.OdbAdres.NrLokalu = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_OdbMiasto".ToUpper : Nag.OdbAdres.Miasto = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_OdbKodPocztowy".ToUpper : Nag.OdbAdres.KodPocztowyZKreska = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_OdbAdres2".ToUpper : Nag.OdbAdres.Dodatkowe = Lista_Pola_Nag_Pozycja(2).ToString.Trim

                        Case "TrN_OdbNipE".ToUpper : Nag.OdbNipE = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_OdbNipKraj".ToUpper : Nag.OdbNipKraj = Lista_Pola_Nag_Pozycja(2).ToString.Trim


                        Case "TrN_TrSTyp".ToUpper : Nag.TypSubElementu = Lista_Pola_Nag_Pozycja(2).ToString.Trim

                        Case "TrN_PlatnikRachunekLp".ToUpper

                            ' Nag.Platnik must already be set when this field is reached. If
                            ' TrN_PlatnikID is supplied, it has to come earlier in the header list
                            ' than TrN_PlatnikRachunekLp or TrN_PlatnikRachunekNr.
                            Dim Plat_sch As CDNHeal.SchematPlatnosci = Nag.Platnik.SchematyPlatnosci("SPL_LiczbaPorz = " & CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim) & " ")

                            ' Both the bank account ID and its number come from the found payment
                            ' schema, so the two stay consistent with each other.
                            Nag.PlatnikRachunekLp = Plat_sch.ID
                            Nag.PlatnikRachunekNr = Plat_sch.RachunekNr

                            oo()

                        Case "TrN_PlatnikRachunekNr".ToUpper

                            ' Single quotes in the account number are doubled so the value stays a
                            ' single literal inside the filter string.
                            Dim Plat_sch As CDNHeal.SchematPlatnosci = Nag.Platnik.SchematyPlatnosci("SPL_RachunekNr0 = '" & Lista_Pola_Nag_Pozycja(2).ToString.Trim.Replace("'", "''") & "' ")

                            Nag.PlatnikRachunekLp = Plat_sch.ID
                            Nag.PlatnikRachunekNr = Plat_sch.RachunekNr

                        Case "TrN_PlatnikID".ToUpper : Nag.Platnik = Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim))


                        Case "TrN_MagZrdId".ToUpper : Nag.MagazynZrodlowyID = CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        Case "TrN_MagDocId".ToUpper : Nag.MagazynDocelowyID = CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        Case "TrN_Waluta".ToUpper : Nag.WalutaSymbol = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_KursNumer".ToUpper : Nag.NumerKursu = CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        Case "TrN_KursL".ToUpper : Nag.KursL = CDbl(Lista_Pola_Nag_Pozycja(2).ToString.Trim)
                        Case "TrN_OdbTelefon".ToUpper : Nag.OdbTelefon = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_OdbEmail".ToUpper : Nag.OdbEmail = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_Opis".ToUpper : Nag.Uwagi = Lista_Pola_Nag_Pozycja(2).ToString.Trim
                        Case "TrN_NumerObcy".ToUpper : Nag.NumerObcy = Lista_Pola_Nag_Pozycja(2).ToString.Trim

                        Case "Trn_KatID".ToUpper : Nag.Kategoria = Sesja.CreateObject("CDN.Kategorie").Item("Kat_KatID = " & CInt(Lista_Pola_Nag_Pozycja(2).ToString.Trim))
                        Case "Trn_Kategoria".ToUpper : Nag.KategoriaOpis = Lista_Pola_Nag_Pozycja(2).ToString.Trim

                    End Select
                End If
            Next

            ' The series is applied upper-cased. For example, "fv" becomes "FV".
            If _Nag_trn_seriadokumentu.Trim <> "" Then Num.Rejestr = _Nag_trn_seriadokumentu.ToUpper
            If _Nag_trn_numernr.Trim <> "" Then Num.NumerNr = _Nag_trn_numernr


            '___________________________________________________________________________________________________

            ' dodanie elementów:

            Dim Lista_Pola_Elem As ArrayList = dekoduj_dane(_JSON_Elem)

            ' If the item JSON decodes to Nothing, no items are added, but the header is still
            ' saved below.
            If Not IsNothing(Lista_Pola_Elem) Then

                Dim Nag_Elementy As Object = Nag.Elementy
                Dim pozycja As ElementHaMag = Nothing

                ' Each item starts with TrE_TwrKod or TrE_TwrId, which creates a new position. All
                ' later item fields apply to the most recently created position, so within each
                ' item the product key must precede its other fields.
                For Each Lista_Pola_Elem_Pozycja In Lista_Pola_Elem

                    If Lista_Pola_Elem_Pozycja(2).ToString.Trim <> "" Then

                        Select Case Lista_Pola_Elem_Pozycja(1).ToString.Trim.ToUpper
                            Case "TrE_TwrKod".ToUpper : pozycja = Nag_Elementy.AddNew() : pozycja.TowarKod = Lista_Pola_Elem_Pozycja(2).ToString.Trim
                            Case "TrE_TwrId".ToUpper : pozycja = Nag_Elementy.AddNew() : pozycja.TowarID = Lista_Pola_Elem_Pozycja(2).ToString.Trim

                            ' Dots become commas before the value is assigned. For example, a
                            ' quantity of "2.5" is passed as "2,5", matching a comma decimal
                            ' separator.
                            Case "TrE_IloscJM".ToUpper : pozycja.IloscJM = Lista_Pola_Elem_Pozycja(2).ToString.Trim.Replace(".", ",")
                            Case "TrE_Jm".ToUpper : pozycja.JM = Lista_Pola_Elem_Pozycja(2).ToString.Trim
                            Case "TrE_MagId".ToUpper : pozycja.MagID = Lista_Pola_Elem_Pozycja(2).ToString.Trim
                            Case "TrE_Cena0WD".ToUpper : pozycja.Cena0 = Lista_Pola_Elem_Pozycja(2).ToString.Trim.Replace(".", ",")

                            Case "TrE_CenaWWD".ToUpper : pozycja.CenaWWD = Lista_Pola_Elem_Pozycja(2).ToString.Trim.Replace(".", ",")
                            Case "TrE_Rabat".ToUpper : pozycja.Rabat = Lista_Pola_Elem_Pozycja(2).ToString.Trim.Replace(".", ",")

                            ' The product name is set through UstawNazweTowaru rather than by
                            ' assigning a property.
                            Case "TrE_TwrNazwa".ToUpper : pozycja.UstawNazweTowaru(Lista_Pola_Elem_Pozycja(2).ToString.Trim)
                            Case "TrE_TwrOpis".ToUpper : pozycja.TowarOpis = Lista_Pola_Elem_Pozycja(2).ToString.Trim

                            Case "Tre_KatID".ToUpper : pozycja.Kategoria = Sesja.CreateObject("CDN.Kategorie").Item("Kat_KatID = " & CInt(Lista_Pola_Elem_Pozycja(2).ToString.Trim))
                            Case "Tre_Kategoria".ToUpper : pozycja.KategoriaOpis = Lista_Pola_Elem_Pozycja(2).ToString.Trim

                            Case "Tre_Stawka".ToUpper                                            'np. ZW, 8, 23
                                ' "ZW" maps to rate 0 with Flaga 1, and "NP" maps to rate 0 with
                                ' Flaga 4. Any other value is parsed as a number with Flaga 2. For
                                ' example, "23" gives rate 23 with flag 2, and "8.5" becomes
                                ' "8,5", which parses as 8.5 where the culture uses a comma
                                ' decimal separator.
                                If Lista_Pola_Elem_Pozycja(2).ToString.Trim.ToUpper = "ZW".ToUpper Then
                                    pozycja.Stawka = 0
                                    pozycja.Flaga = 1
                                ElseIf Lista_Pola_Elem_Pozycja(2).ToString.Trim.ToUpper = "NP".ToUpper Then
                                    pozycja.Stawka = 0
                                    pozycja.Flaga = 4
                                Else
                                    pozycja.Stawka = CDbl(Lista_Pola_Elem_Pozycja(2).ToString.Trim.Replace(".", ","))
                                    pozycja.Flaga = 2
                                End If

                        End Select

                    End If
                Next

            End If

            ' The first save persists the header and all positions. Any exception here, such as a
            ' failed validation, goes to the Catch.
            Sesja.Save()

            ' KSeF subjects are added only after the first save, with a second save for them. Each
            ' subject gets PodmiotTyp 1, the contractor ID and the role at the same index. The
            ' role list therefore needs at least as many entries as the ID list.
            If Not IsNothing(KSeFPodmioty3_KntIDL) Then
                If KSeFPodmioty3_KntIDL.Count > 0 Then
                    For idx As Integer = 0 To KSeFPodmioty3_KntIDL.Count - 1
                        Dim KSeFPodmiot3 As KSeFPodmiot3Class = Nag.KSeFPodmioty3.AddNew()
                        KSeFPodmiot3.PodmiotTyp = 1
                        KSeFPodmiot3.PodmiotId = KSeFPodmioty3_KntIDL(idx)
                        KSeFPodmiot3.RolaPodmiotu = KSeFPodmioty3_RolaL(idx)
                        oo()
                    Next
                    Sesja.Save()
                End If
            End If

            'Wylogowanie z optimy -----------------------------------------------------------------------------------
            Wylogowanie_Z_Optimy(_form)
            'Wylogowanie z optimy -----------------------------------------------------------------------------------

            Return Return_OK_Tekst("{""TrN_TrNID"":" & Nag.ID & "}")

        Catch ex As Exception
            ' The failure is recorded with -1 for both numeric identifiers and -1 for the
            ' contractor when no Podmiot was set. The exception message is prefixed with the
            ' method name.
            Tabela_Result(Nag.Rodzaj, -1, -1, Nag.NumerObcy, If(Nag.Podmiot Is Nothing, -1, Nag.Podmiot.ID), "dodaj_dokumentHA ###### " & vbNewLine & ex.Message)

            ' Logout runs before the error is returned, matching the success path.
            Wylogowanie_Z_Optimy(_form)

            Return Return_Blad(ex.Message)
        End Try

    End Function

#End Region

End Module
