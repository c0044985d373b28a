' Edits an existing ZapisKB record, found by its BZp_BZpID, using field values sent as JSON. The
' caller's key is first checked against an active session, and then the code logs in. It loads the
' record and its Numerator, then walks the decoded list in order. Each non-empty value is routed
' to the matching property of the record, its subject's address or the numerator by a Select Case
' on the upper-cased field name. The module-level Sesja supplies every object lookup and the
' single Save. Tekst_Filtra builds the quoted text used in the currency filters, and helpers build
' the OK or error reply.
Option Explicit On

Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization
Imports System.Reflection
Imports System.Collections
Imports System.Web.UI.WebControls
Imports JK_Tools


Partial Module GenerujDokumenty


    ''' <summary>
    ''' Module-wide session object. Every CreateObject lookup and the Save below go through it. It
    ''' is not assigned in this function, and the function only reads it after the log-in call has
    ''' returned _Odp_OK.
    ''' </summary>
    Public Sesja As CDNBase.AdoSession

    '-- Pozycja KB ----------------------------------------------------------------------------------------------
    Function KB_Zapis_edytuj_Class(ByVal _BZp_BZpID As Integer, ByVal _JSON As String,
                            ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String

        '-- trace -----------------------------------------------------------------
        _writeFileLOG(_Funkcja_Wolajaca & " (" & "_JSON = " & _JSON & ")", _form)

        '-- dekodowanie zawartości JSON ------------------------------------------

        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            ' Each decoded element is read as an indexable entry: position 1 holds the field name
            ' and position 2 the new value. Position 0 is not read here.
            Dim _tablica As ArrayList = CType(dekoduj_dane(_JSON), ArrayList)
            ' The log-in result is compared with _Odp_OK. Any other value is handed back to the
            ' caller unchanged in the Else branch.
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)


            If _Odp = _Odp_OK Then
                ' All record work sits inside this Try, so a failing lookup or conversion still
                ' reaches the log-out call in the Catch before the error text is returned.
                Try

                    '-- logika właściwa ------------------------------------------------------------------------------

                    Dim ZapisyKB As OP_KASBOLib.ZapisyKB
                    ZapisyKB = CType(Sesja.CreateObject("CDN.ZapisyKB"), OP_KASBOLib.ZapisyKB)

                    Dim ZapisKB As OP_KASBOLib.ZapisKB

                    ' The record is fetched by a filter string, so an id of 57 gives
                    ' "BZp_BZpID=57". An existing record is edited here; none is created.
                    ZapisKB = CType(ZapisyKB.Item("BZp_BZpID=" & _BZp_BZpID), OP_KASBOLib.ZapisKB)

                    Dim Numerator As OP_KASBOLib.Numerator
                    ' The numerator is taken once, before the loop. The BZp_BRaID and BZp_DDfID
                    ' cases below therefore change this same object, which belongs to the record.
                    Numerator = CType(ZapisKB.Numerator, OP_KASBOLib.Numerator)

                    ' Entries are applied in list order. Order matters for the address cases,
                    ' which write to whatever subject the record holds at that moment. If
                    ' BZp_PodmiotID comes after them in the list, the address values land on the
                    ' previous subject.
                    For Each pole As Object In _tablica

                        ' Entries whose value trims to an empty string are skipped, so this call
                        ' can never clear a field to empty. Field names that match no Case fall
                        ' through the Select Case and are ignored too.
                        If Not (pole(2).ToString.Trim = "") Then

                            '--------------------------------------------------------------------------------------------------
                            '-- Dokument
                            '--------------------------------------------------------------------------------------------------
                            Select Case pole(1).ToString.Trim.ToUpper()

                                '-- 2 przeliczanie zawartości pola: 
                                Case "BZp_RelTyp".Trim.ToUpper()
                                    ' Numeric fields go through CInt, which throws on non-numeric
                                    ' text and rounds fractional text. A throw stops the whole
                                    ' edit before Save is reached.
                                    ZapisKB.RelTyp = CInt(pole(2).ToString.Trim)
                                Case "BZp_RelID".Trim.ToUpper()
                                    ZapisKB.RelID = CInt(pole(2).ToString.Trim)
                                Case "BZp_BRpID".Trim.ToUpper()
                                    ' Lookup ids pass through CInt and back through CStr, so the
                                    ' filter only ever holds integer text. For example, " 12 "
                                    ' becomes "BRp_BRpID=12", and a non-numeric value ends in the
                                    ' Catch.
                                    ZapisKB.RaportKB = CType(Sesja.CreateObject("cdn.RaportyKB").Item("BRp_BRpID=" & CStr(CInt(pole(2).ToString.Trim))),
                                                            OP_KASBOLib.RaportKB)

                                Case "BZp_BRaID".Trim.ToUpper()
                                    Dim Rachunek As Object
                                    Rachunek = Sesja.CreateObject("CDN.Rachunki").Item("BRa_BRaID=" & CStr(CInt(pole(2).ToString.Trim)))
                                    ZapisKB.Rachunek = CType(Rachunek, OP_KASBOLib.Rachunek)
                                    ' Choosing an account also sets the numerator's register to
                                    ' that account's Symbol, which is read late-bound because
                                    ' Rachunek is declared As Object.
                                    Numerator.Rejestr = CStr(Rachunek.Symbol)

                                Case "BZp_Typ".Trim.ToUpper()
                                    ZapisKB.Typ = CInt(pole(2).ToString.Trim)

                                Case "BZp_KKrID".Trim.ToUpper()
                                    ZapisKB.KartaKr = CType(Sesja.CreateObject("CDN.Karty").item("KKr_KKrId=" & CStr(CInt(pole(2).ToString.Trim))),
                                                            OP_KASBOLib.KartaKr)

                                Case "BZp_KartaNr".Trim.ToUpper()
                                    ZapisKB.KartaKrNr = pole(2).ToString.Trim

                                Case "BZp_KartaDW".Trim.ToUpper()
                                    ' Dates are parsed by CDate under the current culture, so the
                                    ' accepted text format depends on the server's settings.
                                    ZapisKB.KartaKrDW = CDate(pole(2).ToString.Trim)

                                Case "BZp_DDfID".Trim.ToUpper()
                                    Dim DefinicjaDok As CDNHeal.DefinicjaDokumentu
                                    DefinicjaDok = CType(Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_DDfID=" & CStr(CInt(pole(2).ToString.Trim))),
                                                            CDNHeal.DefinicjaDokumentu)
                                    ' The document definition is set on the numerator, not on the
                                    ' record itself.
                                    Numerator.DefinicjaDokumentu = DefinicjaDok

                                Case "BZp_NumerObcy".Trim.ToUpper()
                                    ZapisKB.NumerObcy = pole(2).ToString.Trim

                                Case "BZp_PodmiotTyp".Trim.ToUpper()
                                    ZapisKB.PodTypZrodla = CInt(pole(2).ToString.Trim)

                                Case "BZp_PodmiotID".Trim.ToUpper()
                                    ' The subject is always looked up in the CDN.Kontrahenci
                                    ' collection, whatever value BZp_PodmiotTyp carries.
                                    ZapisKB.Podmiot = CType(Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KnTid=" & CStr(CInt(pole(2).ToString.Trim))),
                                                            CDNHeal.IPodmiot)
                                Case "BZp_PodmiotRachunekLp".Trim.ToUpper()
                                    ZapisKB.PodmiotRachunekLp = CInt(pole(2).ToString.Trim)

                                Case "BZp_BNaID".Trim.ToUpper()
                                    ZapisKB.Bank = CType(Sesja.CreateObject("CDN.Banki").item("BNa_BNaId=" & CStr(CInt(pole(2).ToString.Trim))),
                                                            CDNHeal.IBank)
                                Case "BZp_RachunekNr".Trim.ToUpper()
                                    ZapisKB.RachunekNr = pole(2).ToString.Trim

                                Case "BZp_IBAN".Trim.ToUpper()
                                    ZapisKB.IBAN = pole(2).ToString.Trim

                                Case "BZp_Nazwa1".Trim.ToUpper()
                                    ZapisKB.Nazwa1 = pole(2).ToString.Trim
                                Case "BZp_Nazwa2".Trim.ToUpper()
                                    ZapisKB.Nazwa2 = pole(2).ToString.Trim
                                Case "BZp_Nazwa3".Trim.ToUpper()
                                    ZapisKB.Nazwa3 = pole(2).ToString.Trim

                                Case "BZp_Kraj".Trim.ToUpper()
                                    ' Address fields are written through the record's current
                                    ' Podmiot, cast to IAdres, so the record must already hold a
                                    ' subject when these entries are reached.
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).Kraj = pole(2).ToString.Trim
                                Case "BZp_Wojewodztwo".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).Wojewodztwo = pole(2).ToString.Trim
                                Case "BZp_Powiat".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).Powiat = pole(2).ToString.Trim
                                Case "BZp_Gmina".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).Gmina = pole(2).ToString.Trim
                                Case "BZp_Ulica".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).Ulica = pole(2).ToString.Trim
                                Case "BZp_NrDomu".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).NrDomu = pole(2).ToString.Trim
                                Case "BZp_NrLokalu".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).NrLokalu = pole(2).ToString.Trim
                                Case "BZp_Miasto".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).Miasto = pole(2).ToString.Trim
                                Case "BZp_KodPocztowy".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).KodPocztowy = pole(2).ToString.Trim
                                Case "BZp_Poczta".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).Poczta = pole(2).ToString.Trim
                                Case "BZp_Adres2".Trim.ToUpper()
                                    CType(ZapisKB.Podmiot.Adres, CDNHeal.IAdres).Dodatkowe = pole(2).ToString.Trim

                                Case "BZp_KatID".Trim.ToUpper()
                                    ZapisKB.Kategoria = CType(Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CStr(CInt(pole(2).ToString.Trim))),
                                                           CDNHeal.Kategoria)

                                Case "BZp_DataDok".Trim.ToUpper()
                                    ZapisKB.DataDok = CDate(pole(2).ToString.Trim)
                                '--------------------------------------------------------------------------------------------------
                                '-- Kwoty
                                '--------------------------------------------------------------------------------------------------
                                Case "BZp_KwotaSys".Trim.ToUpper()
                                    ZapisKB.KwotaSys = CDec(pole(2).ToString.Trim.Replace(".", ","))
                                Case "BZp_Kwota".Trim.ToUpper()
                                    ' The dot is turned into a comma before CDec. Under a culture
                                    ' whose decimal separator is a comma, "12.50" is read as
                                    ' 12,50. BZp_KwotaSys and BZp_KursL get the same replacement.
                                    ZapisKB.Kwota = CDec(pole(2).ToString.Trim.Replace(".", ","))

                                Case "BZp_Waluta".Trim.ToUpper()
                                    ' The currency is looked up by its symbol, quoted by
                                    ' Tekst_Filtra. For example, PLN gives "WNa_Symbol='PLN'".
                                    ' BZp_WalutaDok uses the same lookup.
                                    ZapisKB.Waluta = CType(Sesja.CreateObject("CDN.Waluty").item("WNa_Symbol=" & Tekst_Filtra(pole(2).ToString.Trim)),
                                                           CDNHeal.Waluta)

                                Case "BZp_WalutaDok".Trim.ToUpper()
                                    ZapisKB.WalutaDok = CType(Sesja.CreateObject("CDN.Waluty").item("WNa_Symbol=" & Tekst_Filtra(pole(2).ToString.Trim)),
                                                      CDNHeal.Waluta)

                                Case "BZp_KursL".Trim.ToUpper()
                                    ZapisKB.KursL = CDbl(pole(2).ToString.Trim.Replace(".", ","))
                                Case "BZp_KursM".Trim.ToUpper()
                                    ' Unlike KursL, which is parsed as a Double, KursM goes
                                    ' through CInt as a whole number.
                                    ZapisKB.KursM = CInt(pole(2).ToString.Trim)

                                Case "BZp_Kierunek".Trim.ToUpper()
                                    ZapisKB.Kierunek = CInt(pole(2).ToString.Trim)

                                Case "BZp_Rozliczono".Trim.ToUpper()
                                    ZapisKB.Rozliczono = CInt(pole(2).ToString.Trim)

                                Case "BZp_DataKur".Trim.ToUpper()
                                    ZapisKB.DataKur = CDate(pole(2).ToString.Trim)

                                Case "BZp_Opis".Trim.ToUpper()
                                    ZapisKB.Opis = pole(2).ToString.Trim()

                                Case "BZp_KontoPrzeciwstawne".Trim.ToUpper()
                                    ZapisKB.KontoPrzeciwstawne = pole(2).ToString.Trim()

                                Case "BZp_MagazynWalut".Trim.ToUpper()
                                    ZapisKB.MagazynWalut = CInt(pole(2).ToString.Trim)

                                Case "BZp_WgKursuMW".Trim.ToUpper()
                                    ZapisKB.WgKursuMW = CInt(pole(2).ToString.Trim)

                                Case "BZp_Wynagrodzenie".Trim.ToUpper()
                                    ZapisKB.Wynagrodzenie = CInt(pole(2).ToString.Trim)

                                Case "BZp_KolumnaKPR".Trim.ToUpper()
                                    ZapisKB.KolumnaKPR = CInt(pole(2).ToString.Trim)

                            End Select

                        End If

                    Next

                    ' Changes are saved once, after every entry has been applied. An exception
                    ' raised anywhere in the loop skips this Save.
                    Sesja.Save()

                    ' The session is logged out before the reply is built, and ZapisKB.ID is still
                    ' read afterwards for that reply.
                    Wylogowanie_Z_Optimy(_form)

                    ' The reply carries the record id as a small JSON object, wrapped by
                    ' Return_OK_Tekst. For example, ID 57 gives {"BZp_BZpID":57}.
                    Return Return_OK_Tekst("{""BZp_BZpID"":" & CStr(ZapisKB.ID) & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    ' Only the exception message reaches the caller, not its type or stack.
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _Odp
            End If
        Else
            ' This branch is reached when the key does not match an active session. The JSON has
            ' already been written to the log at this point but is never decoded.
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    ''' <summary>
    ''' Returns the value as a quoted filter literal with each inner single quote doubled. A value
    ''' already wrapped in single quotes is first unwrapped and unescaped, so quoting twice gives
    ''' the same result: O'B and 'O''B' both become 'O''B'.
    ''' </summary>
    Private Function Tekst_Filtra(ByVal _wartosc As String) As String
        Dim _tekst As String = _wartosc
        ' The length check keeps a lone "'" from counting as both the opening and the closing
        ' quote. It is not unwrapped and comes out as four quote characters.
        If _tekst.Length >= 2 AndAlso _tekst.StartsWith("'") AndAlso _tekst.EndsWith("'") Then
            _tekst = _tekst.Substring(1, _tekst.Length - 2).Replace("''", "'")
        End If
        Return "'" & _tekst.Replace("'", "''") & "'"
    End Function

End Module
