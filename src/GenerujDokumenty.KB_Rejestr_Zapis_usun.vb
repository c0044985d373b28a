' Edits or deletes bank account register records, and deletes cash/bank records, through the
' shared Sesja object. Each public function follows the same order: log the call, check the
' session key with Czy_Sessja_Aktywna, call Logowanie_Do_Optimy, change data, call Sesja.Save,
' then call Wylogowanie_Z_Optimy. A login result other than _Odp_OK is returned unchanged, an
' inactive session yields Return_Blad("Sesja wygasła."), and any exception inside the Try logs out
' and returns Return_Blad with the exception message.
Imports CDNBase.EnumsTmp
Imports System.Runtime.InteropServices
Imports ADODB
Imports OP_KASBOLib

Imports CDNBase
Imports CDNHeal
Imports CDNHlmn


Partial Module GenerujDokumenty

    ''' <summary>
    ''' Applies the name/value pairs decoded from _JSON to the register with the given BRa_BRaID,
    ''' then returns its ID wrapped by Return_OK_Tekst as {"BRa_BRaID":n}.
    ''' </summary>
    Public Function KB_Rejestr_edytuj_Class(_BRa_BRaID As Integer,
                     _JSON As String,
                     _Funkcja_Wolajaca As String,
                     _form As Object, _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then
            Dim tablica_opt As ArrayList = dekoduj_dane(_JSON)
            Dim Wynik As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik = _Odp_OK Then

                Try

                    'Rachunek bankowy
                    Dim COptRachunki As OP_KASBOLib.Rachunki
                    Dim optRachunek As OP_KASBOLib.Rachunek
                    COptRachunki = Sesja.CreateObject("CDN.Rachunki")
                    optRachunek = COptRachunki.Item("BRa_BRaID=" & _BRa_BRaID)
                    For Each element In tablica_opt
                        ' Each element gives the field name at index 1 and the value at index 2.
                        ' Names are compared trimmed and upper-cased, so " bra_nazwa " matches
                        ' BRa_Nazwa, and unknown names are ignored.
                        Select Case (element(1).ToString.Trim.ToUpper)
                            Case "BRa_Akronim".Trim.ToUpper
                                ' A blank value skips the field rather than clearing it. The
                                ' acronym is stored upper-cased, so " abc " becomes "ABC".
                                If (element(2).ToString.Trim) <> "" Then optRachunek.Akronim = element(2).ToString.Trim.ToUpper
                            Case "BRa_Nazwa".Trim.ToUpper
                                If (element(2).ToString.Trim) <> "" Then optRachunek.Nazwa = element(2).ToString.Trim
                            Case "BRa_RachunekNr".Trim.ToUpper
                                If (element(2).ToString.Trim) <> "" Then optRachunek.RachunekNr = element(2).ToString.Trim
                            Case "BRa_BNaID".Trim.ToUpper
                                ' The bank can be chosen by BNa_BNaID or by BNa_Numer, and if both
                                ' appear, the later one in the list wins. A non-numeric value
                                ' makes CInt or CLng throw, which the Catch turns into an error
                                ' reply.
                                If (element(2).ToString.Trim) <> "" Then optRachunek.Bank = Sesja.CreateObject("CDN.Banki").item("BNa_BNaId=" & CInt(element(2).ToString.Trim))
                            Case "BNa_Numer".Trim.ToUpper
                                If (element(2).ToString.Trim) <> "" Then optRachunek.Bank = Sesja.CreateObject("CDN.Banki").item("BNa_Numer=" & CLng(element(2).ToString.Trim))
                        End Select
                    Next


                    ' Save runs only after the whole loop, so an exception on any field jumps to
                    ' the Catch without reaching this call.
                    Sesja.Save()


                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""BRa_BRaID"":" & optRachunek.ID & "}")
                Catch ex As Exception
                    ' Logging out here as well means every path that got past login ends with
                    ' Wylogowanie_Z_Optimy.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return Wynik
            End If

        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function
    ''' <summary>
    ''' Deletes the register matched by BRa_BRaID through the Rachunki collection, saves, and
    ''' returns Return_OK with empty text.
    ''' </summary>
    Public Function KB_Rejestr_usun_Class(_BRa_BRaID As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_BRa_BRaID = " & _BRa_BRaID & ")", _form)

        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then

            Dim Wynik As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik = _Odp_OK Then

                Try
                    Dim cRachunki As OP_KASBOLib.Rachunki = Sesja.CreateObject("CDN.Rachunki")
                    cRachunki.Delete("BRa_BRaID=" & _BRa_BRaID)
                    Sesja.Save()


                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                Return Wynik
            End If


        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function
    ''' <summary>
    ''' Same flow as KB_Rejestr_usun_Class, but deletes a cash/bank record from ZapisyKB matched by
    ''' BZp_BZpID.
    ''' </summary>
    Public Function KB_Zapis_usun_Class(_BZp_BZpID As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_BZp_BZpID = " & _BZp_BZpID & ")", _form)

        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then

            Dim Wynik As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik = _Odp_OK Then

                Try
                    Dim ZapisyKB As OP_KASBOLib.ZapisyKB = Sesja.CreateObject("CDN.ZapisyKB")
                    ' The ID is joined into the filter text, so 42 gives "BZp_BZpID=42". Because
                    ' it is an Integer, it adds only digits and possibly a minus sign.
                    ZapisyKB.Delete("BZp_BZpID=" & _BZp_BZpID)
                    Sesja.Save()


                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                Return Wynik
            End If


        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

End Module
