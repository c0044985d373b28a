' Exposes create, edit and delete operations for payment forms, and create and edit operations for
' cash/bank reports, all through the OP_KASBOLib COM objects. Each public function follows the
' same sequence: log the call, check the session key, decode the JSON input, log in through
' Logowanie_Do_Optimy, change objects obtained from Sesja, call Sesja.Save, then call
' Wylogowanie_Z_Optimy and return a result string. Session and login state are shared module-level
' objects, so every step that touches Sesja must come after a successful login and before logout.
Imports ClassPrzelew
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services

Imports System.Data.SqlClient

Imports CDNKsociet = CDNHlmn
Imports System.Math
Imports OP_KASBOLib
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports System.Net.Mail

Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Partial Module GenerujDokumenty

#Region "Kasa/Bank - Formy płatności"
    ''' <summary>
    ''' Builds a new payment form from the decoded field list and returns its ID as a small JSON
    ''' object. Field names that match no Case below are ignored without an error.
    ''' </summary>
    Public Function KB_Forma_Platnosci_dodaj_Class(ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        ' The raw JSON is logged before the session check, so rejected calls are also recorded.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)
        ' An expired key stops the call here, before any decoding or login takes place.
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _dane As ArrayList = dekoduj_dane(_JSON)
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            ' Any login reply other than _Odp_OK is passed back unchanged at the Else branch, and
            ' no logout is attempted on that path.
            If _Odp = _Odp_OK Then
                Try
                    Dim _FormyPlatnosci As OP_KASBOLib.FormyPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci")
                    ' AddNew only creates the record in the collection, and nothing is persisted
                    ' until Sesja.Save runs after the loop.
                    Dim _FormaPlatnosci As OP_KASBOLib.FormaPlatnosci = _FormyPlatnosci.AddNew()
                    ' Each decoded entry is indexed with position 1 as the field name and position
                    ' 2 as the value.
                    For Each _kolumna In _dane
                        ' Both sides are trimmed and upper-cased, so an input name such as "
                        ' fpl_nazwa " still matches "FPL_NAZWA".
                        Select Case _kolumna(1).ToString.Trim.ToUpper
                            Case "FPl_Nazwa".Trim.ToUpper
                                ' A blank or whitespace-only value skips the assignment, leaving
                                ' the property at whatever AddNew set.
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _FormaPlatnosci.Nazwa = _kolumna(2).ToString.Trim
                                End If
                            Case "FPl_Typ".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _FormaPlatnosci.Typ = _kolumna(2).ToString.Trim
                                End If
                            Case "FPl_BRaId".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    ' The value is parsed as an integer and becomes a lookup
                                    ' filter, for example "12" becomes "BRa_BRaID=12". A
                                    ' non-numeric value makes Integer.Parse throw, and the Catch
                                    ' block turns that into an error reply.
                                    _FormaPlatnosci.Rachunek = Sesja.CreateObject("CDN.Rachunki").Item("BRa_BRaID=" & Integer.Parse(_kolumna(2).ToString.Trim))
                                End If
                            Case "FPl_Termin".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _FormaPlatnosci.Termin = _kolumna(2).ToString.Trim
                                End If
                            Case "FPl_NieAktywny".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _FormaPlatnosci.Nieaktywny = _kolumna(2).ToString.Trim
                                End If
                        End Select
                    Next
                    ' Save must run before the logout on the next line, because the object changes
                    ' exist only in the logged-in session until then.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    ' The ID is read after Save. An ID of 7 produces the payload {"BRa_BRaID":7}.
                    Return Return_OK_Tekst("{""BRa_BRaID"":" & _FormaPlatnosci.ID & "}")
                Catch ex As Exception
                    ' Logout is repeated in the failure path, so every path that got past a
                    ' successful login also calls Wylogowanie_Z_Optimy.
                    Wylogowanie_Z_Optimy(_form)
                    Return (Return_Blad(ex.Message))
                End Try
            Else
                Return _Odp
            End If
        Else
            Return (Return_Blad("Sesja wygasła."))
        End If
    End Function
    ''' <summary>
    ''' Updates an existing payment form using the same field mapping as the create function.
    ''' Because blank values are skipped, this function can overwrite a field but cannot clear it.
    ''' </summary>
    Public Function KB_Forma_Platnosci_edytuj_Class(ByVal _BRa_BRaID As Integer, ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_BRa_BRaID = " & _BRa_BRaID & " _JSON = " & _JSON & ")", _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _dane As ArrayList = dekoduj_dane(_JSON)
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp = _Odp_OK Then
                Try
                    Dim _FormyPlatnosci As OP_KASBOLib.FormyPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci")
                    ' The record is located by a filter built from the integer argument, for
                    ' example 15 becomes "FPl_FPlId=15".
                    Dim _FormaPlatnosci As OP_KASBOLib.FormaPlatnosci = _FormyPlatnosci.Item("FPl_FPlId=" & _BRa_BRaID)
                    For Each _kolumna In _dane
                        Select Case _kolumna(1).ToString.Trim.ToUpper
                            Case "FPl_Nazwa".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _FormaPlatnosci.Nazwa = _kolumna(2).ToString.Trim
                                End If
                            Case "FPl_Typ".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _FormaPlatnosci.Typ = _kolumna(2).ToString.Trim
                                End If
                            Case "FPl_BRaId".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _FormaPlatnosci.Rachunek = Sesja.CreateObject("CDN.Rachunki").Item("BRa_BRaID=" & Integer.Parse(_kolumna(2).ToString.Trim))
                                End If
                            Case "FPl_Termin".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _FormaPlatnosci.Termin = _kolumna(2).ToString.Trim
                                End If
                            Case "FPl_NieAktywny".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _FormaPlatnosci.Nieaktywny = _kolumna(2).ToString.Trim
                                End If
                        End Select
                    Next
                    ' Only the fields present in the JSON were changed, and Save persists them
                    ' together in one call.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""BRa_BRaID"":" & _FormaPlatnosci.ID & "}")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return (Return_Blad(ex.Message))
                End Try
            Else
                Return _Odp
            End If
        Else
            Return (Return_Blad("Sesja wygasła."))
        End If
    End Function
    ''' <summary>
    ''' Deletes a payment form by ID. It takes no JSON input, so no decoding step comes before the
    ''' login.
    ''' </summary>
    Public Function KB_Forma_Platnosci_usun_Class(ByVal _BRa_BRaID As Integer, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_BRa_BRaID = " & _BRa_BRaID & ")", _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp = _Odp_OK Then
                Try
                    Dim _FormyPlatnosci As OP_KASBOLib.FormyPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci")
                    ' Delete receives the same kind of ID filter used by the edit function, and
                    ' the removal is persisted only by the Save that follows.
                    _FormyPlatnosci.Delete("FPl_FPlId=" & _BRa_BRaID)
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    ' A successful delete returns an empty OK payload and no ID.
                    Return Return_OK("")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return (Return_Blad(ex.Message))
                End Try
            Else
                Return _Odp
            End If
        Else
            Return (Return_Blad("Sesja wygasła."))
        End If
    End Function
#End Region

#Region "Kasa/Bank - raporty"
    ''' <summary>
    ''' Creates a cash/bank report and returns its new ID. The matching, trimming and blank-skipping
    ''' rules are the same as in the payment form functions.
    ''' </summary>
    Public Function KB_Raport_dodaj_Class(ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _dane As ArrayList = dekoduj_dane(_JSON)
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp = _Odp_OK Then
                Try
                    Dim _RaportyKB As OP_KASBOLib.RaportyKB = Sesja.CreateObject("CDN.RaportyKB")
                    Dim _RaportKB As OP_KASBOLib.RaportKB = _RaportyKB.AddNew()
                    For Each _kolumna In _dane
                        Select Case _kolumna(1).ToString.Trim.ToUpper
                            ' Links the report to an account, looked up by the parsed integer in
                            ' the same way as for payment forms.
                            Case "BRp_BRaID".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _RaportKB.Rachunek = Sesja.CreateObject("CDN.Rachunki").Item("BRa_BRaID=" & Integer.Parse(_kolumna(2).ToString.Trim))
                                End If
                            Case "BRp_NumerObcy".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _RaportKB.NumerObcy = _kolumna(2).ToString.Trim
                                End If
                            ' The input field BRp_DataDok fills the DataOtw property, so the JSON
                            ' name and the property name differ here.
                            Case "BRp_DataDok".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _RaportKB.DataOtw = _kolumna(2).ToString.Trim
                                End If
                            Case "BRp_DataZam".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _RaportKB.DataZam = _kolumna(2).ToString.Trim
                                End If
                            Case "BRp_Zamkniety".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    ' The trimmed text is assigned straight to Zamkniety, so any
                                    ' conversion to the property's type happens on assignment. A
                                    ' failed conversion is caught like any other exception.
                                    _RaportKB.Zamkniety = _kolumna(2).ToString.Trim
                                End If
                        End Select
                    Next
                    ' Save persists the new report before logout, which keeps the same order as
                    ' the other functions.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    ' The reply key here is BRp_BRpID. An ID of 3 yields {"BRp_BRpID":3}.
                    Return Return_OK_Tekst("{""BRp_BRpID"":" & _RaportKB.ID & "}")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return (Return_Blad(ex.Message))
                End Try
            Else
                Return _Odp
            End If
        Else
            Return (Return_Blad("Sesja wygasła."))
        End If
    End Function
    ''' <summary>
    ''' Edits an existing report found by its ID, using the report field mapping from the create
    ''' function. As with payment forms, blank values leave the existing fields untouched.
    ''' </summary>
    Public Function KB_Raport_edytuj_Class(ByVal _BRp_BRpID As Integer, ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_BRp_BRpID = " & _BRp_BRpID & " _JSON = " & _JSON & ")", _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim _dane As ArrayList = dekoduj_dane(_JSON)
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp = _Odp_OK Then
                Try
                    Dim _RaportyKB As OP_KASBOLib.RaportyKB = Sesja.CreateObject("CDN.RaportyKB")
                    ' The filter is built from the argument, for example 42 becomes
                    ' "BRp_BRpID=42".
                    Dim _RaportKB As OP_KASBOLib.RaportKB = _RaportyKB.Item("BRp_BRpID=" & _BRp_BRpID)
                    For Each _kolumna In _dane
                        Select Case _kolumna(1).ToString.Trim.ToUpper
                            Case "BRp_BRaID".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _RaportKB.Rachunek = Sesja.CreateObject("CDN.Rachunki").Item("BRa_BRaID=" & Integer.Parse(_kolumna(2).ToString.Trim))
                                End If
                            Case "BRp_NumerObcy".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _RaportKB.NumerObcy = _kolumna(2).ToString.Trim
                                End If
                            Case "BRp_DataDok".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _RaportKB.DataOtw = _kolumna(2).ToString.Trim
                                End If
                            Case "BRp_DataZam".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _RaportKB.DataZam = _kolumna(2).ToString.Trim
                                End If
                            Case "BRp_Zamkniety".Trim.ToUpper
                                If _kolumna(2).ToString.Trim <> "" Then
                                    _RaportKB.Zamkniety = _kolumna(2).ToString.Trim
                                End If
                        End Select
                    Next
                    ' All accepted field changes are saved in one call, and only then does the
                    ' function log out.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""BRp_BRpID"":" & _RaportKB.ID & "}")
                Catch ex As Exception
                    ' As in the other functions, the error path logs out before returning the
                    ' exception message through Return_Blad.
                    Wylogowanie_Z_Optimy(_form)
                    Return (Return_Blad(ex.Message))
                End Try
            Else
                Return _Odp
            End If
        Else
            Return (Return_Blad("Sesja wygasła."))
        End If
    End Function
#End Region


End Module
