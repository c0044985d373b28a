' Receives a WMS document-creation request as SOAP body text, logs in through Logowanie_Do_Optimy
' and parses the text into Dokument_Assecobs objects, each with Pozycja lines that carry Atrybut
' entries. Each parsed document is then checked against CDN.TraNag joined to CDN.DokAtrybuty by
' its WMS_DocId attribute. It is created through Dodaj_Dok_AssecoBS, or through
' Dodaj_DokKorWZ_AssecoBS when it is a correction. Results build up in four strings that become
' one JSON-like reply through Return_Blad or Return_OK_Tekst. Once login succeeds, every exit path
' calls Wylogowanie_Z_Optimy before returning.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml

Partial Module GenerujDokumenty

    ''' <summary>
    ''' _Funkcja_Wolajaca and _KEY are used only by the login call. _form goes to login, logging and
    ''' logout.
    ''' </summary>
    Public Function Dodaj_dokumentHA_Assecobs(ByVal _SOAP_1_1_Body As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        _writeFileLOG("dodaj_dokumentHA_Assecobs(_SOAP_1_1_Body:=" & _SOAP_1_1_Body.Trim() & " )", _form)

        Dim Odpowiedz As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        ' A failed login returns the login reply unchanged and does not call Wylogowanie_Z_Optimy.
        If Odpowiedz <> _Odp_OK Then
            Return Odpowiedz
        End If

        Try
            ' Stays Nothing until the first document header is parsed, and grows by one slot per
            ' header.
            Dim Dokumenty_Assecobs() As Dokument_Assecobs = Nothing

            Try
                Dim XmlDoc As New XmlDocument
                ' With no resolver, LoadXml never fetches external DTDs or entities referenced by
                ' the body.
                XmlDoc.XmlResolver = Nothing

                ' The prefixed escaped forms are replaced before the bare "&lt;", so
                ' "&lt;ass:" becomes "<" and not "<ass:". This lets an escaped body parse as
                ' XML with unprefixed element names. Keep this order if you add prefixes.
                Dim _Tresc_XML As String = _SOAP_1_1_Body.Replace("<ass:", "<").Replace("<abs:", "<").Replace("</ass:", "</").Replace("</abs:", "</").Replace("&lt;ass:", "<").Replace("&lt;abs:", "<").Replace("&lt;/ass:", "</").Replace("&lt;/abs:", "</").Replace("&gt;", ">").Replace("&lt;", "<")
                XmlDoc.LoadXml(_Tresc_XML)

                ' The root name is trimmed and upper-cased, so the match ignores case.
                If XmlDoc.DocumentElement.Name.Trim().ToUpper() = "WMS_DOC_CREATE" Then
                    ' Each loop variable is typed XmlElement, so every child node is cast. An XML
                    ' declaration, comment or processing instruction at any level throws
                    ' InvalidCastException, which the Catch below reports. Insignificant
                    ' whitespace is discarded by LoadXml, because PreserveWhitespace defaults to
                    ' False.
                    For Each Element_WMS_DOC_CREATE As System.Xml.XmlElement In XmlDoc.ChildNodes
                        For Each Element_Dokument As System.Xml.XmlElement In Element_WMS_DOC_CREATE
                            ' Names at the second and third levels are not checked. Every
                            ' third-level element becomes one Dokument_Assecobs.
                            For Each Element_DokNag As System.Xml.XmlElement In Element_Dokument
                                Dim _Dokument_Assecobs As New Dokument_Assecobs
                                For Each Element_Pole As System.Xml.XmlElement In Element_DokNag
                                    Dim _Nazwa As String = Element_Pole.Name.Trim().ToUpper()
                                    ' Values are upper-cased as well as trimmed, so DocId,
                                    ' ClientCode and the others are stored in upper case.
                                    ' Attribute values read further down keep their case.
                                    Dim _Wartosc As String = Element_Pole.InnerText.Trim().ToUpper()

                                    Select Case _Nazwa
                                        Case "DocType".ToUpper()
                                            ' DocType picks a pair of numeric codes. Several types
                                            ' share a Rodzaj but differ in TypDokumentu: IGR and
                                            ' SR both give Rodzaj 303000, with TypDokumentu 303
                                            ' and 100303 respectively. An unrecognised DocType
                                            ' leaves both fields as Dokument_Assecobs initialises
                                            ' them.
                                            Select Case _Wartosc
                                                Case "GR".ToUpper()
                                                    _Dokument_Assecobs._DocType_TypDokumentu = 307
                                                    _Dokument_Assecobs._DocType_Rodzaj = 307000
                                                Case "GI".ToUpper()
                                                    _Dokument_Assecobs._DocType_TypDokumentu = 306
                                                    _Dokument_Assecobs._DocType_Rodzaj = 306000
                                                Case "IGR".ToUpper()
                                                    _Dokument_Assecobs._DocType_TypDokumentu = 303
                                                    _Dokument_Assecobs._DocType_Rodzaj = 303000
                                                Case "IGI".ToUpper()
                                                    _Dokument_Assecobs._DocType_TypDokumentu = 304
                                                    _Dokument_Assecobs._DocType_Rodzaj = 304000
                                                Case "CO".ToUpper()
                                                    _Dokument_Assecobs._DocType_TypDokumentu = 308
                                                    _Dokument_Assecobs._DocType_Rodzaj = 308000
                                                Case "SR".ToUpper()
                                                    _Dokument_Assecobs._DocType_TypDokumentu = 100303
                                                    _Dokument_Assecobs._DocType_Rodzaj = 303000
                                                Case "DR".ToUpper()
                                                    _Dokument_Assecobs._DocType_TypDokumentu = 100304
                                                    _Dokument_Assecobs._DocType_Rodzaj = 304000
                                                Case "WTGR".ToUpper()
                                                    _Dokument_Assecobs._DocType_TypDokumentu = 110312
                                                    _Dokument_Assecobs._DocType_Rodzaj = 312000
                                                Case "WTGI".ToUpper()
                                                    _Dokument_Assecobs._DocType_TypDokumentu = 120312
                                                    _Dokument_Assecobs._DocType_Rodzaj = 312000
                                            End Select
                                        Case "description".ToUpper()
                                            _Dokument_Assecobs._Descryption = _Wartosc
                                        Case "DocId".ToUpper()
                                            _Dokument_Assecobs._DocId = _Wartosc
                                        Case "RelatedDocId".ToUpper()
                                            _Dokument_Assecobs._RelatedDocId = _Wartosc
                                        Case "DocExternalNo".ToUpper()
                                            _Dokument_Assecobs._DocExternalNo = _Wartosc
                                        Case "DocDate".ToUpper()
                                            ' Swaps the ISO date-time separator "T" for a space.
                                            ' Because the value is already upper-cased, a
                                            ' lowercase "t" is swapped too.
                                            _Dokument_Assecobs._DocDate = _Wartosc.Replace("T", " ")
                                        Case "Warehouse".ToUpper()
                                            _Dokument_Assecobs._Warehouse = _Wartosc
                                        Case "Correcting".ToUpper()
                                            _Dokument_Assecobs._Correcting = _Wartosc
                                        Case "RelatedWarehouse".ToUpper()
                                            _Dokument_Assecobs._RelatedWarehouse = _Wartosc
                                        Case "ClientCode".ToUpper()
                                            _Dokument_Assecobs._ClientCode = _Wartosc
                                        Case "KodKontrahentaOptima".ToUpper()
                                            _Dokument_Assecobs._KodKontrahentaOptima = _Wartosc
                                        Case "DeliveryClientCode".ToUpper()
                                            _Dokument_Assecobs._DeliveryClientCode = _Wartosc
                                        Case "Country".ToUpper()
                                            _Dokument_Assecobs._Country = _Wartosc
                                        Case "DeliveryDate".ToUpper()
                                            _Dokument_Assecobs._DeliveryDate = _Wartosc
                                        Case "DocNumber".ToUpper()
                                            _Dokument_Assecobs._DocNumber = _Wartosc
                                        Case "SymWL".ToUpper()
                                            _Dokument_Assecobs._Waluta = _Wartosc
                                        Case "KursWL".ToUpper()
                                            _Dokument_Assecobs._KursWaluty = _Wartosc
                                        Case "ArrayWMSDocLines".ToUpper()
                                            ' Each child of ArrayWMSDocLines becomes one Pozycja,
                                            ' whatever its element name.
                                            For Each Element_DokElem As System.Xml.XmlElement In Element_Pole
                                                Dim _DokElem As New Dokument_Assecobs.Pozycja

                                                For Each Element_Pole_Poz As System.Xml.XmlElement In Element_DokElem.ChildNodes
                                                    Dim _Nazwa_Pole_Poz As String = Element_Pole_Poz.Name.Trim().ToUpper()
                                                    Dim _Wartosc_Pole_Poz As String = Element_Pole_Poz.InnerText.Trim().ToUpper()

                                                    Select Case _Nazwa_Pole_Poz
                                                        Case "No".ToUpper()
                                                            _DokElem._No = _Wartosc_Pole_Poz
                                                        ' RelatedNo is read but not stored. Field names
                                                        ' matching no Case are skipped silently, at every
                                                        ' level.
                                                        Case "RelatedNo".ToUpper()

                                                        Case "MaterialCode".ToUpper()
                                                            _DokElem._MaterialCode = _Wartosc_Pole_Poz
                                                        Case "UM".ToUpper()
                                                            _DokElem._UM = _Wartosc_Pole_Poz
                                                        Case "Quantity".ToUpper()
                                                            _DokElem._Quantity = _Wartosc_Pole_Poz
                                                        Case "Description".ToUpper()
                                                            _DokElem._Description = _Wartosc_Pole_Poz.Trim()
                                                        Case "PriceWLIncludingDiscount".ToUpper()
                                                            _DokElem._PriceWLIncludingDiscount = _Wartosc_Pole_Poz.Trim()
                                                        Case "ArrayWMSDocLinesAttr".ToUpper()
                                                            For Each Element_ArAtr As System.Xml.XmlElement In Element_Pole_Poz.ChildNodes
                                                                Dim _Atrybut As New Dokument_Assecobs.Pozycja.Atrybut

                                                                For Each Element_Pole_Atr As System.Xml.XmlElement In Element_ArAtr.ChildNodes
                                                                    Dim _Nazwa_Pole_Atr As String = Element_Pole_Atr.Name.Trim().ToUpper()
                                                                    Dim _Wartosc_Pole_Atr As String = Element_Pole_Atr.InnerText.Trim()

                                                                    Select Case _Nazwa_Pole_Atr
                                                                        Case "AttributeName".ToUpper()
                                                                            _Atrybut._Kod = _Wartosc_Pole_Atr.Trim()
                                                                        Case "AttributeValue".ToUpper()
                                                                            _Atrybut._Wartosc = _Wartosc_Pole_Atr.Trim()
                                                                        Case "Operator".ToUpper()
                                                                            _Atrybut._Operator = _Wartosc_Pole_Atr.Trim()
                                                                    End Select
                                                                Next

                                                                _DokElem.AddNewAtrybut(_Atrybut)
                                                            Next
                                                    End Select
                                                Next

                                                _Dokument_Assecobs.AddNewPozycja(_DokElem)
                                            Next
                                    End Select
                                Next

                                ' Grows the array by exactly one before storing. The first header
                                ' gives ReDim(0), length 1. For the third header, length 2 becomes
                                ' ReDim Preserve(2), length 3, and the document lands at index 2.
                                If IsNothing(Dokumenty_Assecobs) Then
                                    ReDim Dokumenty_Assecobs(0)
                                Else
                                    ReDim Preserve Dokumenty_Assecobs(Dokumenty_Assecobs.Length)
                                End If
                                Dokumenty_Assecobs(Dokumenty_Assecobs.Length - 1) = _Dokument_Assecobs
                            Next
                        Next
                    Next
                Else
                    ' A body whose root is not WMS_DOC_CREATE is rejected after logging out.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("To nie jest dokument WMS_DOC_CREATE !")
                End If
            Catch ex As Exception
                ' Any parse or mapping failure logs the full body, logs out and returns the
                ' exception message as an error.
                _writeFileLOG("błąd kompletowania dokumentu dodaj_dokumentHA_Assecobs(_SOAP_1_1_Body:=" & _SOAP_1_1_Body.Trim() & " )", _form)
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try

            _writeFileLOG("koniec kompletowania dokumentu dodaj_dokumentHA_Assecobs.", _form)

            Dim Text_Ret As String = ""
            Dim Text_Ret_DocId As String = ""
            Dim Text_Ret_Duplikacja_DocId As String = ""
            Dim Text_Ret_Blad As String = ""

            ' If the root held no document headers, the array is still Nothing here. The loop then
            ' throws, and the outer Catch turns that into an error reply after logging out.
            For Each Dokument As Dokument_Assecobs In Dokumenty_Assecobs
                ' A Correcting value of zero takes the new-document path. Any other value takes
                ' the correction path, keyed by RelatedDocId.
                If Dokument._Correcting = 0 Then
                    _writeFileLOG("Rozpoczynam Dodaj_Dok_AssecoBS ...", _form)
                    _writeFileLOG("Baza w której szukam:" & _Serwer_Baza, _form)
                    ' Looks for an existing document with TrN_Bufor <> 0 whose WMS_DocId attribute
                    ' equals this DocId. Single quotes are doubled so the value stays inside the
                    ' SQL string literal.
                    Dim Tabela As DataTable = Tabela_Select_Local("*", "CDN.TraNag INNER JOIN CDN.DokAtrybuty ON CDN.TraNag.TrN_TrNID = CDN.DokAtrybuty.DAt_TrNId", " TrN_Bufor <> 0 and " & " DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Replace(Dokument._DocId, "'", "''") & "'", "", False, 0, 0)
                    If Tabela.Rows.Count = 0 Then
                        ' Whatever Dodaj_Dok_AssecoBS returns is appended to Text_Ret_Blad. Any
                        ' non-blank result there makes the final reply an error.
                        Text_Ret_Blad &= Dodaj_Dok_AssecoBS(Dokument, Text_Ret_DocId, Text_Ret_Duplikacja_DocId)
                        _writeFileLOG("Koniec Dodaj_Dok_AssecoBS.", _form)
                    Else
                        ' A match means the DocId is already present. The document is skipped, and
                        ' the search condition is appended to Text_Ret to be reported in the
                        ' reply.
                        Text_Ret &= "  TrN_Bufor <> 0 and " & " DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Dokument._DocId & "'"
                        _writeFileLOG("BŁĄD! Znalazłem już taki dokument do dodania (  TrN_Bufor <> 0 and " & " DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Dokument._DocId & "').", _form)
                    End If
                Else
                    _writeFileLOG("Rozpoczynam Dodaj_DokKorWZ_AssecoBS ...", _form)
                    _writeFileLOG("Baza w której szukam:" & _Serwer_Baza, _form)
                    ' The correction path uses the opposite buffer filter, TrN_Bufor = 0. It needs
                    ' an existing document whose WMS_DocId equals RelatedDocId.
                    Dim Tabela As DataTable = Tabela_Select_Local("*", "CDN.TraNag INNER JOIN CDN.DokAtrybuty ON CDN.TraNag.TrN_TrNID = CDN.DokAtrybuty.DAt_TrNId", " TrN_Bufor = 0 and " & " DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Replace(Dokument._RelatedDocId, "'", "''") & "'", "", False, 0, 0)
                    If Tabela.Rows.Count > 0 Then
                        _writeFileLOG("Znalazłem dokument do skorygowania.", _form)
                        ' As on the new-document path, the correction function's return text is
                        ' appended to Text_Ret_Blad.
                        Text_Ret_Blad &= Dodaj_DokKorWZ_AssecoBS(Dokument, Text_Ret_DocId, Text_Ret_Duplikacja_DocId)
                    Else
                        ' With no document to correct, the correction is skipped and the unmatched
                        ' condition goes into Text_Ret.
                        Text_Ret &= "  TrN_Bufor = 0 and " & " DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Dokument._RelatedDocId & "'"
                        _writeFileLOG("BŁĄD! NIE Znalazłem dokumentu do skorygowania (  TrN_Bufor = 0 and " & " DAt_Kod = 'WMS_DocId' and DAt_WartoscTxt = '" & Dokument._RelatedDocId & "').", _form)
                    End If
                    _writeFileLOG("Koniec Dodaj_DokKorWZ_AssecoBS.", _form)
                End If
            Next

            ' One logout covers the whole batch. It runs after every document has been attempted,
            ' whatever their individual outcomes.
            Wylogowanie_Z_Optimy(_form)

            If Text_Ret_Blad.Trim() <> "" Then
                ' The accumulated error text is placed between JSON quotes without escaping. The
                ' IDs go inside the [{ }] brackets exactly as accumulated.
                Return Return_Blad("{""TrN_TrNID's"":[{" & Text_Ret_DocId & "}],""Błęy dokumentów"":{""Błędy"":""" & Text_Ret_Blad & """}}")
            Else
                If Text_Ret_Duplikacja_DocId.Trim() <> "" Then
                    If Text_Ret.Trim() <> "" Then
                        ' Duplicates combined with skipped documents still produce an error reply,
                        ' though some documents may have been created.
                        Return Return_Blad("{""Poprawnie wygenerowane TrN_TrNID's"":{""TrN_TrNID's"":[{" & Text_Ret_DocId & "}]},""Duplikacja DocId's"":{""DocId's"":[{" & Text_Ret_Duplikacja_DocId & "}]},""Błąd dokumentów"":{""Dokumenty"":""" & Text_Ret & """}}")
                    Else
                        Return Return_Blad("{""Poprawnie wygenerowane TrN_TrNID's"":{""TrN_TrNID's"":[{" & Text_Ret_DocId & "}]},""Duplikacja DocId's"":{""DocId's"":[{" & Text_Ret_Duplikacja_DocId & "}]}}")
                    End If
                Else
                    If Text_Ret.Trim() <> "" Then
                        Return Return_Blad("{""TrN_TrNID's"":[{" & Text_Ret_DocId & "}],""Błąd dokumentów"":{""Dokumenty"":""" & Text_Ret & """}}")
                    Else
                        ' Success is reported only when all three problem strings are blank.
                        Return Return_OK_Tekst("{""TrN_TrNID's"":[{" & Text_Ret_DocId & "}]}")
                    End If
                End If
            End If
        Catch ex As Exception
            ' Covers failures after parsing, including the query and creation calls. The session
            ' is closed and the exception message returned.
            Wylogowanie_Z_Optimy(_form)
            Return Return_Blad(ex.Message)
        End Try

    End Function


End Module
