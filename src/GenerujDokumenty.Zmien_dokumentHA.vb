' Edits an existing document header, or one of its line items, through a COM session. The changes
' come as field-name/value pairs decoded from a JSON string. Both functions run the same sequence:
' write a log entry, log on through Logowanie_Do_Optimy, load the document by its TrN ID, apply
' each non-blank pair whose name matches a known field, call Sesja.Save, log off, and return the
' document ID wrapped by Return_OK_Tekst. Any exception after a successful logon is reported
' through Return_Blad, with Wylogowanie_Z_Optimy called first, so every path that logged on also
' logs off. Line items are changed only while the document's Bufor flag is 1.
Imports System.Web.Services
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports CDNBase

Partial Module GenerujDokumenty


    ''' <summary>
    ''' Applies header changes to the document whose TrN ID is _TrnID. _Funkcja_Wolajaca and _KEY
    ''' are used only by the logon, and _form is passed to logging, logon and logoff. The result is
    ''' the text from Return_OK_Tekst or Return_Blad, or the logon result unchanged.
    ''' </summary>
    Function Zmien_dokumentHA(ByVal _TrnID As String, ByVal _JSON_Nag As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String

        _writeFileLOG("dodaj_dokumentHA(_TrnID:= " & _TrnID & " ; _JSON_Nag:=" & _JSON_Nag.Trim & " )", _form)

        Dim _Logowanie_Do_Optimy As String = ""
        ' Any result other than _Odp_OK is returned as it is in the Else branch, and
        ' Wylogowanie_Z_Optimy is not called on that path.
        _Logowanie_Do_Optimy = Global.MilaTia.Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

        If _Logowanie_Do_Optimy = _Odp_OK Then
            Try

                Dim _P_DokumentHaMag As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                ' CInt throws on a non-numeric ID such as "12a", and the Catch then reports it
                ' through Return_Blad; the filter text selects on Trn_TrnID.
                Dim _DokumentHaMag As CDNHlmn.DokumentHaMag = _P_DokumentHaMag.Item(" Trn_TrnID = " & CInt(_TrnID) & " ")

                Dim _JSON As ArrayList
                ' dekoduj_dane yields rows in which index 1 holds the field name and index 2 the
                ' value; no other index is read here.
                _JSON = dekoduj_dane(_JSON_Nag)

                Dim _Numerator As OP_KASBOLib.Numerator
                _Numerator = _DokumentHaMag.Numerator
                ' The current number is kept as the default, so the numerator keeps its value when
                ' no trn_numernr pair arrives.
                Dim _TrN_NumerNr As String = _Numerator.NumerNr

                'Uzupełnienie numeratora
                For Each _JSON_Kol As Object In _JSON
                    ' Blank values are skipped, so this function cannot set a field to an empty
                    ' string.
                    If _JSON_Kol(2).ToString.Trim <> "" Then
                        ' Names are trimmed and upper-cased, then compared with upper-cased
                        ' constants, so " trn_bufor" matches TrN_Bufor. Unknown names match no
                        ' case and are ignored, and if a name repeats, the last non-blank value
                        ' wins.
                        Select Case _JSON_Kol(1).ToString.Trim.ToUpper
                            Case "TrN_Rodzaj".ToUpper : _DokumentHaMag.Rodzaj = _JSON_Kol(2).ToString.Trim
                            Case "TrN_TypDokumentu".ToUpper : _DokumentHaMag.TypDokumentu = _JSON_Kol(2).ToString.Trim

                            Case "TrN_Bufor".ToUpper : _DokumentHaMag.Bufor = _JSON_Kol(2).ToString.Trim
                            Case "TrN_DataDok".ToUpper : _DokumentHaMag.DataDok = _JSON_Kol(2).ToString.Trim
                            Case "TrN_DataOpe".ToUpper : _DokumentHaMag.DataSprzedazy = _JSON_Kol(2).ToString.Trim
                            Case "TrN_DataWys".ToUpper : _DokumentHaMag.DataWys = _JSON_Kol(2).ToString.Trim
                            ' The number is only held here and is written to the numerator after
                            ' the loop.
                            Case "trn_numernr".ToUpper : _TrN_NumerNr = _JSON_Kol(2).ToString.Trim
                            Case "TrN_TypNB".ToUpper : _DokumentHaMag.TypNB = _JSON_Kol(2).ToString.Trim
                            ' The ID is turned into a payment-form object by a lookup on a newly
                            ' created FormyPlatnosci collection; a non-integer value makes CInt
                            ' throw.
                            Case "TrN_FPlId".ToUpper : _DokumentHaMag.FormaPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & CInt(_JSON_Kol(2).ToString.Trim))
                            Case "TrN_Termin".ToUpper : _DokumentHaMag.Termin = _JSON_Kol(2).ToString.Trim

                            ' Contractor IDs are resolved through a new Kontrahenci lookup by
                            ' KnT_KnTID, and the recipient below is resolved the same way.
                            Case "TrN_PodID".ToUpper : _DokumentHaMag.Podmiot = Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & CInt(_JSON_Kol(2).ToString.Trim))
                            Case "TrN_PodNazwa1".ToUpper : _DokumentHaMag.PodNazwa1 = _JSON_Kol(2).ToString.Trim
                            Case "TrN_PodNazwa2".ToUpper : _DokumentHaMag.PodNazwa2 = _JSON_Kol(2).ToString.Trim
                            Case "TrN_PodNazwa3".ToUpper : _DokumentHaMag.PodNazwa3 = _JSON_Kol(2).ToString.Trim

                            ' Address parts are written one by one onto the PodAdres sub-object,
                            ' so a request can change the street without touching the town.
                            Case "TrN_PodUlica".ToUpper : _DokumentHaMag.PodAdres.Ulica = _JSON_Kol(2).ToString.Trim
                            Case "TrN_PodNrDomu".ToUpper : _DokumentHaMag.PodAdres.NrDomu = _JSON_Kol(2).ToString.Trim
                            Case "TrN_PodNrLokalu".ToUpper : _DokumentHaMag.PodAdres.NrLokalu = _JSON_Kol(2).ToString.Trim
                            Case "TrN_PodMiasto".ToUpper : _DokumentHaMag.PodAdres.Miasto = _JSON_Kol(2).ToString.Trim
                            Case "TrN_PodKodPocztowy".ToUpper : _DokumentHaMag.PodAdres.KodPocztowyZKreska = _JSON_Kol(2).ToString.Trim
                            Case "TrN_PodAdres2".ToUpper : _DokumentHaMag.PodAdres.Dodatkowe = _JSON_Kol(2).ToString.Trim

                            Case "TrN_OdbID".ToUpper : _DokumentHaMag.Odbiorca = Sesja.CreateObject("CDN.Kontrahenci").Item("KnT_KnTID=" & CInt(_JSON_Kol(2).ToString.Trim))
                            Case "TrN_OdbNazwa1".ToUpper : _DokumentHaMag.OdbNazwa1 = _JSON_Kol(2).ToString.Trim
                            Case "TrN_OdbNazwa2".ToUpper : _DokumentHaMag.OdbNazwa2 = _JSON_Kol(2).ToString.Trim
                            Case "TrN_OdbNazwa3".ToUpper : _DokumentHaMag.OdbNazwa3 = _JSON_Kol(2).ToString.Trim

                            Case "TrN_OdbUlica".ToUpper : _DokumentHaMag.OdbAdres.Ulica = _JSON_Kol(2).ToString.Trim
                            Case "TrN_OdbNrDomu".ToUpper : _DokumentHaMag.OdbAdres.NrDomu = _JSON_Kol(2).ToString.Trim
                            Case "TrN_OdbNrLokalu".ToUpper : _DokumentHaMag.OdbAdres.NrLokalu = _JSON_Kol(2).ToString.Trim
                            Case "TrN_OdbMiasto".ToUpper : _DokumentHaMag.OdbAdres.Miasto = _JSON_Kol(2).ToString.Trim
                            Case "TrN_OdbKodPocztowy".ToUpper : _DokumentHaMag.OdbAdres.KodPocztowyZKreska = _JSON_Kol(2).ToString.Trim
                            Case "TrN_OdbAdres2".ToUpper : _DokumentHaMag.OdbAdres.Dodatkowe = _JSON_Kol(2).ToString.Trim

                            Case "TrN_MagZrdId".ToUpper : _DokumentHaMag.MagazynZrodlowyID = _JSON_Kol(2).ToString.Trim
                            Case "TrN_Waluta".ToUpper : _DokumentHaMag.WalutaSymbol = _JSON_Kol(2).ToString.Trim
                            Case "TrN_KursNumer".ToUpper : _DokumentHaMag.NumerKursu = _JSON_Kol(2).ToString.Trim
                            Case "TrN_KursL".ToUpper : _DokumentHaMag.KursL = _JSON_Kol(2).ToString.Trim

                            Case "TrN_OdbTelefon".ToUpper : _DokumentHaMag.OdbTelefon = _JSON_Kol(2).ToString.Trim
                            Case "TrN_OdbEmail".ToUpper : _DokumentHaMag.OdbEmail = _JSON_Kol(2).ToString.Trim
                            Case "TrN_Opis".ToUpper : _DokumentHaMag.Uwagi = _JSON_Kol(2).ToString.Trim
                            Case "TrN_NumerObcy".ToUpper : _DokumentHaMag.NumerObcy = _JSON_Kol(2).ToString.Trim
                        End Select

                    End If


                Next
                ' Because blank values were skipped in the loop, this check is met whenever the
                ' original number or the incoming one is non-blank.
                If _TrN_NumerNr.Trim <> "" Then
                    _Numerator.NumerNr = _TrN_NumerNr
                End If
                ' A single Save commits all header changes together; if it throws, the Catch still
                ' logs off before replying.
                Sesja.Save()

                Wylogowanie_Z_Optimy(_form)
                ' The reply carries the document ID as JSON, e.g. {"TrN_TrNID":1523}.
                Return Return_OK_Tekst("{""TrN_TrNID"":" & _DokumentHaMag.ID & "}")

            Catch ex As Exception
                ' Logoff comes before the error reply, so failed calls also end with a logoff.
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try
        Else
            Return _Logowanie_Do_Optimy
        End If
    End Function
    ''' <summary>
    ''' Edits one line item, chosen by _TreID, of the document chosen by _TrnID; the remaining
    ''' parameters are used as in Zmien_dokumentHA.
    ''' </summary>
    Function Zmien_pozycje_dokumentuHA(ByVal _TrnID As String, ByVal _TreID As String, ByVal _JSON_Elem As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String

        _writeFileLOG("zmien_pozycje_dokumentuHA(_TrnID:=" & _TrnID.Trim & " ; _TreID:=" & _TreID.Trim & " ; _JSON_Elem:=" & _JSON_Elem.Trim & ")", _form)


        Dim _Logowanie_Do_Optimy As String = ""
        _Logowanie_Do_Optimy = Global.MilaTia.Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

        If _Logowanie_Do_Optimy = _Odp_OK Then
            Try

                Dim _P_DokumentHaMag As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                Dim _DokumentHaMag As CDNHlmn.DokumentHaMag = _P_DokumentHaMag.Item(" Trn_TrnID = " & CInt(_TrnID) & " ")

                ' Items are edited only when Bufor equals 1. For any other value the function logs
                ' off, returns an error and saves nothing.
                If _DokumentHaMag.Bufor = 1 Then
                    Dim _JSON_E As ArrayList
                    _JSON_E = dekoduj_dane(_JSON_Elem)

                    ' The item is looked up in the document's Elementy collection by Tre_TreID;
                    ' CInt throws on a non-integer TreID.
                    Dim _Element As CDNHlmn.ElementHaMag = _DokumentHaMag.Elementy.Item(" Tre_TreID = " & CInt(_TreID) & " ")

                    For Each _JSON_Elem_Kol As Object In _JSON_E
                        If _JSON_Elem_Kol(2).ToString.Trim <> "" Then
                            Select Case _JSON_Elem_Kol(1).ToString.Trim.ToUpper
                                ' Numeric fields replace '.' with ',' before assignment, so an
                                ' input of '2.5' is passed on as '2,5'.
                                Case "TrE_IloscJM".ToUpper : _Element.IloscJM = _JSON_Elem_Kol(2).ToString.Trim.Replace(".", ",")
                                Case "TrE_Jm".ToUpper : _Element.JM = _JSON_Elem_Kol(2).ToString.Trim
                                Case "TrE_Cena0WD".ToUpper : _Element.Cena0 = _JSON_Elem_Kol(2).ToString.Trim.Replace(".", ",")
                                Case "TrE_CenaWWD".ToUpper : _Element.CenaWWD = _JSON_Elem_Kol(2).ToString.Trim.Replace(".", ",")
                                Case "TrE_Rabat".ToUpper : _Element.Rabat = _JSON_Elem_Kol(2).ToString.Trim.Replace(".", ",")

                                ' The goods name is set through the UstawNazweTowaru method, not
                                ' by assigning a property.
                                Case "TrE_TwrNazwa".ToUpper : _Element.UstawNazweTowaru(_JSON_Elem_Kol(2).ToString.Trim)
                                Case "TrE_TwrOpis".ToUpper : _Element.TowarOpis = _JSON_Elem_Kol(2).ToString.Trim
                                ' The category ID is resolved to an object from a new Kategorie
                                ' collection, while Tre_Kategoria sets only the KategoriaOpis
                                ' text.
                                Case "Tre_KatID".ToUpper : _Element.Kategoria = Sesja.CreateObject("CDN.Kategorie").Item("Kat_KatID = " & CInt(_JSON_Elem_Kol(2).ToString.Trim))
                                Case "Tre_Kategoria".ToUpper : _Element.KategoriaOpis = _JSON_Elem_Kol(2).ToString.Trim
                            End Select
                        End If
                    Next

                    ' Saves the item changes; as with the header, a failure here is caught and
                    ' returned through Return_Blad after logoff.
                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""TrN_TrNID"":" & _DokumentHaMag.ID & "}")
                Else
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("Dokument NIE jest w BUFORZE!")
                End If
            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try
        Else
            Return _Logowanie_Do_Optimy
        End If

    End Function

End Module
