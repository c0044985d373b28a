Imports JK_Bibliotekax_4

Public Class JK_Wydruki_WEB_Class
    Enum UrzadzenieWydrukuFormatEksportu
        NoFormat = 0
        TextFile = 1
        PortableDocFormat = 2
        HTML = 3
        HTML40 = 4
        XML = 5
        Excel = 6
        WordForWindows = 7
        CrystalReport = 8
        RichText = 9
        ExcelDataOnly = 10
        EditableRichText = 11
    End Enum
    Enum Rodzaj_Dokumentu
        Nieokreslony = 0
        Handlowy = 1
        PIT = 2
        LP = 3
        PS = 4
        IMIR = 5
        EAN_Towaru = 6
    End Enum
    Dim _Domyslny_Wydruk_Standardowy As Integer = -1
    Dim _Domyslny_ID_Wydruku As Integer = -1
    Dim _Domyslna_Sciezka_PDF As String = ""
    Dim _Domyslna_Nazwa_Pliku As String = ""
    Dim _Param_IMIR As String = ""

    Public _Pliki_Wynikowe As New ArrayList
    Sub New(ByVal Opt_Baza_Akronim As String)
        JK_Wydruki_Inicjuj_GenRap()
        Wyczysc_Pliki_Wynikowe()
    End Sub
    Sub Wyczysc_Pliki_Wynikowe()
        _Pliki_Wynikowe = New ArrayList
    End Sub
    ''' <summary>
    ''' Makes sure GenRapClient.exe sits in AppDomain.CurrentDomain.RelativeSearchPath and matches
    ''' the copy in the GenRap folder under My.Settings._Sciezka_Do_Optimy. If the file is missing
    ''' there, or the two file versions differ, the whole GenRap folder is copied over with
    ''' Kopiuj_Folder_WEB. Returns True on success and False if any step throws.
    ''' </summary>
    Private Function JK_Wydruki_Inicjuj_GenRap() As Boolean
        Try


            ' Once Czy_Byl_JK_Wydruki_Inicjuj_GenRap is True, later calls return True at once
            ' without touching the disk. The file check therefore runs in full only until one
            ' attempt succeeds.
            If Czy_Byl_JK_Wydruki_Inicjuj_GenRap = False Then
                Dim _Current_Path As String = AppDomain.CurrentDomain.RelativeSearchPath
                If Not IO.File.Exists(JK_LastChar(_Current_Path, "\") & "GenRapClient.exe") Then
                    Kopiuj_Folder_WEB(JK_LastChar(My.Settings._Sciezka_Do_Optimy, "\") & "GenRap", _Current_Path)
                Else
                    Dim _GenRapClient_Optima_FileInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(JK_LastChar(My.Settings._Sciezka_Do_Optimy, "\") & "GenRap\GenRapClient.exe")
                    Dim _GenRapClient_Deploy_FileInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(JK_LastChar(_Current_Path, "\") & "GenRapClient.exe")
                    ' The two FileVersion strings are compared for equality only, so any
                    ' difference, older or newer, triggers a full re-copy that overwrites the
                    ' deployed files.
                    If Not _GenRapClient_Optima_FileInfo.FileVersion = _GenRapClient_Deploy_FileInfo.FileVersion Then
                        Kopiuj_Folder_WEB(JK_LastChar(My.Settings._Sciezka_Do_Optimy, "\") & "GenRap", _Current_Path)
                    End If
                End If
                ' The flag is set only after the check or copy has finished without an exception.
                ' A failed copy leaves it False, so the next call to the constructor or to
                ' Wydruk_do_PDF tries again.
                Czy_Byl_JK_Wydruki_Inicjuj_GenRap = True
                JK_Wydruki_Inicjuj_GenRap = True
            Else
                JK_Wydruki_Inicjuj_GenRap = True
            End If
        Catch ex As Exception
            oo()
            JK_Wydruki_Inicjuj_GenRap = False
        End Try
    End Function
    ''' <summary>
    ''' Prints one record to a PDF file and returns a JSON text with the folder and file name. It
    ''' runs in this order: initialise GenRap, fill any unset defaults, open a session, fill the
    ''' print object and the variable dictionary for the chosen document kind, set the source, print
    ''' ID and filters, build the folder and file name, add a letter suffix, record the path in
    ''' _Pliki_Wynikowe, run Wykonaj. An exception not caught by an inner block returns Return_Blad
    ''' with its message.
    ''' </summary>
    Function Wydruk_do_PDF(ByVal _Opt_Baza_Akronim As String, ByVal FiltrTPS As String, Optional ByVal ZrodloID As Integer = -1, Optional ByVal ID As Integer = -1, Optional ByVal _Plik_Wynikowy_Sciezka As String = "", Optional ByVal _Plik_Wynikowy_Nazwa As String = "", Optional ByVal _Rodzaj_Dokumentu As Rodzaj_Dokumentu? = Rodzaj_Dokumentu.Handlowy, Optional Param As Object = Nothing) As String
        If JK_Wydruki_Inicjuj_GenRap() Then
            Try
                Dim _Nr_Pelny As String = ""
                Dim _PodID As Integer
                Dim _TrnID As Integer
                Dim _PraID As Integer
                Dim _TwrID As Integer
                Dim Komunikat_Blad_Ustawienia_Zmienne As String = ""

                ' Each unset field is filled the first time this method runs. The filled value
                ' stays on the instance, so later calls with the same instance reuse it and skip
                ' these branches.
                If _Domyslna_Sciezka_PDF.Trim = "" Then
                    Komunikat_Blad_Ustawienia_Zmienne = "Domyślna ścieżka plików wydruków PDF"
                    _Domyslna_Sciezka_PDF = AppDomain.CurrentDomain.BaseDirectory & "Wydruki"
                End If
                If Not System.IO.Directory.Exists(_Domyslna_Sciezka_PDF) Then System.IO.Directory.CreateDirectory(_Domyslna_Sciezka_PDF)

                If _Domyslna_Nazwa_Pliku.Trim = "" Then
                    Komunikat_Blad_Ustawienia_Zmienne = "Domyślna nazwa pliku, dostępne macro: @@RODZAJ_WYDRUKU@@ ; @@FIRMA@@ ; @@DATA_CZAS@@ ; @@NR_PELNY@@ ; @@TRNID@@ ; @@PODID@@ ; @@PRAID@@"
                    _Domyslna_Nazwa_Pliku = "Wydruk_@@NR_PELNY@@_@@FIRMA@@_@@DATA_CZAS@@.pdf"
                End If

                ' _Domyslny_Wydruk_Standardowy is the fallback for ZrodloID, and
                ' _Domyslny_ID_Wydruku is the fallback for ID. Both are used further down when the
                ' caller passes -1.
                If _Domyslny_Wydruk_Standardowy = -1 Then
                    Komunikat_Blad_Ustawienia_Zmienne = "Domyślny wydruk: czy standardowy"
                    _Domyslny_Wydruk_Standardowy = 0
                End If

                If _Domyslny_ID_Wydruku = -1 Then
                    Komunikat_Blad_Ustawienia_Zmienne = "Domyślny wydruk: ID wydrukuy"
                    _Domyslny_ID_Wydruku = "1834"
                End If
                ' _Param_IMIR is the fallback query that the IMIR branch runs when the query
                ' passed in Param cannot be used. It must return the columns MiesOd, RokOd, MiesDo
                ' and RokDo.
                If _Param_IMIR.Trim = "" Then
                    Komunikat_Blad_Ustawienia_Zmienne = "IMIR - Zapytanie SQL zwracające MiesOd, RokOd, MiesDo, RokDo"
                    _Param_IMIR = "Select MiesOd=1, RokOd=2020, MiesDo=12, RokDo=2020"
                End If
                ' _Rodzaj_Dokumentu is nullable and defaults to Handlowy. When a caller passes
                ' Nothing, the selector below is the constant "Handlowy", so the Handlowy case is
                ' the one taken.
                If IsNothing(_Rodzaj_Dokumentu) Then
                    Komunikat_Blad_Ustawienia_Zmienne = "Domyślny rodzaj wydruku"
                    Select Case "Handlowy"
                        Case "Handlowy"
                            _Rodzaj_Dokumentu = Rodzaj_Dokumentu.Handlowy
                        Case "PIT"
                            _Rodzaj_Dokumentu = Rodzaj_Dokumentu.PIT
                        Case "Lista Płac"
                            _Rodzaj_Dokumentu = Rodzaj_Dokumentu.LP
                        Case "Potwierdzenie Salda"
                            _Rodzaj_Dokumentu = Rodzaj_Dokumentu.PS
                        Case "IMIR"
                            _Rodzaj_Dokumentu = Rodzaj_Dokumentu.IMIR
                        Case "EAN_Towaru"
                            _Rodzaj_Dokumentu = Rodzaj_Dokumentu.EAN_Towaru
                        Case Else
                            _Rodzaj_Dokumentu = Rodzaj_Dokumentu.Nieokreslony
                    End Select
                End If

                _Nr_Pelny = ""
                Dim _session As CDNBase.AdoSession

                'Stworzenie sesji logowania
                _session = GenerujDokumenty.Login.CreateSession()
                ' _dictionary collects every ZmiennaDyn variable set below, keyed by its Nazwa. It
                ' is handed to Wykonaj at the very end, so every branch must add its variables
                ' before that call.
                Dim _dictionary As CDNLib.Dictionary = _session.CreateObject("CDNLib.Dictionary")
                Dim _wydrukObj = _session.CreateObject("CDN.WydrFormat")
                Dim _DokumentObj As Object
                ' One shared identifier variable is reused by each branch, which gives it the name
                ' and value that branch's printout expects.
                Dim _ZmiennaObjIdentyfikator = _session.CreateObject("CDN.ZmiennaDyn")

                ' With Nieokreslony no branch runs, so no object is looked up and the dictionary
                ' stays empty. The print then relies only on FiltrTPS, ZrodloID and ID.
                If _Rodzaj_Dokumentu <> Rodzaj_Dokumentu.Nieokreslony Then
                    If _Rodzaj_Dokumentu = Rodzaj_Dokumentu.EAN_Towaru Then
                        oo()
                        ' Each branch fetches its object by passing FiltrTPS, padded with one
                        ' space on each side, to Item of the matching collection. The fetched
                        ' object then feeds the IDs used for the file name macros.
                        _DokumentObj = _session.CreateObject("CDN.Towary").Item(" " & FiltrTPS & " ")
                        _TwrID = _DokumentObj.id
                        ' The goods code, with "/" turned into "_", fills @@NR_PELNY@@ in the file
                        ' name. _TwrID is read here but is not one of the name macros.
                        _Nr_Pelny = _DokumentObj.Kod.ToString.Replace("/", "_")
                        _wydrukObj.OptimaObjectTypeInfo = _DokumentObj
                        _ZmiennaObjIdentyfikator.Nazwa = "IDENTYFIKATOR"
                        _ZmiennaObjIdentyfikator.Wartosc = FiltrTPS
                        _dictionary.Add(_ZmiennaObjIdentyfikator.Nazwa, _ZmiennaObjIdentyfikator)
                        Dim _ZmiennaIdTowaru = _session.CreateObject("CDN.ZmiennaDyn")
                        _ZmiennaIdTowaru.Nazwa = "IDENTYFIKATOR"
                        _ZmiennaIdTowaru.Wartosc = _TwrID
                        _dictionary.Add(_ZmiennaIdTowaru.Nazwa, _ZmiennaIdTowaru)
                        Dim _FiltrCeny = _session.CreateObject("CDN.ZmiennaDyn")
                        _FiltrCeny.Nazwa = "FILTRCENY"
                        ' Label settings are fixed here: price filter 0, 6 labels, and at most 50
                        ' characters of the goods name. Callers cannot change them through
                        ' parameters.
                        _FiltrCeny.Wartosc = 0
                        _dictionary.Add(_FiltrCeny.Nazwa, _FiltrCeny)
                        Dim _IloscEtyket = _session.CreateObject("CDN.ZmiennaDyn")
                        _IloscEtyket.Nazwa = "ILEETYKIET"
                        _IloscEtyket.Wartosc = 6
                        _dictionary.Add(_IloscEtyket.Nazwa, _IloscEtyket)
                        Dim _IloscZnakowNazwyTowaru = _session.CreateObject("CDN.ZmiennaDyn")
                        _IloscZnakowNazwyTowaru.Nazwa = "ILEZNAKOWNAZWATOWARU"
                        _IloscZnakowNazwyTowaru.Wartosc = 50
                        _dictionary.Add(_IloscZnakowNazwyTowaru.Nazwa, _IloscZnakowNazwyTowaru)
                        oo()
                    ElseIf _Rodzaj_Dokumentu = Rodzaj_Dokumentu.PS Then
                        _DokumentObj = _session.CreateObject("CDN.DokumentyKK").Item(" " & FiltrTPS & " ")
                        ' For this kind the file name gets @@PODID@@ from PodmiotID and @@TRNID@@
                        ' from the document ID. _Nr_Pelny stays empty, so @@NR_PELNY@@ becomes an
                        ' empty text.
                        _PodID = _DokumentObj.PodmiotID
                        _TrnID = _DokumentObj.id
                        _wydrukObj.OptimaObjectTypeInfo = _DokumentObj
                        _wydrukObj.DokumentTyp = 223
                        _wydrukObj.DokumentID = _DokumentObj.ID
                        _ZmiennaObjIdentyfikator.Nazwa = "Identyfikator"
                        _ZmiennaObjIdentyfikator.Wartosc = _DokumentObj.ID
                        _dictionary.Add(_ZmiennaObjIdentyfikator.Nazwa, _ZmiennaObjIdentyfikator)
                    ElseIf _Rodzaj_Dokumentu = Rodzaj_Dokumentu.Handlowy Then
                        _DokumentObj = _session.CreateObject("CDN.DokumentyHaMag").Item(" " & FiltrTPS & " ")
                        _PodID = _DokumentObj.PodID
                        _TrnID = _DokumentObj.id
                        'nazwa pliku na żądanie klienta: "_" zamiast "/"
                        _Nr_Pelny = _DokumentObj.numerpelny.ToString.Replace("/", "_")
                        _wydrukObj.OptimaObjectTypeInfo = _DokumentObj
                        _ZmiennaObjIdentyfikator.Nazwa = "Identyfikator"
                        _ZmiennaObjIdentyfikator.Wartosc = _TrnID
                        _dictionary.Add(_ZmiennaObjIdentyfikator.Nazwa, _ZmiennaObjIdentyfikator)

                        Dim _ZmiennaReczna2 = _session.CreateObject("CDN.ZmiennaDyn")
                        _ZmiennaReczna2.Nazwa = "Identyfikator"
                        _ZmiennaReczna2.Wartosc = _TrnID
                        _dictionary.Add(_ZmiennaReczna2.Nazwa, _ZmiennaReczna2)
                        oo()
                    ElseIf _Rodzaj_Dokumentu = Rodzaj_Dokumentu.IMIR Then

                        ' The period starts as January to December of the current year. The values
                        ' are replaced only when one of the queries below returns at least one
                        ' row.
                        Dim Mies_Od As Integer = 1
                        Dim Rok_Od As Integer = DateAndTime.Year(Now)
                        Dim Mies_Do As Integer = 12
                        Dim Rok_Do As Integer = DateAndTime.Year(Now)
                        Try
                            ' Param must be a String array with at least 21 items, and item 20
                            ' must hold a query. If Param is Nothing, of another type or too
                            ' short, or the query fails, control falls to the catch, which runs
                            ' _Param_IMIR instead. If the first query runs but returns no rows,
                            ' there is no fallback and the defaults stay.
                            Dim _t = DirectCast(Param, String())
                            Dim dt As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(_t(20), False)
                            If dt.Rows.Count > 0 Then
                                Mies_Od = dt.Rows(0).Item("MiesOd")
                                Rok_Od = dt.Rows(0).Item("RokOd")
                                Mies_Do = dt.Rows(0).Item("MiesDo")
                                Rok_Do = dt.Rows(0).Item("RokDo")
                            End If
                        Catch ex As Exception
                            Try
                                Dim dt As DataTable = Tabela_WykonajPolecenie_ExecuteReader_Local(_Param_IMIR, False)
                                If dt.Rows.Count > 0 Then
                                    Mies_Od = dt.Rows(0).Item("MiesOd")
                                    Rok_Od = dt.Rows(0).Item("RokOd")
                                    Mies_Do = dt.Rows(0).Item("MiesDo")
                                    Rok_Do = dt.Rows(0).Item("RokDo")
                                End If
                            Catch ex_in As Exception
                                ' When the fallback query also fails, the Return_Blad result is
                                ' not returned. Printing continues with the default period.
                                Return_Blad(ex_in.Message)
                            End Try

                        End Try

                        _DokumentObj = _session.CreateObject("CDN.Pracownicy").Item(" " & FiltrTPS & " ")
                        _wydrukObj.OptimaObjectTypeInfo = _DokumentObj
                        _wydrukObj.DokumentID = _DokumentObj.ID
                        _wydrukObj.WatekID = _DokumentObj.ID

                        ' This adds a recordset refresh query for the employee's employment rows
                        ' whose Pre_DataDo year is 2999. The employee ID is joined straight into
                        ' the SQL text.
                        _wydrukObj.DodajZapytanieAktualizacjiDanychRecordsetu("SELECT * FROM cdn.PracEtaty WHERE year(Pre_DataDo)=2999 and Pre_Praid =" & _DokumentObj.ID)

                        _ZmiennaObjIdentyfikator.Nazwa = "PracownikID"
                        _ZmiennaObjIdentyfikator.Wartosc = _DokumentObj.ID
                        _PraID = _DokumentObj.ID
                        _dictionary.Add(_ZmiennaObjIdentyfikator.Nazwa, _ZmiennaObjIdentyfikator)

                        ' FiltrTPS is emptied so that the common filter step further down skips
                        ' it. This printout is driven by PracownikID and the period variables
                        ' instead of a filter.
                        FiltrTPS = ""
                        _wydrukObj.FiltrTPS = FiltrTPS
                        _wydrukObj.FiltrSQL = _wydrukObj.FiltrTPS

                        Dim _ZmiennaMArgMiesOd = _session.CreateObject("CDN.ZmiennaDyn")
                        _ZmiennaMArgMiesOd.Nazwa = "MIESOD"
                        _ZmiennaMArgMiesOd.Wartosc = Mies_Od
                        _dictionary.Add(_ZmiennaMArgMiesOd.Nazwa, _ZmiennaMArgMiesOd)

                        Dim _ZmiennaMArgRokOd = _session.CreateObject("CDN.ZmiennaDyn")
                        _ZmiennaMArgRokOd.Nazwa = "ROKOD"
                        _ZmiennaMArgRokOd.Wartosc = Rok_Od
                        _dictionary.Add(_ZmiennaMArgRokOd.Nazwa, _ZmiennaMArgRokOd)

                        Dim _ZmiennaMArgMiesDo = _session.CreateObject("CDN.ZmiennaDyn")
                        _ZmiennaMArgMiesDo.Nazwa = "MIESDO"
                        _ZmiennaMArgMiesDo.Wartosc = Mies_Do
                        _dictionary.Add(_ZmiennaMArgMiesDo.Nazwa, _ZmiennaMArgMiesDo)

                        Dim _ZmiennaMArgRokDo = _session.CreateObject("CDN.ZmiennaDyn")
                        _ZmiennaMArgRokDo.Nazwa = "ROKDO"
                        _ZmiennaMArgRokDo.Wartosc = Rok_Do
                        _dictionary.Add(_ZmiennaMArgRokDo.Nazwa, _ZmiennaMArgRokDo)

                    ElseIf _Rodzaj_Dokumentu = Rodzaj_Dokumentu.PIT Then
                        ' The declaration is looked up only to read its employee ID into _PraID
                        ' for @@PRAID@@. The Identyfikator variable gets the raw FiltrTPS text,
                        ' not a numeric ID.
                        Dim _DekObj = _session.CreateObject("CDNDeklaracje.Deklaracje").Item(" " & FiltrTPS & " ")

                        _PraID = _DekObj.Pracownik.ID

                        _ZmiennaObjIdentyfikator.Nazwa = "Identyfikator"
                        _ZmiennaObjIdentyfikator.Wartosc = FiltrTPS
                        _dictionary.Add(_ZmiennaObjIdentyfikator.Nazwa, _ZmiennaObjIdentyfikator)

                    ElseIf _Rodzaj_Dokumentu = Rodzaj_Dokumentu.LP Then
                        ' The payroll printout gets a fixed set of flag variables. If the lookup
                        ' or any step fails, Return_Blad is called without returning, so printing
                        ' goes on with whatever variables were already added.
                        Try
                            Dim _payObj = _session.CreateObject("CDNWyplaty.Wyplaty").Item(" " & FiltrTPS & " ")
                            _wydrukObj.OptimaObjectTypeInfo = _payObj
                            'ZmiennaDyn-> Nazwa: CzasP
                            Dim _ZmiennaCzasP = _session.CreateObject("CDN.ZmiennaDyn")
                            _ZmiennaCzasP.Nazwa = "CZASP"
                            _ZmiennaCzasP.Wartosc = 0
                            _dictionary.Add(_ZmiennaCzasP.Nazwa, _ZmiennaCzasP)

                            'ZmiennaDyn-> Nazwa: Zero
                            Dim _ZmiennaZero = _session.CreateObject("CDN.ZmiennaDyn")
                            _ZmiennaZero.Nazwa = "ZERO"
                            _ZmiennaZero.Wartosc = 1
                            _dictionary.Add(_ZmiennaZero.Nazwa, _ZmiennaZero)

                            'ZmiennaDyn-> Nazwa: Akord
                            Dim _ZmiennaZaAkord = _session.CreateObject("CDN.ZmiennaDyn")
                            _ZmiennaZaAkord.Nazwa = "AKORD"
                            _ZmiennaZaAkord.Wartosc = 0
                            _dictionary.Add(_ZmiennaZaAkord.Nazwa, _ZmiennaZaAkord)


                            'ZmiennaDyn-> Nazwa: Strefy1
                            Dim _ZmiennaStrefy1 = _session.CreateObject("CDN.ZmiennaDyn")
                            _ZmiennaStrefy1.Nazwa = "STREFY1"
                            _ZmiennaStrefy1.Wartosc = 0
                            _dictionary.Add(_ZmiennaStrefy1.Nazwa, _ZmiennaStrefy1)

                            'ZmiennaDyn-> Nazwa: Wskaznik
                            Dim _ZmiennaWskaznik = _session.CreateObject("CDN.ZmiennaDyn")
                            _ZmiennaWskaznik.Nazwa = "WSKAZNIK"
                            _ZmiennaWskaznik.Wartosc = 0
                            _dictionary.Add(_ZmiennaWskaznik.Nazwa, _ZmiennaWskaznik)

                            'ZmiennaDyn-> Nazwa: Zaliczka
                            Dim _ZmiennaZaliczka = _session.CreateObject("CDN.ZmiennaDyn")
                            _ZmiennaZaliczka.Nazwa = "ZALICZKA"
                            _ZmiennaZaliczka.Wartosc = 0
                            _dictionary.Add(_ZmiennaZaliczka.Nazwa, _ZmiennaZaliczka)

                            'ZmiennaDyn-> Nazwa: Czystawka
                            Dim _ZmiennaCzystawka = _session.CreateObject("CDN.ZmiennaDyn")
                            _ZmiennaCzystawka.Nazwa = "CZYSTAWKA"
                            _ZmiennaCzystawka.Wartosc = 1
                            _dictionary.Add(_ZmiennaCzystawka.Nazwa, _ZmiennaCzystawka)

                            'ZmiennaDyn-> Nazwa: CzyAkronim
                            Dim _ZmiennaCzyAkronim = _session.CreateObject("CDN.ZmiennaDyn")
                            _ZmiennaCzyAkronim.Nazwa = "CZYAKRONIM"
                            _ZmiennaCzyAkronim.Wartosc = 1
                            _dictionary.Add(_ZmiennaCzyAkronim.Nazwa, _ZmiennaCzyAkronim)
                        Catch ex As Exception
                            Return_Blad("Błąd wydruku: (Wydruk_do_PDF): " & ex.Message)
                        End Try
                    End If
                End If

                ' -1 means "use the default". For example, ZrodloID = -1 gives
                ' _Domyslny_Wydruk_Standardowy, which is 0 unless set earlier, while ZrodloID = 5
                ' is passed through unchanged. IIf evaluates both branches, which is harmless here
                ' because both are plain values.
                _wydrukObj.ZrodloID = IIf(ZrodloID <> -1, ZrodloID, _Domyslny_Wydruk_Standardowy)
                _wydrukObj.ID = IIf(ID <> -1, ID, _Domyslny_ID_Wydruku)

                ' A non-empty filter is written to both FiltrTPS and FiltrSQL. In the IMIR branch
                ' the filter was emptied earlier, so the empty values set there remain.
                If Not FiltrTPS.Trim = "" Then
                    _wydrukObj.FiltrTPS = FiltrTPS

                    _wydrukObj.FiltrSQL = _wydrukObj.FiltrTPS
                End If
                _wydrukObj.Sortowanie = ""
                _wydrukObj.IloscKopii = 1
                _wydrukObj.Urzadzenie = 4
                _wydrukObj.FormatPlikuDocelowego = UrzadzenieWydrukuFormatEksportu.PortableDocFormat

                Dim _Sciezka_Plik As String = ""
                ' The folder comes from the caller when one is given, otherwise from
                ' _Domyslna_Sciezka_PDF. The whole path is upper-cased before @@FIRMA@@ is
                ' replaced, so the macro matches in any letter case, and the database acronym is
                ' inserted as passed.
                If _Plik_Wynikowy_Sciezka.Trim <> "" Then
                    _Sciezka_Plik = JK_LastChar(_Plik_Wynikowy_Sciezka.Trim, "\")
                Else
                    _Sciezka_Plik = JK_LastChar(_Domyslna_Sciezka_PDF.Trim, "\")
                End If
                _Sciezka_Plik = _Sciezka_Plik.ToUpper.Replace("@@FIRMA@@", _Opt_Baza_Akronim)

                If Not System.IO.Directory.Exists(_Sciezka_Plik.Replace("""", "'").Replace("/", "_")) Then System.IO.Directory.CreateDirectory(_Sciezka_Plik.Replace("""", "'").Replace("/", "_"))
                Dim _Nazwa_Plik As String = ""

                Try

                    ' A name text that contains SELECT, in any case, is upper-cased and run as SQL
                    ' after @@PODID@@, @@PRAID@@ and @@TRNID@@ are replaced. The first column of
                    ' its first row becomes the name. IDs a branch never set are 0, so a PIT print
                    ' puts 0 in place of @@TRNID@@.
                    If _Plik_Wynikowy_Nazwa.Trim <> "" Then
                        If InStr(_Plik_Wynikowy_Nazwa.ToUpper, "SELECT") > 0 Then
                            _Nazwa_Plik = Tabela_WykonajPolecenie_ExecuteReader_Local(_Plik_Wynikowy_Nazwa.Trim.ToUpper.Replace("@@PODID@@", _PodID).Replace("@@PRAID@@", _PraID).Replace("@@TRNID@@", _TrnID), False).rows(0).item(0)
                        Else
                            ' An explicit plain name is used as typed: it is not upper-cased and
                            ' gets no ID replacement here, but the other macros are still replaced
                            ' below.
                            _Nazwa_Plik = _Plik_Wynikowy_Nazwa.Trim
                        End If
                    Else
                        If InStr(_Domyslna_Nazwa_Pliku.ToUpper, "SELECT") > 0 Then
                            _Nazwa_Plik = Tabela_WykonajPolecenie_ExecuteReader_Local(_Domyslna_Nazwa_Pliku.Trim.ToUpper.Replace("@@PODID@@", _PodID).Replace("@@PRAID@@", _PraID).Replace("@@TRNID@@", _TrnID), False).rows(0).item(0)
                        Else
                            ' For example, the built-in default becomes
                            ' "WYDRUK_@@NR_PELNY@@_@@FIRMA@@_@@DATA_CZAS@@.PDF". The macros are
                            ' upper-case, so they still match the replacements below.
                            _Nazwa_Plik = _Domyslna_Nazwa_Pliku.Trim.ToUpper.Replace("@@PODID@@", _PodID).Replace("@@PRAID@@", _PraID).Replace("@@TRNID@@", _TrnID)
                        End If
                    End If

                    ' This label fills @@RODZAJ_WYDRUKU@@. Nieokreslony and any other value give
                    ' "Inny".
                    Dim _Rodzaj_Dokumentu_Receny As String = "Inny"
                    Select Case _Rodzaj_Dokumentu
                        Case Rodzaj_Dokumentu.Handlowy
                            _Rodzaj_Dokumentu_Receny = "Handlowy"
                        Case Rodzaj_Dokumentu.PIT
                            _Rodzaj_Dokumentu_Receny = "PIT"
                        Case Rodzaj_Dokumentu.LP
                            _Rodzaj_Dokumentu_Receny = "Lista Płac"
                        Case Rodzaj_Dokumentu.PS
                            _Rodzaj_Dokumentu_Receny = "Potwierdzenie Salda"
                        Case Rodzaj_Dokumentu.IMIR
                            _Rodzaj_Dokumentu_Receny = "IMIR"
                        Case Rodzaj_Dokumentu.EAN_Towaru
                            _Rodzaj_Dokumentu_Receny = "EAN_Towaru"
                        Case Else
                            _Rodzaj_Dokumentu_Receny = "Inny"
                    End Select

                    ' @@DATA_CZAS@@ becomes the current time as yyyyMMdd_HHmmss, which is 15
                    ' characters. For a Handlowy document numbered "FV/1/2", @@NR_PELNY@@ becomes
                    ' "FV_1_2".
                    _Nazwa_Plik = _Nazwa_Plik.Replace("@@RODZAJ_WYDRUKU@@", _Rodzaj_Dokumentu_Receny).Replace("@@DATA_CZAS@@", Format(Now, "yyyyMMdd_HHmmss")).Replace("@@FIRMA@@", _Opt_Baza_Akronim)
                    Try
                        _Nazwa_Plik = _Nazwa_Plik.Replace("@@NR_PELNY@@", _Nr_Pelny)
                    Catch ex As Exception
                        oo()
                    End Try

                Catch ex As Exception
                    ' An error while building the name is only reported. The method goes on with
                    ' whatever _Nazwa_Plik holds at that point, which may be empty.
                    Return_Blad("Błąd wydruku: (Ustalenie_Nazwy_Pliku) " & ex.Message)
                End Try
                Dim _Sciezka_Plik_Pelen = (_Sciezka_Plik & _Nazwa_Plik).Replace("/", "_")

                ' With n paths already in _Pliki_Wynikowe, the first file (n = 0) gets no suffix.
                ' Later files get "_" plus Chr(65 + n), placed before the last dot: for n = 1
                ' ".PDF" becomes "_B.PDF", and for n = 2 it becomes "_C.PDF".
                If InStrRev(_Sciezka_Plik_Pelen, ".") > 0 Then
                    _Sciezka_Plik_Pelen = Mid(_Sciezka_Plik_Pelen, 1, InStrRev(_Sciezka_Plik_Pelen, ".") - 1) & IIf(_Pliki_Wynikowe.Count + 1 > 1, "_" & Chr(64 + _Pliki_Wynikowe.Count + 1), "") & Mid(_Sciezka_Plik_Pelen, InStrRev(_Sciezka_Plik_Pelen, "."))
                Else
                    _Sciezka_Plik_Pelen = _Sciezka_Plik_Pelen & IIf(_Pliki_Wynikowe.Count + 1 > 1, "_" & Chr(64 + _Pliki_Wynikowe.Count + 1), "")
                End If

                ' The path is recorded before Wykonaj runs. A print that then fails still counts
                ' towards the next suffix letter until Wyczysc_Pliki_Wynikowe is called.
                _Pliki_Wynikowe.Add(_Sciezka_Plik_Pelen.Replace("/", "_"))

                _wydrukObj.PlikDocelowy = _Sciezka_Plik_Pelen.Replace("/", "_")
                ' The attachment prefix is the bare name, without the folder or the letter suffix.
                _wydrukObj.EMAIL_ATTACHFILEPREFIX = _Nazwa_Plik
                _wydrukObj.Wykonaj(_dictionary)

                ' Wydruk_Nazwa is the full path with the folder's length cut off. For example,
                ' folder "D:\W\" (5 characters) and full path "D:\W\WYDRUK_B.PDF" give
                ' "WYDRUK_B.PDF".
                Return Return_OK_Tekst("{""Plik_Wynikowy_Sciezka"":""" & JSON_Tekst(_Sciezka_Plik) & """,""Wydruk_Nazwa"":""" & JSON_Tekst(Mid(_Sciezka_Plik_Pelen, _Sciezka_Plik.Length + 1)) & """}")
            Catch ex As Exception
                Return Return_Blad(ex.Message)
            End Try
        Else
            ' If GenRap could not be prepared, nothing is printed and _Pliki_Wynikowe is left
            ' unchanged.
            Return Return_Blad("Błąd wydruku: (JK_Wydruki_Inicjuj_GenRap) ")
        End If
    End Function
    ''' <summary>
    ''' Copies _SourcePath into _DestinationPath recursively, overwriting any file with the same
    ''' name. Each subfolder is copied into a subfolder of the same name, and missing folders are
    ''' created on the way.
    ''' </summary>
    Sub Kopiuj_Folder_WEB(ByVal _SourcePath As String, ByVal _DestinationPath As String)
        If Not System.IO.Directory.Exists(_DestinationPath) Then System.IO.Directory.CreateDirectory(_DestinationPath)
        _DestinationPath = JK_LastChar(_DestinationPath, "\")
        Dim lista_plikow() As String
        Dim _czesci_folderu() As String
        Dim lista_folderow() As String
        Dim _czesci_pliku() As String
        lista_plikow = IO.Directory.GetFiles(_SourcePath, "*.*")
        For Each Item_File In lista_plikow
            ' The file or folder name is the last piece after splitting on "\". An entry with no
            ' backslash is used whole, which is what the Else branch below covers.
            _czesci_pliku = Item_File.Split("\")
            IO.File.Copy(Item_File, _DestinationPath & _czesci_pliku(_czesci_pliku.Length - 1), True)
        Next
        lista_folderow = IO.Directory.GetDirectories(_SourcePath)
        For Each Item_Dir In lista_folderow
            _czesci_folderu = Item_Dir.Split("\")
            If _czesci_folderu.Length > 1 Then
                Kopiuj_Folder_WEB(Item_Dir, _DestinationPath & _czesci_folderu(_czesci_folderu.Length - 1))
            Else
                Kopiuj_Folder_WEB(Item_Dir, _DestinationPath & _czesci_folderu(0))
            End If
        Next
    End Sub
End Class
