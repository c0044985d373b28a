' Creates one cash/bank record through a COM accounting session from JSON name/value pairs and
' returns the new record's ID. The public function checks the caller's session key, decodes the
' JSON into a parameter list and logs into the accounting system. It then walks the list,
' assigning each non-empty value to the matching property of a freshly added record, saves the
' session and logs out. Success and error replies are built by Return_OK_Tekst and Return_Blad,
' while a failed login passes the login reply back unchanged. The private helper turns a text
' value into a quoted literal for the currency lookup filters.
Imports System.Web.Script.Serialization
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.UI

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization.Json
Imports System.Web.Configuration
Imports ADODB

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Builds a single-quoted literal with inner quotes doubled. Input that is already wrapped in
    ''' one pair of quotes is unwrapped and unescaped first, so it is not quoted twice. For example,
    ''' PLN and 'PLN' both give 'PLN', and O'Neil gives 'O''Neil'. A lone ' is too short to unwrap
    ''' and becomes four quotes.
    ''' </summary>
    Private Function KB_Literal_Tekstowy(_Wartosc As String) As String
        Dim v As String = _Wartosc
        If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
            v = v.Substring(1, v.Length - 2).Replace("''", "'")
        End If
        Return "'" & v.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Returns a reply string in every branch: an OK reply holding BZp_BZpID, the login reply, or
    ''' an error for a failed step or an expired session.
    ''' </summary>
    Public Function KB_Zapis_dodaj_Class(_JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        ' Logs the caller and the raw JSON before any check, so a call rejected by the session
        ' check is still recorded.
        Call _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        ' The third argument is passed as True, and nothing is decoded or opened until the key is
        ' accepted.
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            ' dekodowanie JSON
            Dim _Lista_Parametry As ArrayList = dekoduj_dane(_JSON)

            ' logowanie do OPTIMA
            Dim OptimaLogowanie As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            ' Any reply other than _Odp_OK is returned as is from the else branch, and no logout
            ' is done there.
            If OptimaLogowanie = _Odp_OK Then

                Try
                    ' Adds one new record to the collection; its numerator is held in numerator so
                    ' the document definition case can set it.
                    Dim kb As OP_KASBOLib.ZapisyKB = Sesja.CreateObject("CDN.ZapisyKB")
                    Dim obiekt As OP_KASBOLib.ZapisKB = kb.AddNew
                    Dim numerator As OP_KASBOLib.Numerator = obiekt.Numerator

                    For Each obiekt_Parametr In _Lista_Parametry

                        ' Parameters with an empty or blank value are skipped, so they leave the
                        ' record's current value untouched. Item (1) is the field name and item
                        ' (2) is the value.
                        If obiekt_Parametr(2).ToString.Trim <> "" Then
                            ' Names are compared after trimming and upper-casing both sides, so
                            ' BZP_TYP and bzp_typ match the same case. Unknown names fall through
                            ' and are ignored. Cases run in list order.
                            Select Case obiekt_Parametr(1).ToString.Trim.ToUpper

                                Case "BZp_RelTyp".Trim.ToUpper : obiekt.RelTyp = CInt(obiekt_Parametr(2).ToString.Trim)
                                Case "BZp_RelID".Trim.ToUpper : obiekt.RelID = CInt(obiekt_Parametr(2).ToString.Trim)
                                ' ID fields are converted with CInt, which throws on non-numeric
                                ' text, and are then looked up with a filter such as BRp_BRpID=5.
                                ' The exception is caught below and becomes an error reply.
                                Case "BZp_BRpID".Trim.ToUpper : obiekt.RaportKB = Sesja.CreateObject("cdn.RaportyKB").Item("BRp_BRpID=" & CInt(obiekt_Parametr(2).ToString.Trim))
                                Case "BZp_BRaID".Trim.ToUpper
                                    obiekt.Rachunek = Sesja.CreateObject("CDN.Rachunki").Item("BRa_BRaID=" & CInt(obiekt_Parametr(2).ToString.Trim))

                                Case "BZp_Typ".Trim.ToUpper : obiekt.Typ = CInt(obiekt_Parametr(2).ToString.Trim)
                                Case "BZp_KKrID".Trim.ToUpper : obiekt.KartaKr = Sesja.CreateObject("CDN.Karty").item("KKr_KKrId=" & CInt(obiekt_Parametr(2).ToString.Trim))
                                Case "BZp_KartaNr".Trim.ToUpper : obiekt.KartaKrNr = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_KartaDW".Trim.ToUpper : obiekt.KartaKrDW = CDate(obiekt_Parametr(2).ToString.Trim)

                                Case "BZp_DDfID".Trim.ToUpper
                                    ' Sets both the numerator's document definition and its
                                    ' register (the definition's Symbol) from a single ID.
                                    Dim oDefinicja As CDNHeal.DefinicjaDokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_DDfID=" & CInt(obiekt_Parametr(2).ToString.Trim))
                                    numerator.DefinicjaDokumentu = oDefinicja
                                    numerator.Rejestr = oDefinicja.Symbol
                                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                Case "BZp_NumerObcy".Trim.ToUpper : obiekt.NumerObcy = obiekt_Parametr(2).ToString.Trim

                                Case "BZp_PodmiotTyp".Trim.ToUpper : obiekt.PodTypZrodla = CInt(obiekt_Parametr(2).ToString.Trim)
                                Case "BZp_PodmiotID".Trim.ToUpper : obiekt.Podmiot = Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KnTid=" & CInt(obiekt_Parametr(2).ToString.Trim))
                                Case "BZp_PodmiotRachunekLp".Trim.ToUpper : obiekt.PodmiotRachunekLp = CInt(obiekt_Parametr(2).ToString.Trim)

                                Case "BZp_BNaID".Trim.ToUpper : obiekt.Bank = Sesja.CreateObject("CDN.Banki").item("BNa_BNaId=" & CInt(obiekt_Parametr(2).ToString.Trim))
                                Case "BZp_RachunekNr".Trim.ToUpper : obiekt.RachunekNr = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_IBAN".Trim.ToUpper : obiekt.IBAN = obiekt_Parametr(2).ToString.Trim

                                Case "BZp_Nazwa1".Trim.ToUpper : obiekt.Nazwa1 = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_Nazwa2".Trim.ToUpper : obiekt.Nazwa2 = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_Nazwa3".Trim.ToUpper : obiekt.Nazwa3 = obiekt_Parametr(2).ToString.Trim

                                ' Each address field writes into whatever Podmiot the record holds
                                ' at this point. BZp_PodmiotID must come earlier in the list for
                                ' the address to go to the chosen counterparty.
                                Case "BZp_Kraj".Trim.ToUpper : obiekt.Podmiot.Adres.Kraj = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_Wojewodztwo".Trim.ToUpper : obiekt.Podmiot.Adres.Wojewodztwo = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_Powiat".Trim.ToUpper : obiekt.Podmiot.Adres.Powiat = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_Gmina".Trim.ToUpper : obiekt.Podmiot.Adres.Gmina = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_Ulica".Trim.ToUpper : obiekt.Podmiot.Adres.Ulica = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_NrDomu".Trim.ToUpper : obiekt.Podmiot.Adres.NrDomu = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_NrLokalu".Trim.ToUpper : obiekt.Podmiot.Adres.NrLokalu = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_Miasto".Trim.ToUpper : obiekt.Podmiot.Adres.Miasto = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_KodPocztowy".Trim.ToUpper : obiekt.Podmiot.Adres.KodPocztowy = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_Poczta".Trim.ToUpper : obiekt.Podmiot.Adres.Poczta = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_Adres2".Trim.ToUpper : obiekt.Podmiot.Adres.Dodatkowe = obiekt_Parametr(2).ToString.Trim

                                Case "BZp_KatID".Trim.ToUpper : obiekt.Kategoria = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(obiekt_Parametr(2).ToString.Trim))

                                Case "BZp_DataDok".Trim.ToUpper : obiekt.DataDok = CDate(obiekt_Parametr(2).ToString.Trim)
                                ' Dots are changed to commas before CDec, which parses with the
                                ' current culture. For example, 12.50 becomes 12,50.
                                Case "BZp_KwotaSys".Trim.ToUpper : obiekt.KwotaSys = CDec(obiekt_Parametr(2).ToString.Trim.Replace(".", ","))
                                Case "BZp_Kwota".Trim.ToUpper : obiekt.Kwota = CDec(obiekt_Parametr(2).ToString.Trim.Replace(".", ","))

                                ' Walutki 
                                Case "BZp_Waluta".Trim.ToUpper : obiekt.Waluta = Sesja.CreateObject("CDN.Waluty").item("WNa_Symbol=" & KB_Literal_Tekstowy(obiekt_Parametr(2).ToString.Trim))
                                ' The currency symbol goes through KB_Literal_Tekstowy, giving a
                                ' filter such as WNa_Symbol='EUR'.
                                Case "BZp_WalutaDok".Trim.ToUpper : obiekt.WalutaDok = Sesja.CreateObject("CDN.Waluty").item("WNa_Symbol=" & KB_Literal_Tekstowy(obiekt_Parametr(2).ToString.Trim))

                                Case "BZp_KursL".Trim.ToUpper : obiekt.KursL = CDbl(obiekt_Parametr(2).ToString.Trim.Replace(".", ","))
                                ' Unlike KursL, which is parsed as a decimal Double, KursM is
                                ' taken as a whole number.
                                Case "BZp_KursM".Trim.ToUpper : obiekt.KursM = CInt(obiekt_Parametr(2).ToString.Trim)
                                Case "BZp_Kierunek".Trim.ToUpper : obiekt.Kierunek = CInt(obiekt_Parametr(2).ToString.Trim)
                                Case "BZp_Rozliczono".Trim.ToUpper : obiekt.Rozliczono = CInt(obiekt_Parametr(2).ToString.Trim)
                                Case "BZp_DataKur".Trim.ToUpper : obiekt.DataKur = CDate(obiekt_Parametr(2).ToString.Trim)

                                Case "BZp_Opis".Trim.ToUpper : obiekt.Opis = obiekt_Parametr(2).ToString.Trim
                                Case "BZp_KontoPrzeciwstawne".Trim.ToUpper : obiekt.KontoPrzeciwstawne = obiekt_Parametr(2).ToString.Trim

                                Case "BZp_MagazynWalut".Trim.ToUpper : obiekt.MagazynWalut = CInt(obiekt_Parametr(2).ToString.Trim)
                                Case "BZp_WgKursuMW".Trim.ToUpper : obiekt.WgKursuMW = CInt(obiekt_Parametr(2).ToString.Trim)
                                Case "BZp_Wynagrodzenie".Trim.ToUpper : obiekt.Wynagrodzenie = CInt(obiekt_Parametr(2).ToString.Trim)
                                Case "BZp_KolumnaKPR".Trim.ToUpper : obiekt.KolumnaKPR = CInt(obiekt_Parametr(2).ToString.Trim) : CObj(obiekt).rozlicze()

                            End Select
                        End If

                    Next

                    ' Saving comes after every property is set, so obiekt.ID is read only after
                    ' Save below.
                    Sesja.Save()

                    ' wylogownie z OPTIMA 
                    Wylogowanie_Z_Optimy(_form)

                    ' zwracanie wyniku 
                    KB_Zapis_dodaj_Class = Return_OK_Tekst("{""BZp_BZpID"":" & obiekt.ID & "}")

                Catch ex As Exception

                    ' wylogownie z OPTIMA 
                    Wylogowanie_Z_Optimy(_form)

                    ' Any exception from the lookups, conversions or Save logs out first, then
                    ' returns the exception message as an error reply.
                    KB_Zapis_dodaj_Class = Return_Blad(ex.Message)

                End Try
            Else
                ' Returns the login reply unchanged.
                KB_Zapis_dodaj_Class = OptimaLogowanie
            End If

        Else
            ' Nothing was decoded or opened, so there is no logout here.
            KB_Zapis_dodaj_Class = Return_Blad("Sesja wygasła.")
        End If

    End Function

End Module
