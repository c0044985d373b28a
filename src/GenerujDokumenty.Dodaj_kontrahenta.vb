' Two module functions add records to the accounting system's data. Dodaj_kontrahenta decodes JSON
' field/value pairs, logs in, fills a new contractor object through the COM session and saves it.
' Dodaj_rachunek_KNT attaches a bank account to an existing contractor by running a stored
' procedure through the local SQL helpers, without the login step. Both write the call to the log
' first and stop with an error text when Czy_Sessja_Aktywna rejects the key. Results are returned
' as strings built by Return_OK_Tekst, Return_OK or Return_Blad.
Imports CDNBase
Imports System.Web
Imports System.Net.Json
Imports CDNHlmn
Imports CDNTwrb1
Imports CDNHeal

Partial Module GenerujDokumenty



    ''' <summary>
    ''' dekoduj_dane turns _JSON into a list whose entries hold the field name at index 1 and the
    ''' value at index 2. Names are trimmed and upper-cased before matching, so "knt_kod" and
    ''' "KNT_KOD" both set Akronim. Unknown names are ignored. A repeated name overwrites the
    ''' earlier value because entries are applied in list order.
    ''' </summary>
    Public Function Dodaj_kontrahenta(ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String
        _writeFileLOG((_Funkcja_Wolajaca + " (_JSON = " & _JSON & ")"), _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            Dim ar_dane_wejsciowe As ArrayList = dekoduj_dane(_JSON)
            ' Login runs only after the session key is accepted. Any answer other than _Odp_OK is
            ' returned unchanged and no logout is attempted.
            Dim Loguj_Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Loguj_Odp = _Odp_OK Then
                Try
                    Dim Kontrahenci As CDNHeal.Kontrahenci = Sesja.CreateObject("CDN.Kontrahenci")
                    ' AddNew only creates the record inside the session. Nothing is stored until
                    ' Sesja.Save.
                    Dim Kontrahent As CDNHeal.Kontrahent = Kontrahenci.AddNew()
                    'DOKUMENT
                    If True Then
                        For Each _polecenie In ar_dane_wejsciowe
                            Select Case _polecenie(1).ToString().Trim().ToUpper()
                                Case "Knt_Kod".ToUpper() : Kontrahent.Akronim = _polecenie(2).ToString.Trim()
                                Case "Knt_Nazwa1".ToUpper() : Kontrahent.Nazwa1 = _polecenie(2).ToString.Trim()
                                Case "Knt_Nazwa2".ToUpper() : Kontrahent.Nazwa2 = _polecenie(2).ToString.Trim()
                                Case "Knt_Nazwa3".ToUpper() : Kontrahent.Nazwa3 = _polecenie(2).ToString.Trim()
                                Case "Knt_NipE".ToUpper() : Kontrahent.NumerNIP.NipE = _polecenie(2).ToString.Trim()
                                Case "Knt_NipKraj".ToUpper() : Kontrahent.NumerNIP.NIPKraj = _polecenie(2).ToString.Trim()
                                Case "Knt_Pesel".ToUpper() : Kontrahent.Pesel = _polecenie(2).ToString.Trim()
                                Case "Knt_Email".ToUpper() : Kontrahent.Email = _polecenie(2).ToString.Trim()
                                Case "Knt_Telefon1".ToUpper() : Kontrahent.Telefon = _polecenie(2).ToString.Trim()
                                Case "Knt_OsNazwisko".ToUpper() : Kontrahent.OsNazwisko = _polecenie(2).ToString.Trim()
                                ' Flag, number and date properties here receive trimmed strings,
                                ' which VB converts on assignment. Text that cannot be converted
                                ' raises an exception, which is handled by the Catch below.
                                Case "Knt_Finalny".ToUpper() : Kontrahent.Finalny = (_polecenie(2).ToString.Trim())
                                Case "Knt_Export".ToUpper() : Kontrahent.Export = (_polecenie(2).ToString.Trim())
                                Case "Knt_Kraj".ToUpper() : Kontrahent.Adres.Kraj = _polecenie(2).ToString.Trim()
                                Case "Knt_Miasto".ToUpper() : Kontrahent.Adres.Miasto = _polecenie(2).ToString.Trim()
                                Case "Knt_Wojewodztwo".ToUpper() : Kontrahent.Adres.Wojewodztwo = _polecenie(2).ToString.Trim()
                                Case "Knt_Poczta".ToUpper() : Kontrahent.Adres.Poczta = _polecenie(2).ToString.Trim()
                                Case "Knt_KodPocztowy".ToUpper() : Kontrahent.Adres.KodPocztowy = _polecenie(2).ToString.Trim()
                                Case "Knt_Ulica".ToUpper() : Kontrahent.Adres.Ulica = _polecenie(2).ToString.Trim()
                                Case "Knt_NrDomu".ToUpper() : Kontrahent.Adres.NrDomu = _polecenie(2).ToString.Trim()
                                Case "Knt_NrLokalu".ToUpper() : Kontrahent.Adres.NrLokalu = _polecenie(2).ToString.Trim()


                                Case "Knt_PowiazanyUoV".ToUpper() : Kontrahent.PowiazanyUoV = _polecenie(2).ToString.Trim()
                                Case "Knt_EAN".ToUpper() : Kontrahent.EAN = _polecenie(2).ToString.Trim()


                                Case "Knt_Grupa".ToUpper() : Kontrahent.Grupa = _polecenie(2).ToString.Trim()


                                Case "Knt_FPLID".ToUpper() : Kontrahent.FPlID = (_polecenie(2).ToString.Trim())
                                Case "Knt_TerminPlat".ToUpper() : Kontrahent.TerminPlat = (_polecenie(2).ToString.Trim())
                                Case "Knt_Termin".ToUpper() : Kontrahent.Termin = (_polecenie(2).ToString.Trim())
                                Case "Knt_AwfZgoda".ToUpper() : Kontrahent.AwfZgoda = (_polecenie(2).ToString.Trim())
                                Case "Knt_AwfZgodaData".ToUpper() : Kontrahent.AwfZgodaData = (_polecenie(2).ToString.Trim())
                                Case "Knt_ZgodaNaEFaktury".ToUpper() : Kontrahent.ZgodaNaEFaktury = (_polecenie(2).ToString.Trim())

                                ' The value is parsed as an Integer before the category filter is
                                ' built, so " 12 " yields "Kat_KatID = 12". Non-numeric input
                                ' throws before any lookup.
                                Case "Knt_KatID".ToUpper() : Kontrahent.Kategoria = Sesja.CreateObject("CDN.Kategorie").Item("Kat_KatID = " + Integer.Parse(_polecenie(2).ToString.Trim()).ToString())

                                Case "Knt_PodatekVat".ToUpper() : Kontrahent.PodatekVAT = _polecenie(2).ToString.Trim()

                            End Select
                        Next
                    End If

                    ' Saving and logging out happen before the response is built. The ID of the
                    ' saved contractor is returned as JSON; for example, an ID of 57 gives
                    ' {"KnT_KnTID":57}.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK_Tekst("{""KnT_KnTID"":" & Kontrahent.ID & "}")
                Catch ex As Exception
                    ' Logging out on failure keeps the login from staying open after an exception.
                    ' Only the exception message reaches the caller.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return Loguj_Odp
            End If
        Else
            Return (Return_Blad("Sesja wygasła."))
        End If
    End Function


    ''' <summary>
    ''' Unlike Dodaj_kontrahenta, this function never calls Logowanie_Do_Optimy. It relies only on
    ''' the session key check and direct SQL.
    ''' </summary>
    Public Function Dodaj_rachunek_KNT(ByVal _KntID As Integer,
                                        ByVal _Fpl_Nazwa As String,
                                        ByVal _BNa_Numer As String,
                                        ByVal _Opis As String,
                                        ByVal _RachunekNr As String,
                                        ByVal _Waluta As String,
                                        ByVal _Funkcja_Wolajaca As String,
                                         ByVal _form As Object,
                                        ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca + " (_KntID = " & _KntID & _
                      ", _Fpl_Nazwa = " & _Fpl_Nazwa & _
                      ", _BNa_Numer = " & _BNa_Numer & _
                      ", _Opis = " & _Opis & _
                      ", _RachunekNr = " & _RachunekNr & _
                      ", _Waluta = " & _Waluta _
                      & " )", _form)
        If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) = True Then
            ' Finds the highest ordinal among this contractor's payment schemes (Spl_PodmiotTyp =
            ' 1). isnull turns "no rows" into 0, so a first account gets 1, and existing ordinals
            ' 1 and 2 give 3.
            Dim _Nr_Ostatni_Rach As DataTable = Tabela_Select_Local("isnull(max(Spl_LiczbaPorz),0) as Spl_LiczbaPorz", "CDN.SchematPlatnosci", "Spl_PodmiotId = " & _KntID & " and Spl_PodmiotTyp = 1", "", False, 0, 0)
            Dim _Nr_Prozadku As Integer = 1
            If _Nr_Ostatni_Rach.Rows.Count > 0 Then
                _Nr_Prozadku = _Nr_Ostatni_Rach.Rows(0)("Spl_LiczbaPorz") + 1
            End If
            Dim _SQL As String
            _SQL = "Declare @IdParam int, @Warnings nvarchar(1000) ; " & vbNewLine
            ' String arguments are quoted with embedded apostrophes doubled, so O'Neil becomes
            ' 'O''Neil'. The integer ID and ordinal are concatenated directly. The new record ID
            ' and any warning text come back through the two OUTPUT variables.
            _SQL &= " exec CDN.ImportKntRach " & _KntID & " ,NULL ,NULL ,NULL ," & _
                    "'" & Replace(_Fpl_Nazwa, "'", "''") & "'" & _
                    ",NULL " & _
                    ",'" & Replace(_BNa_Numer, "'", "''") & "'" & _
                    ",NULL ,'" & Replace(_Opis, "'", "''") & "',0," & _
                    _Nr_Prozadku & _
                    ",1,'" & Replace(_RachunekNr, "'", "''") & "','" & Replace(_Waluta, "'", "''") & "'," & _
                    " NULL, 1, @IdParam OUTPUT ,@Warnings OUTPUT ; " & vbNewLine
            ' Selecting both output variables makes the batch return them as a single row for the
            ' reader.
            _SQL &= " select @IdParam, @Warnings " & vbNewLine
            Dim _dt_ As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(_SQL, False)
            ' DBNull & "" becomes "", so nulls count as empty. If both are empty, an OK with no
            ' text is returned. If an ID is present and there is no warning, OK returns the
            ' Spl_SplID JSON. Any warning text is returned as an error, even when an ID was
            ' produced.
            If (_dt_.Rows(0)(0) & "").ToString().Trim = "" And (_dt_.Rows(0)(1) & "").ToString().Trim = "" Then
                Return Return_OK("")
            ElseIf (_dt_.Rows(0)(0) & "").ToString().Trim <> "" And (_dt_.Rows(0)(1) & "").ToString().Trim = "" Then
                Return Return_OK_Tekst("{""Spl_SplID"":" & (_dt_.Rows(0)(0) & "").ToString().Trim & "}")
            ElseIf (_dt_.Rows(0)(1) & "").ToString().Trim <> "" Then

                Return Return_Blad((_dt_.Rows(0)(1) & "").ToString().Trim)
            Else
                Return Return_Blad("Sesja wygasła.")
            End If
        Else
            ' A rejected session key returns the expired-session error before any SQL runs.
            Return Return_Blad("Sesja wygasła.")
        End If


    End Function




End Module
