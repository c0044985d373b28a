' Books warehouse documents from a WMS feed into Optima through the shared Sesja and its CDN
' objects. Dokument_Assecobs carries one parsed document with its lines and line attributes, and
' two functions turn it either into a correction of a document already booked or into a new
' buffered document. Both functions first look in cdn.dokatrybuty for a document already tagged
' with the same WMS_DocId, so a repeated message is reported instead of booked twice. On success
' the new Optima ID is appended to the caller's pomTrnID. Skipped documents are appended to
' pomTrnID_Duplikacja, and problems also go to Tabela_Result and the file log.
Imports JK_Bibliotekax_4

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Value type holding one document as received, every field as text; dates and numbers are
    ''' converted only when booked. Because it is a Structure, a copy passed ByVal does not see
    ''' later changes to the original.
    ''' </summary>
    Public Structure Dokument_Assecobs
        Public _Descryption As String
        Public _DocType_TypDokumentu As String
        Public _DocType_Rodzaj As String
        Public _DocId As String
        Public _RelatedDocId As String
        Public _DocExternalNo As String
        Public _DocDate As String
        Public _Warehouse As String
        Public _Correcting As String
        Public _RelatedWarehouse As String
        Public _ClientCode As String
        Public _KodKontrahentaOptima As String
        Public _DeliveryClientCode As String
        Public _Country As String
        Public _DeliveryDate As String
        Public _DocNumber As String
        Public _Waluta As String
        Public _KursWaluty As String
        ''' <summary>
        ''' Stays Nothing until the first AddNewPozycja call.
        ''' </summary>
        Public _Pozycje() As Pozycja
        ''' <summary>
        ''' Grows the array by one and stores the line at the end. Nothing gives length 1; a
        ''' length-3 array is ReDim'd to upper bound 3, i.e. length 4, and the line goes to index 3.
        ''' Call it on the stored variable, not on a copy, or the added line is lost with the copy.
        ''' </summary>
        Sub AddNewPozycja(ByVal _Pozycja As Pozycja)
            Try
                If IsNothing(_Pozycje) = True Then
                    ReDim Preserve _Pozycje(0)
                Else
                    ReDim Preserve _Pozycje(_Pozycje.Length)
                End If
                _Pozycje(_Pozycje.Length - 1) = _Pozycja
            Catch ex As Exception
                oo()
            End Try
        End Sub
        ''' <summary>
        ''' One document line; _Quantity and _PriceWLIncludingDiscount are text and are converted
        ''' only where they are booked.
        ''' </summary>
        Structure Pozycja
            Public _No As String 'Liczba całkowita
            Public _MaterialCode As String
            Public _UM As String
            Public _Quantity As String
            Public _Description As String
            Public _PriceWLIncludingDiscount As String
            Public _Atrybuty() As Atrybut
            ''' <summary>
            ''' Same grow-by-one append as AddNewPozycja, applied to this line's attributes.
            ''' </summary>
            Sub AddNewAtrybut(ByVal _Atrybut As Atrybut)
                Try
                    If IsNothing(_Atrybuty) = True Then
                        ReDim Preserve _Atrybuty(0)
                    Else
                        ReDim Preserve _Atrybuty(_Atrybuty.Length)
                    End If
                    _Atrybuty(_Atrybuty.Length - 1) = _Atrybut
                Catch ex As Exception
                    oo()
                End Try
            End Sub
            ''' <summary>
            ''' _Kod must match a DeA_Kod defined in Optima, because booking looks the attribute
            ''' definition up by that code.
            ''' </summary>
            Structure Atrybut
                Public _Kod As String '(WMS_Kat2, WMS_Kat3)
                Public _Wartosc As String 'kod kategorii
                Public _Operator As String
            End Structure

        End Structure

    End Structure

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL or filter literal: A'B becomes
    ''' A''B, and Nothing becomes an empty string, so callers need no null check.
    ''' </summary>
    Private Function TekstSql(ByVal wartosc As String) As String
        If wartosc Is Nothing Then Return ""
        Return wartosc.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Books a correction of the Optima document whose WMS_DocId attribute equals this document's
    ''' _RelatedDocId. Returns "" on success or when the document is skipped, and the exception
    ''' message when booking fails.
    ''' </summary>
    Function Dodaj_DokKorWZ_AssecoBS(Dokument As Dokument_Assecobs, ByRef pomTrnID As String _
                                   , ByRef pomTrnID_Duplikacja As String) As String
        Dim ret As String = ""

        Dim tekstPolaczenia As String = Sesja.Connection.ConnectionString
        ' Masks the password before logging: "Server=x;Password=abc" is logged as
        ' "Server=x;Password=***", and the case-insensitive pattern also catches pwd.
        tekstPolaczenia = System.Text.RegularExpressions.Regex.Replace(tekstPolaczenia, "(?i)(password|pwd)\s*=[^;]*", "$1=***")
        _writeFileLOG("ConnectionString Optimy (Dodaj_DokKorWZ_AssecoBS) : " & tekstPolaczenia, Nothing)
        'sprawdzenie czy nie ma dokumentu dodanego
        Dim Tab_DokKor As DataTable = Tabela_Select_Local("*", "cdn.dokatrybuty", " DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & TekstSql(Dokument._DocId) & "' and  DAt_TrNId in (select DAt_TrNId from cdn.dokatrybuty where DAt_Kod = 'WMS_RelatedDocId' and DAt_WartoscTxt = '" & TekstSql(Dokument._RelatedDocId) & "')", "", False, 0, 0)

        If Tab_DokKor.Rows.Count = 0 Then
            'dokument nie istnieje w Optimi
            Try

                ' znajduje dokument oryginalny 
                Dim Tab_DokumentOryginal As DataTable = Tabela_Select_Local("*", "CDN.TraNag INNER JOIN CDN.DokAtrybuty ON CDN.TraNag.TrN_TrNID = CDN.DokAtrybuty.DAt_TrNId", " DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & TekstSql(Dokument._RelatedDocId) & "'", "", False, 0, 0)

                ' When several documents carry that WMS_DocId, the first returned row is taken as
                ' the original.
                If Tab_DokumentOryginal.Rows.Count > 0 Then
                    Dim Dok As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                    Dim D As CDNHlmn.DokumentHaMag = Dok.AddNew()
                    D.Rodzaj = 306001
                    D.TypDokumentu = 306
                    D.Korekta = 1
                    ' The loop below looks lines up in D.Elementy by item code instead of adding
                    ' them, so it expects the correction linked through OryginalID to hold the
                    ' original's lines already.
                    D.OryginalID = Tab_DokumentOryginal.Rows(0).Item("DAt_TrNId")
                    D.DataDok = Dokument._DocDate
                    D.DataSprzedazy = Dokument._DocDate
                    D.DataWys = Dokument._DocDate
                    ' Saved with Bufor = 0, while Dodaj_Dok_AssecoBS leaves its documents with
                    ' Bufor = 1.
                    D.Bufor = 0
                    D.Uwagi = Dokument._Descryption & vbCrLf & "DocId:" & Dokument._DocId & " DocNumber:" & Dokument._DocNumber & " RelatedDocId:" & Dokument._RelatedDocId
                    'pozycje

                    Dim Pozycje_Dokumentu As Object = D.Elementy
                    ' Pozycionowane collects the Lp of every line named in the message, and
                    ' DoSkasowania the Lp of lines the correction cancels completely. Both lists
                    ' drive the two deletion passes further down.
                    Dim Pozycionowane As New ArrayList
                    Dim DoSkasowania As New ArrayList
                    ' A document without lines leaves _Pozycje Nothing, For Each then throws, and
                    ' the Catch records the error.
                    For Each Towar As Dokument_Assecobs.Pozycja In Dokument._Pozycje
                        Dim element As CDNHlmn.ElementHaMag = Pozycje_Dokumentu.Item(" Tre_TwrKod = '" & TekstSql(Towar._MaterialCode) & "' ")
                        ' The dot becomes a comma before CDbl, which assumes a comma decimal
                        ' culture. When the current quantity plus the message quantity is zero,
                        ' the line is queued for deletion: IloscJM -5 with Quantity "5" gives 0.
                        ' Otherwise the new quantity is Quantity minus the absolute current
                        ' quantity: Quantity "3" against IloscJM 5 or -5 gives -2.
                        If element.IloscJM + CDbl(Towar._Quantity.Replace(".", ",")) = 0 Then
                            DoSkasowania.Add(element.Lp)
                        Else
                            element.IloscJM = CDbl(Towar._Quantity.Replace(".", ",")) - Math.Abs(element.IloscJM)
                        End If
                        ' Added in both branches, so every Lp in DoSkasowania is also in
                        ' Pozycionowane, and the second pass removes only lines the message did
                        ' not name.
                        Pozycionowane.Add(element.Lp)
                        'atrybuty z pozycji
                        If Not IsNothing(Towar._Atrybuty) Then
                            ' Each attribute's definition is fetched by code from a newly created
                            ' CDN.DefAtrybuty collection, and its Kod is copied onto the line
                            ' attribute.
                            For Each _Atrybuty_ As Dokument_Assecobs.Pozycja.Atrybut In Towar._Atrybuty
                                Dim Atr As CDNHlmn.ElementAtrybutClass = element.Atrybuty.AddNew()
                                Dim Deff As Object = Sesja.CreateObject("CDN.DefAtrybuty")
                                Dim DeffA As CDNTwrb1.DefAtrybutClass = Deff.Item(" DeA_Kod = '" & TekstSql(_Atrybuty_._Kod) & "' ")
                                Atr.Kod = DeffA.Kod
                                Atr.Wartosc = _Atrybuty_._Wartosc
                            Next
                        End If
                    Next

                    'atrybuty wlasne DOC
                    Dim Atr_DokInt As CDNTwrb1.DokAtrybutClass = D.Atrybuty.AddNew()
                    Dim Deff_DokInt As Object = Sesja.CreateObject("CDN.DefAtrybuty")
                    Dim DeffA_DokInt As CDNTwrb1.DefAtrybutClass = Deff_DokInt.Item(" DeA_Kod = 'WMS_DocId' ")
                    Atr_DokInt.Kod = DeffA_DokInt.Kod
                    Atr_DokInt.Wartosc = Dokument._DocId

                    Dim Atr_DocNumber As CDNTwrb1.DokAtrybutClass = D.Atrybuty.AddNew()
                    Dim Deff_DocNumber As Object = Sesja.CreateObject("CDN.DefAtrybuty")
                    Dim DeffA_DocNumber As CDNTwrb1.DefAtrybutClass = Deff_DocNumber.Item(" DeA_Kod = 'WMS_DocNumber' ")
                    Atr_DocNumber.Kod = DeffA_DocNumber.Kod
                    Atr_DocNumber.Wartosc = Dokument._DocNumber

                    Dim Atr_RelatedDocId As CDNTwrb1.DokAtrybutClass = D.Atrybuty.AddNew()
                    Dim Deff_RelatedDocId As Object = Sesja.CreateObject("CDN.DefAtrybuty")
                    Dim DeffA_RelatedDocId As CDNTwrb1.DefAtrybutClass = Deff_RelatedDocId.Item(" DeA_Kod = 'WMS_RelatedDocId' ")
                    Atr_RelatedDocId.Kod = DeffA_RelatedDocId.Kod
                    Atr_RelatedDocId.Wartosc = Dokument._RelatedDocId

                    _writeFileLOG("kasowanie pozycji, które nie były korygowane (DocId:" & Dokument._DocId & " DocNumber:" & Dokument._DocNumber & " RelatedDocId:" & Dokument._RelatedDocId & ") ", Nothing)
                    'kasowanie pozycji, które nie były korygowane
                    For i As Integer = D.Elementy.Count - 1 To 0 Step -1
                        Dim _el As CDNHlmn.ElementHaMag = D.Elementy(i)
                        If DoSkasowania.IndexOf(_el.Lp) > -1 Then
                            _writeFileLOG("kasowana pozycja Lp = " & _el.Lp & " TowarKod = " & _el.TowarKod, Nothing)
                            D.Elementy.Delete(_el)
                        End If
                    Next
                    _writeFileLOG("koniec kasowanie pozycji, które nie były korygowane (DocId:" & Dokument._DocId & " DocNumber:" & Dokument._DocNumber & " RelatedDocId:" & Dokument._RelatedDocId & ") ", Nothing)

                    _writeFileLOG("kasowanie pozycji, które nie występuja w korekcie (DocId:" & Dokument._DocId & " DocNumber:" & Dokument._DocNumber & " RelatedDocId:" & Dokument._RelatedDocId & ") ", Nothing)
                    ' The second pass, in the same backward order, removes every line whose Lp the
                    ' message did not name, so the correction keeps only named lines.
                    For i As Integer = D.Elementy.Count - 1 To 0 Step -1
                        Dim _el As CDNHlmn.ElementHaMag = D.Elementy(i)
                        If Pozycionowane.IndexOf(_el.Lp) = -1 Then
                            _writeFileLOG("kasowana pozycja Lp = " & _el.Lp & " TowarKod = " & _el.TowarKod, Nothing)
                            D.Elementy.Delete(_el)
                        End If
                    Next
                    _writeFileLOG("koniec kasowania pozycji, które nie występuja w korekcie (DocId:" & Dokument._DocId & " DocNumber:" & Dokument._DocNumber & " RelatedDocId:" & Dokument._RelatedDocId & ") ", Nothing)

                    ' D.ID, appended below, is read only after this save.
                    Sesja.Save()

                    If pomTrnID.Trim <> "" Then pomTrnID &= ","
                    ' Fragments accumulate, separated by commas: "" becomes "ID":17, and after a
                    ' second document "ID":17,"ID":18.
                    pomTrnID &= """ID"":" & D.ID
                Else
                    ' Without an original there is nothing to correct. The DocId is appended to
                    ' pomTrnID_Duplikacja in the same "DocId":value form that duplicates use.
                    Tabela_Result(Dokument._DocType_Rodzaj, Dokument._DocId, Dokument._RelatedDocId, Dokument._DocNumber, Dokument._ClientCode, "Dodaj_DokKorWZ_AssecoBS ###### " & "brak dokumentu w Optimie (DocId:" & Dokument._DocId & ")")
                    _writeFileLOG("brak dokumentu w Optimie (DocId:" & Dokument._DocId & ")", Nothing)
                    If pomTrnID_Duplikacja.Trim <> "" Then pomTrnID_Duplikacja &= ","
                    pomTrnID_Duplikacja &= """DocId"":" & Dokument._DocId
                End If

            Catch ex As Exception
                ' Any error after the duplicate check ends here. The message, prefixed by the
                ' current duplicate list, goes to Tabela_Result and is returned to the caller.
                Tabela_Result(Dokument._DocType_Rodzaj, Dokument._DocId, Dokument._RelatedDocId, Dokument._DocNumber, Dokument._ClientCode, "Dodaj_DokKorWZ_AssecoBS ###### " & pomTrnID_Duplikacja.Trim & vbCrLf & " ###### " & vbCrLf & ex.Message)
                ret = ex.Message
            End Try
        Else
            ' Already booked: the document is reported and appended to pomTrnID_Duplikacja, and
            ' ret stays "".
            Tabela_Result(Dokument._DocType_Rodzaj, Dokument._DocId, Dokument._RelatedDocId, Dokument._DocNumber, Dokument._ClientCode, "Dodaj_DokKorWZ_AssecoBS ###### zapis duplikacji dokumentów... ( DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Dokument._DocId & "' and  DAt_Kod = 'WMS_RelatedDocId' and DAt_WartoscTxt = '" & Dokument._RelatedDocId & "')")
            _writeFileLOG("zapis duplikacji dokumentów... ( DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Dokument._DocId & "' and  DAt_Kod = 'WMS_RelatedDocId' and DAt_WartoscTxt = '" & Dokument._RelatedDocId & "')", Nothing)
            If pomTrnID_Duplikacja.Trim <> "" Then pomTrnID_Duplikacja &= ","
            pomTrnID_Duplikacja &= """DocId"":" & Dokument._DocId
            _writeFileLOG("koniec zapiu duplikacji dokumentów...", Nothing)

        End If
        Return ret
    End Function

    ''' <summary>
    ''' Books one new WMS document as the document its DocType names (Rodzaj; TypDokumentu = Rodzaj / 1000) in the buffer,
    ''' with its lines, their attributes and the WMS_DocId/WMS_DocNumber attributes. Results and errors are recorded as in
    ''' Dodaj_DokKorWZ_AssecoBS: the new ID goes to pomTrnID, a DocId already booked to pomTrnID_Duplikacja, and an error
    ''' message is returned.
    ''' </summary>
    Function Dodaj_Dok_AssecoBS(Dokument As Dokument_Assecobs, ByRef pomTrnID As String _
                              , ByRef pomTrnID_Duplikacja As String) As String
        Dim ret As String = ""

        Dim tekstPolaczenia As String = Sesja.Connection.ConnectionString
        tekstPolaczenia = System.Text.RegularExpressions.Regex.Replace(tekstPolaczenia, "(?i)(password|pwd)\s*=[^;]*", "$1=***")
        _writeFileLOG("ConnectionString Optimy (Dodaj_Dok_AssecoBS) : " & tekstPolaczenia, Nothing)
        'sprawdzenie czy nie ma dokumentu dodanego (dokumenty w buforze sprawdza już wołający)
        Dim Tab_Dok As DataTable = Tabela_Select_P1_Local("SELECT * FROM cdn.dokatrybuty WHERE DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = @_P1_Text", Dokument._DocId)

        If Tab_Dok.Rows.Count = 0 Then
            Try
                Dim Dok As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                Dim D As CDNHlmn.DokumentHaMag = Dok.AddNew()
                ' SR, DR, WTGR and WTGI carry a longer TypDokumentu only to tell them apart; the type is the Rodzaj's.
                D.Rodzaj = Dokument._DocType_Rodzaj
                ' Integer division drops the last three digits: a Rodzaj of 123456 gives
                ' TypDokumentu 123.
                D.TypDokumentu = Dokument._DocType_Rodzaj \ 1000
                D.DataDok = Dokument._DocDate
                D.DataSprzedazy = Dokument._DocDate
                D.DataWys = Dokument._DocDate
                D.Bufor = 1
                D.Uwagi = Dokument._Descryption & vbCrLf & "DocId:" & Dokument._DocId & " DocNumber:" & Dokument._DocNumber
                If Trim(Dokument._DocExternalNo) <> "" Then D.NumerObcy = Dokument._DocExternalNo
                ' The contractor is set only when an Optima contractor code came with the message,
                ' and it is looked up by Knt_Kod.
                If Trim(Dokument._KodKontrahentaOptima) <> "" Then D.Podmiot = Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod = '" & TekstSql(Dokument._KodKontrahentaOptima) & "'")
                ' The warehouses come as symbols; RelatedWarehouse is the other end of a transfer.
                D.MagazynZrodlowyID = Tabela_Select_P1_Local("SELECT Mag_MagId FROM CDN.Magazyny WHERE Mag_Symbol = @_P1_Text", Dokument._Warehouse).Rows(0).Item("Mag_MagId")
                If Trim(Dokument._RelatedWarehouse) <> "" Then D.MagazynDocelowyID = Tabela_Select_P1_Local("SELECT Mag_MagId FROM CDN.Magazyny WHERE Mag_Symbol = @_P1_Text", Dokument._RelatedWarehouse).Rows(0).Item("Mag_MagId")
                If Trim(Dokument._Waluta) <> "" Then D.WalutaSymbol = Dokument._Waluta
                ' The rate is converted like quantities: "4.25" becomes "4,25" before CDbl.
                If Trim(Dokument._KursWaluty) <> "" Then D.KursL = CDbl(Dokument._KursWaluty.Replace(".", ","))
                'pozycje
                ' If the document has no positions, For Each over a Nothing array throws, and the catch below records the error.
                For Each Towar As Dokument_Assecobs.Pozycja In Dokument._Pozycje
                    Dim element As CDNHlmn.ElementHaMag = D.Elementy.AddNew()
                    element.TowarKod = Towar._MaterialCode
                    ' The dot is swapped for a comma before CDbl, as in the correction.
                    element.IloscJM = CDbl(Towar._Quantity.Replace(".", ","))
                    If Trim(Towar._UM) <> "" Then element.JM = Towar._UM
                    ' Optional line fields are written only when non-blank; otherwise the element
                    ' keeps whatever it already holds.
                    If Trim(Towar._PriceWLIncludingDiscount) <> "" Then element.CenaWWD = CDbl(Towar._PriceWLIncludingDiscount.Replace(".", ","))
                    If Trim(Towar._Description) <> "" Then element.TowarOpis = Towar._Description
                    'atrybuty z pozycji
                    If Not IsNothing(Towar._Atrybuty) Then
                        For Each _Atrybuty_ As Dokument_Assecobs.Pozycja.Atrybut In Towar._Atrybuty
                            Dim Atr As CDNHlmn.ElementAtrybutClass = element.Atrybuty.AddNew()
                            Dim Deff As Object = Sesja.CreateObject("CDN.DefAtrybuty")
                            Dim DeffA As CDNTwrb1.DefAtrybutClass = Deff.Item(" DeA_Kod = '" & TekstSql(_Atrybuty_._Kod) & "' ")
                            Atr.Kod = DeffA.Kod
                            Atr.Wartosc = _Atrybuty_._Wartosc
                        Next
                    End If
                Next

                'atrybuty wlasne DOC
                Dim Atr_DokInt As CDNTwrb1.DokAtrybutClass = D.Atrybuty.AddNew()
                Dim Deff_DokInt As Object = Sesja.CreateObject("CDN.DefAtrybuty")
                Dim DeffA_DokInt As CDNTwrb1.DefAtrybutClass = Deff_DokInt.Item(" DeA_Kod = 'WMS_DocId' ")
                Atr_DokInt.Kod = DeffA_DokInt.Kod
                Atr_DokInt.Wartosc = Dokument._DocId

                Dim Atr_DocNumber As CDNTwrb1.DokAtrybutClass = D.Atrybuty.AddNew()
                Dim Deff_DocNumber As Object = Sesja.CreateObject("CDN.DefAtrybuty")
                Dim DeffA_DocNumber As CDNTwrb1.DefAtrybutClass = Deff_DocNumber.Item(" DeA_Kod = 'WMS_DocNumber' ")
                Atr_DocNumber.Kod = DeffA_DocNumber.Kod
                Atr_DocNumber.Wartosc = Dokument._DocNumber

                Sesja.Save()

                If pomTrnID.Trim <> "" Then pomTrnID &= ","
                ' Appended in the same "ID":n form as corrections, so the caller can collect IDs
                ' from both paths in one string.
                pomTrnID &= """ID"":" & D.ID

            Catch ex As Exception
                ' Same reporting as the correction path, with -1 passed in the related-document
                ' argument because this path reads no _RelatedDocId.
                Tabela_Result(Dokument._DocType_Rodzaj, Dokument._DocId, -1, Dokument._DocNumber, Dokument._ClientCode, "Dodaj_Dok_AssecoBS ###### " & pomTrnID_Duplikacja.Trim & vbCrLf & " ###### " & vbCrLf & ex.Message)
                ret = ex.Message
            End Try
        Else
            ' A document with this WMS_DocId already exists: it is reported, appended to
            ' pomTrnID_Duplikacja, and "" is returned.
            Tabela_Result(Dokument._DocType_Rodzaj, Dokument._DocId, -1, Dokument._DocNumber, Dokument._ClientCode, "Dodaj_Dok_AssecoBS ###### zapis duplikacji dokumentów... ( DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Dokument._DocId & "')")
            _writeFileLOG("zapis duplikacji dokumentów... ( DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Dokument._DocId & "')", Nothing)
            If pomTrnID_Duplikacja.Trim <> "" Then pomTrnID_Duplikacja &= ","
            pomTrnID_Duplikacja &= """DocId"":" & Dokument._DocId
            _writeFileLOG("koniec zapiu duplikacji dokumentów...", Nothing)
        End If
        Return ret
    End Function

End Module
