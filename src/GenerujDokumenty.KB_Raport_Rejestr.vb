' Removes a cash/bank report by its identifier, and creates a new bank account record from JSON
' name/value pairs, both through COM objects created from the shared Sesja. Each public function
' follows the same order: log the call, check the session key with Czy_Sessja_Aktywna, log in with
' Logowanie_Do_Optimy, do the work, call Sesja.Save, log out, then return a string built by
' Return_OK, Return_OK_Tekst or Return_Blad. Logout runs on both the success path and the
' exception path inside the Try, so a login that succeeded is closed even when the work fails. An
' expired session or a failed login returns early, and no logout is called on those paths.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports CDNBase
Imports System.Data.SqlClient
Imports System.Net.Json
Imports System.Data.OleDb
Partial Module GenerujDokumenty
#Region "Raport_KB"
    ''' <summary>
    ''' The identifier is concatenated into the filter passed to Delete, so 15 gives "BRp_BRpID=15";
    ''' being an Integer, it cannot carry quoted text into that filter.
    ''' </summary>
    Public Function KB_Raport_usun_Class(_BRp_BRpID As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        ' The call is logged before the session check, so rejected calls are recorded too.
        _writeFileLOG(_Funkcja_Wolajaca & " (_BRp_BRpID = " & _BRp_BRpID & ")", _form)

        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim Wynik As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            ' Any login result other than _Odp_OK is returned to the caller unchanged.
            If Wynik = _Odp_OK Then
                Try

                    Dim _RaportyKB As OP_KASBOLib.RaportyKB = Sesja.CreateObject("CDN.RaportyKB")
                    _RaportyKB.Delete("BRp_BRpID=" & _BRp_BRpID)
                    ' Save runs only after Delete has succeeded, and logout only after Save; an
                    ' exception from either goes to the Catch, which still logs out.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    ' The exception message is wrapped by Return_Blad, so a failure reaches the
                    ' caller as an error string instead of an exception.
                    Return Return_Blad(ex.Message())
                End Try
            Else
                Return Wynik
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function
#End Region
#Region "Rejestr_Ksiegowy"
    Public Function KB_Rejestr_dodaj_Class(_JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then

            ' Decoding runs before login and outside the Try, so an exception thrown here leaves
            ' the function before any login takes place.
            Dim names_WartoscKB As System.Collections.ArrayList = dekoduj_dane(_JSON)

            Dim Wynik As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik = _Odp_OK Then
                Try
                    Dim _RachunkiKB As OP_KASBOLib.Rachunki = Sesja.CreateObject("CDN.Rachunki")
                    Dim _RachunekKB As OP_KASBOLib.Rachunek = _RachunkiKB.AddNew
                    ' Each entry is read with element 1 as the field name and element 2 as its
                    ' value. Names that match no Case are ignored, and an empty or whitespace-only
                    ' value leaves that property unset. If a name appears twice, the later entry
                    ' overwrites the earlier one.
                    For Each Zmienna In names_WartoscKB
                        Select Case Zmienna(1).ToString.Trim.ToUpper()
                            ' Both sides are trimmed and uppercased, so " bra_akronim " matches
                            ' "BRA_AKRONIM".
                            Case "BRa_Akronim".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    ' Akronim and Symbol are stored uppercased, while Nazwa
                                    ' further down is only trimmed.
                                    _RachunekKB.Akronim = Zmienna(2).ToString.Trim.ToUpper
                                End If
                            Case "BRa_Symbol".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.Symbol = Zmienna(2).ToString.Trim.ToUpper
                                End If
                            Case "BRa_Nazwa".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.Nazwa = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_BNaID".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    ' CInt turns "7" into the filter "BNa_BNaId=7". A non-numeric
                                    ' value throws, which sends control to the Catch, where the
                                    ' session is logged out and an error is returned.
                                    _RachunekKB.Bank = Sesja.CreateObject("CDN.Banki").item("BNa_BNaId=" & CInt(Zmienna(2).ToString.Trim))
                                End If
                            ' This case sets the same Bank property as BRa_BNaID, so when both
                            ' names are present, whichever comes later in the list wins.
                            Case "BNa_Numer".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    ' Single quotes are doubled before the value is quoted, so O'B
                                    ' becomes 'O''B' inside the filter.
                                    _RachunekKB.Bank = Sesja.CreateObject("CDN.Banki").item("BNa_Numer='" & Zmienna(2).ToString.Trim.Replace("'", "''") & "'")
                                End If
                            Case "BRa_RachunekNr".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.RachunekNr = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_IBAN".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.IBAN = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_KKrID".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    ' The card is looked up by a numeric id, in the same way as
                                    ' the bank above.
                                    _RachunekKB.KartaKr = Sesja.CreateObject("CDN.Karty").item("KKr_KKrId=" & CInt(Zmienna(2).ToString.Trim))
                                End If
                            Case "BRa_KartaDW".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.KartaKrDW = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_Waluta".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    ' The currency is looked up by the numeric id in WNa_WNaID; a
                                    ' non-numeric value fails in CInt and is caught below.
                                    _RachunekKB.Waluta = Sesja.CreateObject("CDN.Waluty").item("WNa_WNaID=" & CInt(Zmienna(2).ToString.Trim))
                                End If
                            Case "BRa_KursL".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    ' This value and the scalar fields after it are assigned as
                                    ' trimmed strings. Any conversion to the property's own type
                                    ' happens at assignment, and a failure there is handled by the
                                    ' Catch.
                                    _RachunekKB.KursL = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_KursM".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.KursM = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_SaldoBO".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.SaldoBO = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_SaldoBOSys".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.SaldoBOSys = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_BRpOkres".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.BRpOkres = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_Typ".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.Typ = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_LimitKredytu".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.LimitKredytu = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_OprocRachunku".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.OprocRachunku = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_OprocKredytu".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.OprocKredytu = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_OprocKarne".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.OprocKarne = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_KaraZaPrzekr".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.KaraZaPrzekr = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_NumeryObce".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.NumeryObce = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_KontoPrzeciwstawne".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.KontoPrzeciwstawne = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_Nieaktywny".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.Nieaktywny = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_MagazynWalut".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.MagazynWalut = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_KursHistorycznyMW".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.KursHistorycznyMW = Zmienna(2).ToString.Trim
                                End If
                            Case "BRa_RozKur2SumaMW".Trim.ToUpper
                                If Zmienna(2).ToString.Trim <> "" Then
                                    _RachunekKB.RozKur2SumaMW = Zmienna(2).ToString.Trim
                                End If
                        End Select

                    Next

                    ' A single Save writes the record after all fields have been assigned; an
                    ' exception here still reaches the logout in the Catch.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    ' The ID is read after Save and after logout, and is embedded unquoted in the
                    ' JSON, so 42 gives {"BRa_BRaID":42}.
                    Return Return_OK_Tekst("{""BRa_BRaID"":" & _RachunekKB.ID & "}")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message())
                End Try
            Else
                Return Wynik
            End If
        Else
            ' This is returned without any login, so nothing needs to be logged out.
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

#End Region

End Module
