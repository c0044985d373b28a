' Adds line items to a buffered warehouse document and builds correction documents from an
' existing one, using the CDNHlmn document objects of the session held in Sesja. Each function
' logs its call with _writeFileLOG, logs in through Logowanie_Do_Optimy and does its work only
' when that returns _Odp_OK; otherwise it hands back the login result unchanged. JSON input is
' turned by dekoduj_dane into rows where element 1 names a field and element 2 holds its value,
' and rows with a blank value are skipped. Changes are written with a single Sesja.Save, and the
' reply is Return_OK_Tekst with the document ID or Return_Blad with the exception message.
Imports System.Web
Imports CDNBase
Imports CDNHlmn
Imports CDNHeal

Imports JK_Bibliotekax_4, JK_Bibliotekax_4.Module_JK_Funkcje



Imports System.Math

Partial Module GenerujDokumenty


    ''' <summary>
    ''' Item rows are read in order: a TrE_TwrKod or TrE_TwrId row opens a new item, and each later
    ''' field row fills in that most recent item. A field row that comes before any item row finds
    ''' _Pozycja still Nothing, so the exception goes to the Catch and the call returns an error
    ''' without saving. Passing False for _Wyloguj_Z_Optimy keeps the session open for further
    ''' calls.
    ''' </summary>
    Function Dodaj_pozycje_dokumentuHA(ByVal _TrnID As String, ByVal _JSON_Elem As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object,
                                     ByVal _KEY As String, Optional ByVal _Wyloguj_Z_Optimy As Boolean = True) As String

        _writeFileLOG("dodaj_pozycje_dokumentuHA(_TrnID:=" + _TrnID.Trim + " ; _JSON_Elem:=" + _JSON_Elem.Trim + ")", _form)

        Dim Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If Logowanie = _Odp_OK Then
            Try


                Dim _DokumentyHa As CDNHlmn.DokumentyHaMag

                _DokumentyHa = Sesja.CreateObject("CDN.DokumentyHaMag")

                '---
                Dim Dokument As CDNHlmn.DokumentHaMag

                ' CInt throws on a non-numeric _TrnID, and that exception is returned as an error
                ' by the Catch below.
                Dokument = _DokumentyHa.Item(" Trn_TrnID = " & CInt(_TrnID) & " ")


                ' Items are added only while the document is still in the buffer; otherwise the
                ' call logs out and returns an error without changing anything.
                If Dokument.Bufor = 1 Then

                    'Dodaj_Elementy
                    Dim Elementy As System.Collections.ArrayList = dekoduj_dane(_JSON_Elem)

                    Dim _Pozycje As Object = Dokument.Elementy

                    Dim _Pozycja As CDNHlmn.ElementHaMag = Nothing

                    For Each Linia As Object In Elementy

                        If Linia(2).ToString.Trim <> "" Then

                            Select Case Linia(1).ToString.Trim.ToUpper

                            'Towar 
                                Case "TrE_TwrKod".ToUpper

                                    ' The new line number is one more than the highest Lp already
                                    ' present, so gaps are not refilled: existing Lp 1, 2 and 5
                                    ' give a new Lp of 6.
                                    _Pozycja = _Pozycje.AddNew()

                                    Dim NrLinii As Integer = 0
                                    For Each poz As CDNHlmn.ElementHaMag In _Pozycje

                                        If NrLinii < poz.Lp Then

                                            NrLinii = poz.Lp
                                        End If
                                    Next
                                    _Pozycja.Lp = NrLinii + 1

                                    _Pozycja.TowarKod = Linia(2).ToString.Trim


                                Case "TrE_TwrId".ToUpper

                                    _Pozycja = _Pozycje.AddNew()

                                    Dim NrLinii As Integer = 0
                                    For Each poz As CDNHlmn.ElementHaMag In _Pozycje

                                        If NrLinii < poz.Lp Then

                                            NrLinii = poz.Lp
                                        End If
                                    Next
                                    _Pozycja.Lp = NrLinii + 1

                                    _Pozycja.TowarID = Linia(2).ToString.Trim

                                'Jm 
                                Case "TrE_IloscJM".ToUpper

                                    ' Dots are replaced with commas before the string is assigned,
                                    ' so 12.5 is sent as 12,5; this relies on the numeric
                                    ' conversion reading a comma as the decimal separator.
                                    _Pozycja.IloscJM = Linia(2).ToString.Trim.Replace(".", ",")

                                Case "TrE_Jm".ToUpper

                                    _Pozycja.JM = Linia(2).ToString.Trim
                                'ceny 

                                Case "TrE_Cena0WD".ToUpper

                                    _Pozycja.Cena0 = Linia(2).ToString.Trim.Replace(".", ",")

                                Case "TrE_CenaWWD".ToUpper

                                    _Pozycja.CenaWWD = Linia(2).ToString.Trim.Replace(".", ",")

                                Case "TrE_Rabat".ToUpper

                                    _Pozycja.Rabat = Linia(2).ToString.Trim.Replace(".", ",")

                                Case "TrE_TwrNazwa".ToUpper

                                    _Pozycja.UstawNazweTowaru(Linia(2).ToString.Trim)

                                Case "TrE_TwrOpis".ToUpper

                                    _Pozycja.TowarOpis = Linia(2).ToString.Trim

                                Case "Tre_KatID".ToUpper

                                    ' The category is looked up by its numeric ID, and a
                                    ' non-numeric value throws.
                                    _Pozycja.Kategoria = Sesja.CreateObject("CDN.Kategorie").Item("Kat_KatID = " & CInt(Linia(2).ToString.Trim) & "")

                                Case "Tre_Kategoria".ToUpper

                                    _Pozycja.KategoriaOpis = Linia(2).ToString.Trim

                            End Select

                        End If

                    Next


                    ' Saving happens once, after every row has been applied, so a failure in any
                    ' row leaves the whole batch unsaved.
                    Sesja.Save()


                    If _Wyloguj_Z_Optimy = True Then Wylogowanie_Z_Optimy(_form)

                    Return Return_OK_Tekst("{""TrN_TrNID"":" & Dokument.ID & "}")


                Else
                    If _Wyloguj_Z_Optimy = True Then Wylogowanie_Z_Optimy(_form)

                    Return Return_Blad("Dokument NIE jest w BUFORZE!")
                End If

            Catch ex As Exception
                If _Wyloguj_Z_Optimy = True Then Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try

        Else
            Return Logowanie
        End If

    End Function

    ''' <summary>
    ''' Creates a correction of document _TrnID. _Typ_Korekty 0 is a full return, 1 a quantity
    ''' correction and 2 a value correction. Type 0 is stored as correction code 1 and skips all
    ''' header and item input. Types 1 and 2 apply the header JSON and then keep only the items
    ''' named in the item JSON. Unlike the item function, it always logs out before returning.
    ''' </summary>
    Function Dodaj_dokumentHA_Korekta_DokumentuHA(ByVal _TrnID As Integer, ByVal _Typ_Korekty As Integer, ByVal _JSON_Nag As String, ByVal _JSON_Elem As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object,
                                     ByVal _KEY As String) As String

        _writeFileLOG("dodaj_dokumentHA_Korekta_DokumentuHA(_TrnID:= " & _TrnID & " ; _Typ_Korekty:= " & _Typ_Korekty & " ; _JSON_Nag:=" + _JSON_Nag.Trim + " ; _JSON_Elem:=" + _JSON_Elem.Trim + ")", _form)

        ' The type is checked before logging in, so a bad value never opens a session.
        If _Typ_Korekty <> 0 And _Typ_Korekty <> 1 And _Typ_Korekty <> 2 Then
            Return Return_Blad("Dopuszczalne parametry dla _Typ_Korekty to: 0 - zwrot całkowity; 1 - korekta ilości; 2 - korekta wartości ")
        End If


        Dim Logowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If Logowanie = _Odp_OK Then

            Dim Dokument As CDNHlmn.DokumentHaMag
            Try
                Dim _Dokumenty As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")

                ' The new document is created first and only then is the original fetched by ID;
                ' both come from the same collection.
                Dokument = _Dokumenty.AddNew

                Dim DokumentOryginalny As CDNHlmn.DokumentHaMag = _Dokumenty.Item(" trn_trnid = " & _TrnID & " ")

                ' Rodzaj combines the original's type with the correction code: type 305 with
                ' _Typ_Korekty 2 gives 305 * 1000 + 2 = 305002, and _Typ_Korekty 0 gives 305001.
                Dokument.Rodzaj = (DokumentOryginalny.TypDokumentu * 1000) + IIf(_Typ_Korekty = 0, 1, _Typ_Korekty)

                Dokument.TypDokumentu = DokumentOryginalny.TypDokumentu

                Dokument.Korekta = IIf(_Typ_Korekty = 0, 1, _Typ_Korekty)
                ' The correction starts in the buffer; a TrN_Bufor header row can overwrite this
                ' later.
                Dokument.Bufor = 1
            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try


            Dim Numerator As OP_KASBOLib.Numerator
            Dim NumerNumer As String = ""
            Dim NumerSerial As String = ""
            Try

                ' Linking to the original gets its own Try so that a failure is recorded through
                ' Tabela_Result with the document's Rodzaj, NumerObcy and PodID before the error
                ' is returned.
                Dokument.OryginalID = _TrnID

            Catch ex As Exception

                Tabela_Result(Dokument.Rodzaj, -1, -1, Dokument.NumerObcy, Dokument.PodID, "dodaj_dokumentHA_Korekta_DokumentuHA ###### " & vbCrLf & ex.Message)

                Wylogowanie_Z_Optimy(_form)

                Return Return_Blad(ex.Message)

            End Try

            Try
                ' For a full return (type 0) no header or item input is read and the document goes
                ' straight to the save.
                If _Typ_Korekty <> 0 Then

                    Numerator = Dokument.Numerator


                    ' The numbering rows for series and number are only collected here and are
                    ' applied after the loop, so the order of header rows does not matter for
                    ' them. The document definition row is applied to the numerator at once.
                    If _JSON_Nag.Trim <> "" Then
                        Dim Argumenty As System.Collections.ArrayList

                        Argumenty = dekoduj_dane(_JSON_Nag)

                        For Each Arg As Object In Argumenty

                            If Arg(2).ToString.Trim <> "" Then

                                Select Case Arg(1).ToString.Trim.ToUpper

                                    Case ("trn_ddfid").ToUpper

                                        Numerator.DefinicjaDokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_DDfID = " & CInt(Arg(2).ToString.Trim))
                                        Module_JK_Funkcje.oo()

                                    Case ("trn_numernr").ToUpper

                                        NumerNumer = Arg(2).ToString.Trim()
                                        Module_JK_Funkcje.oo()

                                    Case ("trn_seriadokumentu").ToUpper

                                        NumerSerial = Arg(2).ToString.Trim()
                                        Module_JK_Funkcje.oo()

                                    Case ("TrN_Bufor").ToUpper

                                        Dokument.Bufor = Arg(2).ToString.Trim

                                    Case ("TrN_DataDok").ToUpper

                                        Dokument.DataDok = Arg(2).ToString.Trim

                                    Case ("TrN_DataOpe").ToUpper

                                        Dokument.DataSprzedazy = Arg(2).ToString.Trim

                                    Case ("TrN_DataWys").ToUpper

                                        Dokument.DataWys = Arg(2).ToString.Trim

                                    Case ("TrN_FPlId").ToUpper

                                        Dokument.FormaPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & CInt(Arg(2).ToString.Trim))

                                    Case ("TrN_Termin").ToUpper

                                        Dokument.Termin = Arg(2).ToString.Trim

                                    Case ("TrN_Opis").ToUpper

                                        Dokument.Uwagi = Arg(2).ToString.Trim

                                    Case ("Trn_KatID").ToUpper

                                        Dokument.Kategoria = Sesja.CreateObject("CDN.Kategorie").Item("Kat_KatID = " & CInt(Arg(2).ToString.Trim) & "")

                                    Case ("Trn_Kategoria").ToUpper

                                        Dokument.KategoriaOpis = Arg(2).ToString.Trim
                                End Select

                            End If

                        Next

                    End If

                    ' The series is applied in upper case, so "abc" and "ABC" give the same
                    ' register.
                    If NumerSerial.Trim <> "" Then
                        Numerator.Rejestr = NumerSerial.ToUpper
                    End If


                    If NumerNumer.Trim <> "" Then
                        Numerator.NumerNr = NumerNumer

                    End If


                    'Dodaj_Elementy

                    Dim Kolekcja_Pozycji_DoZachowania As New List(Of Integer)

                    Dim Pozycja As CDNHlmn.ElementHaMag = Nothing

                    ' With empty item JSON nothing is marked to keep, so the loop further down
                    ' deletes every item of the correction.
                    If _JSON_Elem.Trim <> "" Then
                        Dim Elementy As System.Collections.ArrayList = dekoduj_dane(_JSON_Elem)

                        Dim _Pozycje As Object = Dokument.Elementy

                        For Each Linia As Object In Elementy

                            If Linia(2).ToString.Trim <> "" Then

                                'Stan linii 
                                Select Case Linia(1).ToString.Trim.ToUpper
                                    ' A TrE_Lp row selects an existing item by its line number and
                                    ' marks it to keep; the following quantity, discount and price
                                    ' rows apply to that item. A value row before any TrE_Lp row
                                    ' finds Pozycja Nothing and ends in the Catch.
                                    Case ("TrE_Lp").ToUpper

                                        Pozycja = Dokument.Elementy(" TrE_Lp = " & CInt(Linia(2).ToString.Trim) & " ")

                                        Kolekcja_Pozycji_DoZachowania.Add(Pozycja.Lp)

                                    Case ("Tre_Ilosc").ToUpper

                                        Pozycja.IloscJM = Linia(2).ToString.Trim.Replace(".", ",")

                                    Case ("Tre_Rabat").ToUpper

                                        Pozycja.Rabat = Linia(2).ToString.Trim.Replace(".", ",")

                                    Case ("Tre_CenaWWD").ToUpper

                                        Pozycja.CenaWWD = CDbl(Linia(2).ToString.Trim.Replace(".", ","))
                                    Case Else
                                        Module_JK_Funkcje.oo()
                                End Select

                            End If

                        Next

                    End If

                    ' The loop runs backwards so that deleting an item does not shift the indexes
                    ' still to be visited. With items Lp 1, 2 and 3 and only Lp 2 listed, index 2
                    ' (Lp 3) and then index 0 (Lp 1) are deleted.
                    For I As Integer = Dokument.Elementy.Count - 1 To 0 Step -1


                        Pozycja = Dokument.Elementy.Item(I)

                        If Not Kolekcja_Pozycji_DoZachowania.Contains(Pozycja.Lp) Then

                            Dokument.Elementy.Delete(I)

                        End If
                    Next

                End If
                ' For types 1 and 2, the header fields, item edits and deletions are all saved
                ' here together in one call.
                Sesja.Save()


                Wylogowanie_Z_Optimy(_form)

                Return Return_OK_Tekst("{""TrN_TrNID"":" & Dokument.ID & "}")
            Catch ex As Exception
                ' Failures in the header, numbering, item or save steps are recorded with -1 in
                ' both numeric columns, next to the document's Rodzaj, NumerObcy and PodID.
                Tabela_Result(Dokument.Rodzaj, -1, -1, Dokument.NumerObcy, Dokument.PodID, "dodaj_dokumentHA_Korekta_DokumentuHA ###### " & vbCrLf & ex.Message)

                Wylogowanie_Z_Optimy(_form)

                Return Return_Blad(ex.Message)

            End Try

        Else
            ' A failed login returns the login reply as it is, without the logout that the other
            ' exit paths perform.
            Return Logowanie
        End If

    End Function

End Module
