' Exposes module functions that work on trade and cash-bank documents through the shared session
' object Sesja. They settle a cash-bank entry against a document's open event, create an advance
' invoice for a base document in two variants, and aggregate several documents into a new document
' type. Every function runs in the same order: Czy_Sessja_Aktywna checks the key,
' Logowanie_Do_Optimy logs in, the changes end in Sesja.Save, and Wylogowanie_Z_Optimy runs on
' every exit after a successful login, including errors caught by the Try blocks. Results are
' strings: Return_OK_Tekst carries a small JSON object with new IDs, and Return_Blad carries a
' message.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Reflection
Imports ADODB
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports JK_Bibliotekax_4

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Settles a cash-bank entry, found by BZp_BZpID, against the event of a given document for the
    ''' same party. The call is logged first, and a successful call answers with the new
    ''' settlement's ID and amount as JSON.
    ''' </summary>
    Public Function KB_Zapis_RozliczeniaKB_dodaj_Class(ByVal _BZp_BZpID As Integer, _BZd_DokumentTyp As Integer, _BZd_DokumentID As Integer, _Kwota As Double, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_BZp_BZpID = " & _BZp_BZpID & " _Kwota = " & _Kwota & ")", _form)
        ' A zero amount is rejected before the session is checked, so no login or logout happens
        ' for it.
        If _Kwota = 0 Then Return Return_Blad("_Kwota nie może być równa zero!")
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp = _Odp_OK Then
                Try
                    Dim ZapisyKB As OP_KASBOLib.ZapisyKB = Sesja.CreateObject("CDN.ZapisyKB")
                    Dim ZapisKB As OP_KASBOLib.ZapisKB = ZapisyKB.Item(" BZp_BZpID = " & _BZp_BZpID)
                    Dim RozliczeniaKB As CDNBase.ClientCollectionClass = ZapisKB.RozliczeniaKB

                    Dim RozliczenieKB As OP_KASBOLib.RozliczenieKBClass

                    Dim ZdarzeniaKB As OP_KASBOLib.ZdarzeniaKB = Sesja.CreateObject("CDN.ZdarzeniaKB")
                    Dim ZdarzenieKB As OP_KASBOLib.ZdarzenieKB = Nothing

                    Try
                        'odszukanie dokumentu, do którego ma być zrobione rozliczenie:
                        Try
                            ' The event must belong to the entry's own party (Podmiot.ID) and
                            ' match the document type and ID. A failed lookup is swallowed, so
                            ' ZdarzenieKB stays Nothing and the not-found branch answers instead
                            ' of an exception.
                            ZdarzenieKB = ZdarzeniaKB.Item(" BZd_PodmiotID = " & ZapisKB.Podmiot.ID & " and BZd_DokumentTyp = " & _BZd_DokumentTyp & " and BZd_DokumentID = " & _BZd_DokumentID & " ")
                        Catch ex As Exception
                        End Try

                        If Not IsNothing(ZdarzenieKB) Then
                            ' Nothing is left to settle when the system-currency total and its
                            ' settled part are exactly equal; for example, KwotaSys 1000 with
                            ' KwotaRozSys 1000 goes to the already-settled error.
                            If ZdarzenieKB.KwotaSys <> ZdarzenieKB.KwotaRozSys Then
                                RozliczenieKB = RozliczeniaKB.AddNew()
                                ' The second argument is the unsettled remainder: KwotaSys 1000
                                ' with KwotaRozSys 800 gives 200, which JK_MIN receives together
                                ' with the requested _Kwota, say 500.
                                Dim _KwotaMIN As Double = JK_MIN(_Kwota, ZdarzenieKB.KwotaSys - ZdarzenieKB.KwotaRozSys)
                                RozliczenieKB.UstawDokumentyKBiKwoteRoz(ZdarzenieKB, ZapisKB, _KwotaMIN, 1)

                                Sesja.Save()

                                Wylogowanie_Z_Optimy(_form)
                                ' BRK_Kwota is read back from the saved settlement rather than
                                ' taken from _Kwota, so it shows the amount actually applied.
                                Return Return_OK_Tekst("{""BRK_BRKID"":" & RozliczenieKB.ID & ",""BRK_Kwota"":" & Format(RozliczenieKB.Kwota, "#########0.00").Trim & "}")
                            Else
                                Wylogowanie_Z_Optimy(_form)
                                Return Return_Blad("Dokument był już rozliczony (_BZd_DokumentID: " & _BZd_DokumentID & ")!")
                            End If
                        Else
                            Wylogowanie_Z_Optimy(_form)
                            Return Return_Blad("Nie znaleziono dokumentu (_BZd_DokumentID: " & _BZd_DokumentID & ")!")
                        End If

                    Catch ex As Exception
                        ' Failures from AddNew, the settlement call or the save land here, with
                        ' the entry's foreign number and the requested amount in the message. The
                        ' outer Catch only covers opening the entry and its collections.
                        Wylogowanie_Z_Optimy(_form)
                        Return Return_Blad("Błąd dodawania rozliczenia do zapisu KB (" & ZapisKB.NumerObcy & ") na kwotę: " & Format(_Kwota, "#########0.00").Trim & " => " & ex.Message)
                    End Try

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                ' When login fails, its answer is passed through unchanged and no logout is
                ' attempted.
                Return _Odp
            End If

        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    ''' <summary>
    ''' Creates an advance invoice for document _TrN_TrNID_FPF, like
    ''' Przeksztalc_dokumentHA_FPF_do_Zaliczki, but can also pick numbering (definition by ID or
    ''' symbol, register, number) and add positions from _JSON_Elem. When _Kasuj_Pozycje is True,
    ''' the positions present before the JSON ones are added are deleted afterwards, so only the
    ''' JSON ones remain.
    ''' </summary>
    Public Function Przeksztalc_dokumentHA_FPF_do_Zaliczki_DleteInsert(ByVal _TrN_TrNID_FPF As Integer, ByVal _Kwota_Zaliczki As Double, ByVal _Kasuj_Pozycje As Boolean, ByVal _JSON_Elem As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String, Optional ByVal _NumerNr As Int32 = 0, Optional ByVal _Rejestr As String = Nothing, Optional ByVal _DDfID As String = Nothing, Optional ByVal _DDf_Symbol As String = Nothing) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp = _Odp_OK Then
                Try

                    ' The stored procedure returns the existing advance invoices of this document,
                    ' each with currency net, VAT and trn_trnid; an empty result leaves the sum at
                    ' 0.
                    Dim rsFak As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(" exec cdn.[PobierzFakZaliczkowe] " & _TrN_TrNID_FPF, False)

                    '---------
                    'pobranie aktualnej wartości zaliczek


                    '---------
                    ''sprawdzić, czy jest na buforze
                    '---------
                    Dim _ZaliczkaSuma As Double = 0
                    For Each rw As DataRow In rsFak.Rows
                        ' Earlier advances are summed gross in document currency, net plus VAT, so
                        ' they can be compared with RazemBruttoWal below.
                        _ZaliczkaSuma += rw("trv_nettowal") + rw("trv_vatwal")

                        Dim tabP = Tabela_Select_Local("trn_Bufor, trn_NumerPelny", "cdn.tranag", " trn_trnid = " & rw("trn_trnid"), "", False, 0, 0)
                        If tabP.Rows.Count > 0 Then
                            ' Any earlier advance still in the buffer (trn_Bufor = 1) stops the
                            ' call before anything is created; an advance with no tranag row is
                            ' skipped.
                            If tabP.Rows(0)("trn_Bufor") = 1 Then
                                Wylogowanie_Z_Optimy(_form)
                                Return Return_Blad("Dokument " & tabP.Rows(0)("trn_NumerPelny") & " jest w buforze! Dodanie kolejnej zaliczki jest niemożliwe!")
                            End If
                        End If
                    Next

                    '---------
                    'otwieranie bazy
                    '---------
                    Dim DokumentHAMag_BAZA As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item(" Trn_TrnId = " & _TrN_TrNID_FPF)
                    Dim ZaliczkiDokBAZY As CDNBase.ClientCollectionClass = DokumentHAMag_BAZA.Zaliczki

                    '---------
                    ''sprawdzam czy można dodać kolejną zaliczkę
                    '---------

                    If _Kwota_Zaliczki + _ZaliczkaSuma > CType(DokumentHAMag_BAZA.RazemBruttoWal, Double) Then
                        ' Example: gross 1000 and earlier advances 600; a new 500 gives 1100 and
                        ' is refused. A new 400 gives exactly 1000 and passes, because the test is
                        ' strictly greater.
                        Wylogowanie_Z_Optimy(_form)
                        Return Return_Blad("Kowta zaliczki (łącznie z poprzednimi zaliczkami) przekracza wartość dokumentu! Kwota dotychczasowych zaliczek: " & Format(_ZaliczkaSuma, "# ### ##0.00"))
                    End If

                    '---------
                    ''przekształcanie
                    '---------
                    Dim DokZaliczkaHAMag As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                    DokZaliczkaHAMag.Rodzaj = 302200 'Rodzaj dokumentu.	302200 – FZ - Faktura zaliczkowa
                    DokZaliczkaHAMag.TypDokumentu = 302 'Typ dokumentu docelowego. Typ dokumentu, po przekształceniu którego dokument obecny powinien pojawić się na pozycji.
                    DokZaliczkaHAMag.OryginalID = _TrN_TrNID_FPF 'Identyfikator FPF, do ktorej zrobiona jest zaliczka

                    Dim numerator As OP_KASBOLib.Numerator
                    numerator = DokZaliczkaHAMag.Numerator
                    ' When both _DDfID and _DDf_Symbol are given, the symbol lookup runs second
                    ' and its definition replaces the one found by ID. A non-numeric _DDfID throws
                    ' in Integer.Parse and ends in the Catch with an error answer.
                    If Not IsNothing(_DDfID) Then DirectCast(numerator, OP_KASBOLib.INumerator).DefinicjaDokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_DDfID = " & Integer.Parse(_DDfID))
                    ' Single quotes in the symbol are doubled so the filter stays a valid quoted
                    ' literal.
                    If Not IsNothing(_DDf_Symbol) Then DirectCast(numerator, OP_KASBOLib.INumerator).DefinicjaDokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = '" & _DDf_Symbol.Replace("'", "''") & "' ")
                    If Not IsNothing(_Rejestr) Then numerator.Rejestr = _Rejestr
                    If Not IsNothing(_NumerNr) Then numerator.NumerNr = _NumerNr

                    DokZaliczkaHAMag.RozdzielZaliczki(_Kwota_Zaliczki)

                    ' The document is saved before positions are added, because
                    ' Dodaj_pozycje_dokumentuHA receives only DokZaliczkaHAMag.ID.
                    Sesja.Save()

                    If _Kasuj_Pozycje = False Then
                        Dodaj_pozycje_dokumentuHA(DokZaliczkaHAMag.ID, _JSON_Elem, _Funkcja_Wolajaca, _form, _KEY, False)
                    Else

                        '-------------
                        ''kasowanie wszystkich pozycji dokumentu:
                        Dim DokumentHAMag As CDNHlmn.DokumentHaMag
                        Dim ElementHAMag As CDNHlmn.ElementHaMag
                        Dim Elementy As CDNBase.ClientCollectionClass

                        Dim DokumentyHaMag2 As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                        ' The saved document is opened again through a new collection, and its
                        ' current position IDs are copied into _pozycje before any JSON positions
                        ' are added, so the later deletion hits only the older positions.
                        DokumentHAMag = DokumentyHaMag2.Item("TrN_TrNID=" & DokZaliczkaHAMag.ID)

                        Elementy = DokumentHAMag.Elementy
                        Dim _IloscPozycji As Object = Elementy.Count
                        Dim _pozycje As New ArrayList

                        For Each ElementHAMag In Elementy
                            _pozycje.Add(ElementHAMag.ID)
                        Next

                        Dodaj_pozycje_dokumentuHA(DokZaliczkaHAMag.ID, _JSON_Elem, _Funkcja_Wolajaca, _form, _KEY, False)

                        ' znów pobieranie
                        DokumentyHaMag2 = Sesja.CreateObject("CDN.DokumentyHaMag")
                        ' The document is reloaded after Dodaj_pozycje_dokumentuHA, so the
                        ' deletions run on a copy that already holds the positions it added.
                        DokumentHAMag = DokumentyHaMag2.Item("TrN_TrNID=" & DokZaliczkaHAMag.ID)

                        For Each ElementHAMag_ID In _pozycje
                            ' Each remembered ID is deleted through a tre_treid filter; with an
                            ' empty list the loop does nothing and the save stores only the added
                            ' positions.
                            DokumentHAMag.Elementy.Delete(" tre_treid = " & ElementHAMag_ID)
                        Next

                        Sesja.Save()

                    End If

                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""TrN_TrNID"":" & DokZaliczkaHAMag.ID & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _Odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    ''' <summary>
    ''' Plain variant with the same buffer and total checks and the same advance-invoice creation,
    ''' but with default numbering and no positions taken from JSON.
    ''' </summary>
    Public Function Przeksztalc_dokumentHA_FPF_do_Zaliczki(ByVal _TrN_TrNID_FPF As Integer, ByVal _Kwota_Zaliczki As Double, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String

        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp = _Odp_OK Then
                Try

                    Dim rsFak As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(" exec cdn.[PobierzFakZaliczkowe] " & _TrN_TrNID_FPF, False)

                    '---------
                    ''sprawdzić, czy jest na buforze
                    '---------
                    Dim _ZaliczkaSuma As Double = 0
                    For Each rw As DataRow In rsFak.Rows
                        _ZaliczkaSuma += rw("trv_nettowal") + rw("trv_vatwal")

                        Dim tabP = Tabela_Select_Local("trn_Bufor, trn_NumerPelny", "cdn.tranag", " trn_trnid = " & rw("trn_trnid"), "", False, 0, 0)
                        If tabP.Rows.Count > 0 Then
                            If tabP.Rows(0)("trn_Bufor") = 1 Then
                                Wylogowanie_Z_Optimy(_form)
                                Return Return_Blad("Dokument " & tabP.Rows(0)("trn_NumerPelny") & " jest w buforze! Dodanie kolejnej zaliczki jest niemożliwe!")
                            End If
                        End If
                    Next

                    '---------
                    'otwieranie bazy
                    '---------
                    Dim DokumentHAMag_BAZA As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item(" Trn_TrnId = " & _TrN_TrNID_FPF)
                    Dim ZaliczkiDokBAZY As CDNBase.ClientCollectionClass = DokumentHAMag_BAZA.Zaliczki

                    '---------
                    ''sprawdzam czy można dodać kolejną zaliczkę
                    '---------

                    If _Kwota_Zaliczki + _ZaliczkaSuma > CType(DokumentHAMag_BAZA.RazemBruttoWal, Double) Then
                        ' Refused when earlier advances plus the new amount exceed the document's
                        ' gross value in currency; an exactly equal total is allowed.
                        Wylogowanie_Z_Optimy(_form)
                        Return Return_Blad("Kowta zaliczki (łącznie z poprzednimi zaliczkami) przekracza wartość dokumentu! Kwota dotychczasowych zaliczek: " & Format(_ZaliczkaSuma, "# ### ##0.00"))
                    End If

                    '---------
                    ''przekształcanie
                    '---------
                    Dim DokZaliczkaHAMag As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                    DokZaliczkaHAMag.Rodzaj = 302200 'Rodzaj dokumentu.	302200 – FZ - Faktura zaliczkowa
                    DokZaliczkaHAMag.TypDokumentu = 302 'Typ dokumentu docelowego. Typ dokumentu, po przekształceniu którego dokument obecny powinien pojawić się na pozycji.
                    DokZaliczkaHAMag.OryginalID = _TrN_TrNID_FPF 'Identyfikator FPF, do ktorej zrobiona jest zaliczka

                    DokZaliczkaHAMag.RozdzielZaliczki(_Kwota_Zaliczki)

                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""TrN_TrNID"":" & DokZaliczkaHAMag.ID & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _Odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

#Region "konfiguracja Webservice Haendel"

    ''' <summary>
    ''' Converts one or more documents, given as comma-separated IDs, into a document of type
    ''' _NEW_TrN_TypDokumentu through the aggregation service, and answers with the ID found through
    ''' the source document's relations.
    ''' </summary>
    Public Function Przeksztalc_dokumentyHA(ByVal _TrN_TrNID As String, ByVal _NEW_TrN_TypDokumentu As Integer, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String

        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp = _Odp_OK Then
                Try
                    Dim DokumentHaMag As CDNHlmn.DokumentHaMag
                    ' Only the first ID is opened, and its TypDokumentu is passed as the source
                    ' type for the whole list. A non-numeric part throws in Integer.Parse and
                    ' returns an error through the Catch.
                    DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item("TrN_TrNID=" & Integer.Parse(_TrN_TrNID.Split(",")(0).Trim))

                    'Dokumenty do przekształcenia - obiekt Recordset, zawierający identyfikatory dokumentów
                    'Typ dokumentu docelowego, do którego przekształcany jest dokument

                    Dim rs As Object = Sesja.CreateObject("ADODB.Recordset")

                    Dim HaMag As CDNHlmn.SerwisHaMagClass = Sesja.CreateObject("CDN.SerwisHaMag")

                    Dim _SQL As String = ""
                    For Each _TrN As String In _TrN_TrNID.Split(",")
                        ' Each ID becomes one select, joined by JK_Czy_Puste with " union all ";
                        ' for "12, 15" there are two selects, id = 12 and id = 15. The result is a
                        ' one-column recordset of IDs for AgregujDokumenty.
                        _SQL = JK_Czy_Puste(_SQL, " union all ", True) & " select id = " & Integer.Parse(_TrN.Trim)
                    Next

                    ' The recordset is opened on the session's own connection, so the query runs
                    ' against the database the session works on.
                    rs.Open(_SQL, Sesja.Connection, 3, 4, 1)

                    Dim _Zwrot As Integer = 0

                    HaMag.AgregujDokumenty(DokumentHaMag.TypDokumentu, rs, 0, _NEW_TrN_TypDokumentu)

                    Sesja.Save()

                    Dim _WynikID As Integer
                    If _Zwrot = 0 Then

                        Dim rc As CDNBase.ClientCollectionClass = DokumentHaMag.Relacje
                        With CType(rc.Recordset, ADODB.RecordsetClass)
                            ' The first document's relations are filtered to links with the target
                            ' document type; MoveLast then picks the last matching row in the
                            ' recordset's order when several exist.
                            .Filter = " trr_trnid = " & DokumentHaMag.ID & " and trr_fatyp = " & _NEW_TrN_TypDokumentu
                            .MoveLast()
                            ' Called on the last record, GetRows returns a field-by-row array
                            ' holding only that row, so index (4, 0) reads its fifth field. If no
                            ' relation matches, the move or the read fails and the Catch returns
                            ' an error.
                            Dim tablica As Object = .GetRows()
                            ' 4cia kolumna 
                            _WynikID = DirectCast(DirectCast(tablica, Object(,))(4, 0), Integer)
                        End With
                    End If

                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""TrN_TrNID"":" & _WynikID & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _Odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

#End Region

End Module
