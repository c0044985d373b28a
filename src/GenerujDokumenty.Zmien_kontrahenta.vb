' Applies a partial update to one contractor record through the CDN COM session and returns a JSON
' answer. The session key is checked first, then the JSON is decoded into a field list and a login
' is made. The contractor is loaded by its ID, and every recognised field name is copied onto it.
' The record is then saved and the login is closed. Every failure after login also closes the
' login and returns the exception message as an error answer.
Partial Module GenerujDokumenty


    Public Function Zmien_kontrahenta(ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String, ByVal _KntID As String) As String
        'KNT_ID - kontrahenta, wymagane

        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & " ; _KntID = " & _KntID & ")", _form)

        Dim _odp As String

        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then

            Dim _pola As ArrayList
            ' Each decoded element is read later with the field name at index 1 and the new value
            ' at index 2.
            _pola = dekoduj_dane(_JSON)

            Dim _Logowanie_OK As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            ' Any answer other than the OK marker stops the update before any record is touched.
            If _Logowanie_OK = _Odp_OK Then

                Try

                    Dim Kontrahenci As CDNHeal.Kontrahenci
                    Dim kontrahent As CDNHeal.Kontrahent
                    Kontrahenci = Sesja.CreateObject("CDN.Kontrahenci")
                    ' The ID is trimmed and converted with CInt before it goes into the filter
                    ' text, so a non-numeric ID raises an error inside the Try and ends in the
                    ' error answer.
                    kontrahent = Kontrahenci("Knt_KntID = " & CInt(_KntID.Trim))

                    For Each _pole As Object In _pola
                        ' Both sides are trimmed and upper-cased, so " knt_email " matches
                        ' "KNT_EMAIL". Names not listed here are ignored silently, so a misspelt
                        ' field changes nothing and raises no error.
                        Select Case _pole(1).ToString.Trim.ToUpper
                            Case "Knt_Kod".ToUpper : kontrahent.Akronim = _pole(2).ToString.Trim
                            Case "Knt_Nazwa1".ToUpper : kontrahent.Nazwa1 = _pole(2).ToString.Trim
                            Case "Knt_Nazwa2".ToUpper : kontrahent.Nazwa2 = _pole(2).ToString.Trim
                            Case "Knt_Nazwa3".ToUpper : kontrahent.Nazwa3 = _pole(2).ToString.Trim
                            Case "Knt_NipE".ToUpper : kontrahent.NumerNIP.NipE = _pole(2).ToString.Trim
                            Case "Knt_NipKraj".ToUpper : kontrahent.NumerNIP.NIPKraj = _pole(2).ToString.Trim
                            Case "Knt_Pesel".ToUpper : kontrahent.Pesel = _pole(2).ToString.Trim
                            Case "Knt_Email".ToUpper : kontrahent.Email = _pole(2).ToString.Trim
                            Case "Knt_Telefon1".ToUpper : kontrahent.Telefon = _pole(2).ToString.Trim
                            Case "Knt_OsNazwisko".ToUpper : kontrahent.OsNazwisko = _pole(2).ToString.Trim
                                '--- 2026.46
                            Case "Knt_Finalny".ToUpper : kontrahent.Finalny = CInt(_pole(2).ToString.Trim)
                            ' CInt fails on non-numeric text. Control then jumps to the Catch
                            ' before Save, so this call saves none of its changes.
                            Case "Knt_Export".ToUpper : kontrahent.Export = CInt(_pole(2).ToString.Trim)
                            Case "Knt_Kraj".ToUpper : kontrahent.Adres.Kraj = _pole(2).ToString.Trim
                            Case "Knt_Miasto".ToUpper : kontrahent.Adres.Miasto = _pole(2).ToString.Trim
                            Case "Knt_Wojewodztwo".ToUpper : kontrahent.Adres.Wojewodztwo = _pole(2).ToString.Trim
                            Case "Knt_Poczta".ToUpper : kontrahent.Adres.Poczta = _pole(2).ToString.Trim
                            Case "Knt_KodPocztowy".ToUpper : kontrahent.Adres.KodPocztowy = _pole(2).ToString.Trim
                            Case "Knt_Ulica".ToUpper : kontrahent.Adres.Ulica = _pole(2).ToString.Trim
                            Case "Knt_NrDomu".ToUpper : kontrahent.Adres.NrDomu = _pole(2).ToString.Trim
                            Case "Knt_NrLokalu".ToUpper : kontrahent.Adres.NrLokalu = _pole(2).ToString.Trim

                                '2026.33
                                '2026.34
                            Case "Knt_PowiazanyUoV".ToUpper : kontrahent.PowiazanyUoV = CInt(_pole(2).ToString.Trim)
                            ' The category is fetched from a fresh collection by its numeric ID,
                            ' and that object is assigned, not the raw number.
                            Case "Knt_KatID".ToUpper : kontrahent.Kategoria = Sesja.CreateObject("CDN.Kategorie").Item("Kat_KatID = " & CInt(_pole(2).ToString.Trim))

                                '2026.44.6363.2
                            Case "Knt_PodatekVat".ToUpper : kontrahent.PodatekVAT = CInt(_pole(2).ToString.Trim)
                            Case "Knt_AwfZgoda".ToUpper : kontrahent.AwfZgoda = CInt(_pole(2).ToString.Trim)
                            ' CDate parses the text using the current culture's date rules.
                            Case "Knt_AwfZgodaData".ToUpper : kontrahent.AwfZgodaData = CDate(_pole(2).ToString.Trim)
                            Case "Knt_ZgodaNaEFaktury".ToUpper : kontrahent.ZgodaNaEFaktury = CInt(_pole(2).ToString.Trim)
                            Case "Knt_FPlID".ToUpper : kontrahent.FPlID = CInt(_pole(2).ToString.Trim)
                        End Select
                    Next

                    ' Save runs only after every field has been applied, so the record is written
                    ' in one step.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    ' The ID is read from the loaded contractor and wrapped as a one-field JSON
                    ' object.
                    _odp = Return_OK_Tekst("{""KnT_KnTID"":" & kontrahent.ID & "}")

                Catch ex As Exception
                    ' The logout is repeated on the failure path so the login is not left open.
                    Wylogowanie_Z_Optimy(_form)
                    _odp = Return_Blad(ex.Message)
                End Try

            Else
                ' The login routine's own answer is passed back unchanged.
                _odp = _Logowanie_OK
            End If

        Else
            ' No login is attempted when the session key is no longer active.
            _odp = Return_Blad("Sesja wygasła.")
        End If

        Return _odp
    End Function

End Module
