' Public functions that write to the ERP system through the shared COM session object Sesja: they
' add a contact person to a contractor, or add, change or delete attributes on a contractor, a
' HaMag document or one of its item lines. Every function follows the same order: check the
' session key with Czy_Sessja_Aktywna, log in with Logowanie_Do_Optimy, load the target record by
' ID, change it, call Sesja.Save, then log out. Each returns a status string built by Return_OK,
' Return_OK_Tekst or Return_Blad. If the session check fails, the function returns early without
' logging in. If login fails, the login's own reply is passed back to the caller.
Imports System.Data.SqlClient
Imports ADODB
Imports System.Reflection

Partial Module GenerujDokumenty

#Region "Kontrahent"

    ''' <summary>
    ''' Adds one new contact person to the contractor whose Knt_KntID equals _KntID, filling the
    ''' person's fields from name/value pairs decoded from _JSON.
    ''' </summary>
    Public Function Dodaj_osoby_kontrahenta(_KntID As Integer, _JSON As String, _Funkcja_Wolajaca As String, _
                                       _form As Object, _KEY As String) As String
        ' Only this function writes its raw input to the log, and it does so before the session
        ' check, so rejected calls are logged as well.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            ' Each decoded element is read below as el(1) for the field name and el(2) for the
            ' value.
            Dim att As System.Collections.ArrayList = dekoduj_dane(_JSON)
            Dim _return As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _return = _Odp_OK Then
                Try
                    Dim Kontrahenci As CDNHeal.Kontrahenci = CType(Sesja.CreateObject("CDN.Kontrahenci"), CDNHeal.Kontrahenci)
                    ' The lookup filter is built by concatenating the integer ID, so an ID of 42
                    ' gives " Knt_KntID = 42 ".
                    Dim Kontrahent As CDNHeal.Kontrahent = CType(Kontrahenci.Item(" Knt_KntID = " & _KntID & " "), CDNHeal.Kontrahent)
                    Dim Osoba As CDNHeal.Przedstawiciel = CType(Kontrahent.Przedstawiciele.AddNew, CDNHeal.Przedstawiciel)
                    For Each el As Object In att
                        ' Both sides are upper-cased, so the key match ignores case: "kno_email"
                        ' matches "Kno_Email". Keys not listed here are skipped without error. If
                        ' a key repeats, the last value wins. Every value is trimmed before it is
                        ' assigned.
                        Select Case el(1).ToString.Trim.ToUpper
                            Case "Kno_Tytul".ToUpper
                                Osoba.Tytul = el(2).ToString.Trim
                            Case "Kno_Nazwisko".ToUpper
                                Osoba.Nazwisko = el(2).ToString.Trim
                            Case "Kno_Plec".ToUpper
                                ' CInt throws on a value that is not numeric, such as "M". The
                                ' Catch below then turns that into an error reply, and nothing is
                                ' saved.
                                Osoba.Plec = CInt(el(2).ToString.Trim)
                            Case "Kno_Email".ToUpper
                                Osoba.Email = el(2).ToString.Trim
                            Case "Kno_Telefon".ToUpper
                                Osoba.Telefon = el(2).ToString.Trim
                            Case "Kno_TelefonSms".ToUpper
                                Osoba.TelefonSms = el(2).ToString.Trim
                            Case "Kno_GSM".ToUpper
                                Osoba.GSM = el(2).ToString.Trim
                            Case "Kno_Kraj".ToUpper
                                Osoba.Adres.Kraj = el(2).ToString.Trim
                            Case "Kno_Miasto".ToUpper
                                Osoba.Adres.Miasto = el(2).ToString.Trim
                            Case "Kno_Wojewodztwo".ToUpper
                                Osoba.Adres.Wojewodztwo = el(2).ToString.Trim
                            Case "Kno_Poczta".ToUpper
                                Osoba.Adres.Poczta = el(2).ToString.Trim
                            Case "Kno_KodPocztowy".ToUpper
                                Osoba.Adres.KodPocztowy = el(2).ToString.Trim
                            Case "Kno_Ulica".ToUpper
                                Osoba.Adres.Ulica = el(2).ToString.Trim
                            Case "Kno_NrDomu".ToUpper
                                Osoba.Adres.NrDomu = el(2).ToString.Trim
                            Case "Kno_NrLokalu".ToUpper
                                Osoba.Adres.NrLokalu = el(2).ToString.Trim
                            Case "KnO_Domyslny".ToUpper
                                Osoba.Domyslny = CInt(el(2).ToString.Trim)
                        End Select
                    Next
                    ' The new person is written only here. If any assignment above throws, the
                    ' AddNew record is never saved.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    ' Osoba.ID is read after Save, so the reply carries the ID of the stored row,
                    ' for example {"Kno_KnTID":17}.
                    Return Return_OK_Tekst("{""Kno_KnTID"":" & Osoba.ID & "}")

                Catch ex As Exception
                    ' Logging out happens on the error path as well, so a failed Save or lookup
                    ' does not leave the login open.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                ' Passes the login function's own reply back unchanged. No logout is called here
                ' because login did not succeed.
                Return _return
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

#End Region

#Region "Atrybuty"

    ''' <summary>
    ''' Adds an attribute to the contractor _Knt_KntID. The attribute's code is taken from the
    ''' attribute definition whose DeA_DeAId equals _DAt_DeAId, and its value is set from the given
    ''' text.
    ''' </summary>
    Public Function Dodaj_atrybutKNT(_Knt_KntID As Integer, _DAt_DeAId As Integer, _DAt_WartoscTxt As String, _Funkcja_Wolajaca As String, _
                                     _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _return As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _return = _Odp_OK Then
                Try
                    ' Item and AddNew are called late-bound on Object results, so a wrong member
                    ' name fails only at run time, inside the Try.
                    Dim Kontrahent As CDNHeal.Kontrahent = Sesja.CreateObject("CDN.Kontrahenci").Item(" Knt_KntID = " & _Knt_KntID & " ")
                    Dim dokatr As Object = Kontrahent.Atrybuty.AddNew()
                    Dim DefAtrybut As CDNTwrb1.DefAtrybutClass = Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & _DAt_DeAId & " ")
                    ' The new attribute is linked to its definition by copying the definition's
                    ' Kod, not its ID.
                    dokatr.Kod = DefAtrybut.Kod
                    dokatr.Wartosc = _DAt_WartoscTxt
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _return
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Removes the header attributes of document _TrN_TrNID that match the definition ID
    ''' _DAt_DeAId.
    ''' </summary>
    Public Function Usun_atrybutHA(_TrN_TrNID As Integer, _DAt_DeAId As Integer, _Funkcja_Wolajaca As String,
                                     _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _return As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _return = _Odp_OK Then
                Try
                    Dim DokumentHaMag As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item(" Trn_TrnID = " & _TrN_TrNID & " ")
                    ' Deletion is by filter on DAt_DeAId, so which attributes go is decided by the
                    ' collection's Delete, not by a loop here.
                    DokumentHaMag.Atrybuty.Delete(" DAt_DeAId = " & _DAt_DeAId)
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _return
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Removes from item line _TrE_TrEID of document _TrN_TrNID the attributes whose DeAId equals
    ''' _DAt_DeAId.
    ''' </summary>
    Public Function Usun_atrybut_pozycji_HA(_TrN_TrNID As Integer, _TrE_TrEID As Integer, _DAt_DeAId As Integer, _Funkcja_Wolajaca As String, _
                                            _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _return As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _return = _Odp_OK Then
                Try
                    Dim DokumentHaMag As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item(" Trn_TrnID = " & _TrN_TrNID & " ")
                    Dim Pozycja As CDNHlmn.ElementHaMag = CType(DokumentHaMag.Elementy.Item(" Tre_treID = " & _TrE_TrEID & " "), CDNHlmn.ElementHaMag)
                    Dim atrybuty As CDNBase.ClientCollectionClass = CType(Pozycja.Atrybuty, CDNBase.ClientCollectionClass)
                    ' The loop runs from the last index down to 0. If a delete removes entries
                    ' from the collection, only indices already visited move, so none still to be
                    ' checked is skipped.
                    For x As Integer = atrybuty.Count - 1 To 0 Step -1
                        Dim atr As CDNHlmn.ElementAtrybut = CType(Pozycja.Atrybuty.Item(x), CDNHlmn.ElementAtrybut)
                        If atr.DeAId = _DAt_DeAId Then
                            ' The delete uses the TrA_DeAId filter rather than index x. The
                            ' comparison above only decides whether the delete runs for this
                            ' entry.
                            Pozycja.Atrybuty.Delete(" TrA_DeAId = " & _DAt_DeAId)
                        End If
                    Next

                    ' Save runs and OK is returned even when no attribute matched, so a missing
                    ' attribute is not reported as an error.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _return
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Overwrites the value of the header attribute of document _TrN_TrNID that is selected by the
    ''' DAt_DeAId filter. No new attribute is created.
    ''' </summary>
    Public Function Zmien_atrybutHA(_TrN_TrNID As Integer, _DAt_DeAId As Integer, _DAt_WartoscTxt As String, _Funkcja_Wolajaca As String, _
                                 _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _return As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _return = _Odp_OK Then
                Try
                    Dim DokumentHaMag As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item(" Trn_TrnID = " & _TrN_TrNID & " ")
                    ' The item found by the filter is cast to DokAtrybutClass. A result of any
                    ' other type makes CType throw, and the Catch handles it.
                    Dim dokatr As CDNTwrb1.DokAtrybutClass = CType(DokumentHaMag.Atrybuty.Item(" DAt_DeAId = " & _DAt_DeAId), CDNTwrb1.DokAtrybutClass)
                    dokatr.Wartosc = _DAt_WartoscTxt
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _return
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Adds a header attribute to document _TrN_TrNID, using the same steps as Dodaj_atrybutKNT but
    ''' with typed COM classes.
    ''' </summary>
    Public Function Dodaj_atrybutHA(_TrN_TrNID As Integer, _DAt_DeAId As Integer, _DAt_WartoscTxt As String, _Funkcja_Wolajaca As String, _
                                _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _return As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _return = _Odp_OK Then
                Try
                    Dim DokumentHaMag As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item(" Trn_TrnID = " & _TrN_TrNID & " ")
                    Dim dokatr As CDNTwrb1.DokAtrybutClass = CType(DokumentHaMag.Atrybuty.AddNew(), CDNTwrb1.DokAtrybutClass)
                    Dim DefAtrybut As CDNTwrb1.DefAtrybutClass = Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & _DAt_DeAId & " ")
                    ' The code comes from the definition loaded by DeA_DeAId, so the caller
                    ' supplies only the definition ID and the text value.
                    dokatr.Kod = DefAtrybut.Kod
                    dokatr.Wartosc = _DAt_WartoscTxt
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _return
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

    ''' <summary>
    ''' Adds an attribute to item line _Tre_TreID of document _TrN_TrNID. The attribute's code comes
    ''' from definition _TrA_DeAId, and its value is _TrA_Wartosc.
    ''' </summary>
    Public Function Dodaj_atrybut_pozycji_HA(_TrN_TrNID As Integer, _Tre_TreID As Integer, _TrA_DeAId As Integer, _TrA_Wartosc As String, _Funkcja_Wolajaca As String, _
                                                _form As Object, _KEY As String) As String
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _return As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _return = _Odp_OK Then
                Try
                    Dim DokumentHaMag As CDNHlmn.DokumentHaMag = Sesja.CreateObject("CDN.DokumentyHaMag").Item(" Trn_TrnID = " & _TrN_TrNID & " ")
                    Dim Pozycja As CDNHlmn.ElementHaMag = CType(DokumentHaMag.Elementy.Item(" Tre_TreID = " & _Tre_TreID & " "), CDNHlmn.ElementHaMag)
                    ' The new line attribute is held as Object, so Kod and Wartosc below are set
                    ' late-bound. A bad member name therefore fails only at run time, inside the
                    ' Try.
                    Dim dokatr As Object = Pozycja.Atrybuty.AddNew()
                    Dim DefAtrybut As CDNTwrb1.DefAtrybutClass = Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_DeAId = " & _TrA_DeAId & " ")
                    dokatr.Kod = DefAtrybut.Kod
                    dokatr.Wartosc = _TrA_Wartosc
                    ' The document, its line and the new attribute are written in one Save call.
                    ' Any failure in the lookups above skips the save and goes to the Catch.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _return
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

#End Region

End Module
