Imports System.Data.OleDb
Imports ADODB
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports CDNHlmn
Imports CDNBase

Partial Module GenerujDokumenty
    Public OPTApplication As CDNBase.Application = New CDNBase.ApplicationClass()
    Public Login As CDNBase.ILogin

    Public Function Sprawdz_Haslo_OPT_Local(ByVal _form As Object, ByVal JK_OPT_Operator As String, ByVal JK_OPT_Haslo As String, ByVal JK_OPT_Firma As String) As String
        ' This runs outside the Try, so a Nothing operator or company name throws to the caller.
        ' The password is always masked in the log.
        _writeFileLOG("JK_Login(_Baza:=" & JK_OPT_Firma.Trim & " ; _User:=" & JK_OPT_Operator.Trim & " ; _Pass:=***)", _form)
        ' The licence lock is taken before the Try, so its failures are not converted into a
        ' Return_Blad result.
        Zablokuj_LicencjeOPT(_form)
        Try
            ' OPTApplication, Login and Sesja are module-level, so every caller in the process
            ' shares them. A new instance replaces the previous one on each check.
            OPTApplication = New CDNBase.ApplicationClass()
            'sprawdzanie czy odblokowany alias i bierzemy ścieżkę do optimy

            'zapalmy dostęp do możliwości odwolania się do ischorway.ini i sqlighway.ini

            System.Environment.CurrentDirectory = My.Settings._Sciezka_Do_Optimy
            ' The working directory is process-wide. Every later relative path in the service now
            ' resolves against this folder.
            My.Computer.FileSystem.CurrentDirectory = Environment.CurrentDirectory  'Mamy katalog roboczy


            '--------------------------------------------------------------------
            'PARAMETRY logowania pobieramy z ustawień
            'BAZĄ nie logujemy się - dana logowania podawana jest jako ścieżka do optimy - to powoduje wybranie bazy a w tym odczytanie jej parametrów'

            'parametr serwera hasp
            Dim Serwer_HASP As String

            Serwer_HASP = My.Settings.Serwer_HASP.ToString.Trim  'Serwer HASP 
            ' An empty setting leaves HASPServerCommandLine at its default. The value must be set
            ' before Login to have an effect.
            If Serwer_HASP <> "" Then OPTApplication.HASPServerCommandLine = Serwer_HASP

            'sprawdzimy wymagane moduły do logowania
            Try
                If My.Settings.Wymagane_moduły_Optimy.ToString.Trim <> "" Then
                    'Optima 2018-08  -  dodatkowe moduły
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Księgowość
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Kadry i Płace
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Środki Trwałe
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Fakt@ry
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Magazynowy
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Produkcja 
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Produkcja+ 
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Księgowość Analityczna
                    'True   Jeżeli chcesz uzyskać dostęp do modułu CRM
                    'True   Jeżeli chcesz uzyskać dostęp do modułu CRM
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Handlowiec+ (jeżeli zakupiony)
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Deklaracje (jeżeli zakupiony)
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Bilans i Rachunek Zysków i Strat
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Systemy Rozliczeń wierzytelności
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Obrót Dewizowy (jeżeli zakupiony)
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Kasa/Bank
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Kasa/Bank+
                    'True   Jeżeli chcesz uzyskać dostęp do modułu Handlowiec
                    Dim _tablica As String() = My.Settings.Wymagane_moduły_Optimy.ToString.Trim.ToUpper.Split(";"c)

                    Dim Kadry_Plac As Boolean = False
                    Dim Ksiegowosc As Boolean = False
                    Dim Srodki_Trwale As Boolean = False
                    Dim Faktury As Boolean = False
                    Dim Magazynowy As Boolean = False
                    Dim Produkcja As Boolean = False
                    Dim Produkcja_Plus As Boolean = False
                    Dim Ksiegowosc_Analityczna As Boolean = False
                    Dim CRM As Boolean = False
                    Dim CRM_Plus As Boolean = False
                    Dim Ksiegowosc_Plus As Boolean = False
                    Dim Deklaracje As Boolean = False
                    Dim Bilans_RZIS As Boolean = False
                    Dim Rozliczenia_Wierzytelności As Boolean = False
                    Dim Obrot_Dewizowy As Boolean = False
                    Dim Kasabank As Boolean = False
                    Dim Kasabank_Plus As Boolean = False
                    Dim Handlowiec_Plus As Boolean = False

                    For Each co_wybrane As String In _tablica
                        ' The whole setting is upper-cased and each entry trimmed, so "KP; KH"
                        ' selects KH too. Unknown codes are ignored without a message, and a
                        ' repeated code only sets the same flag again.
                        Select Case co_wybrane.Trim
                            Case "KP" 'kp wymagane
                                Kadry_Plac = True
                            Case "KH" 'kh wymagane
                                Ksiegowosc = True

                            Case "ST"
                                Srodki_Trwale = True
                            Case "FA" 'Faktury
                                Faktury = True
                            ' Both "MAG" and "HA" select the warehouse module.
                            Case "MAG", "HA" 'HA magazyn
                                Magazynowy = True
                            Case "PK"
                                Produkcja = True
                            Case "PK+"
                                Produkcja_Plus = True
                            Case "ANL"
                                Ksiegowosc_Analityczna = True
                            Case "CRM"
                                CRM = True
                            Case "CRM+"
                                CRM_Plus = True
                            Case "KH+"
                                Ksiegowosc_Plus = True
                            Case "DET"
                                Deklaracje = True
                            Case "BIU"
                                Bilans_RZIS = True
                            Case "SRW"
                                Rozliczenia_Wierzytelności = True
                            Case "OBD"
                                Obrot_Dewizowy = True

                            Case "KB" 'kasabank
                                Kasabank = True
                            Case "KB+"
                                Kasabank_Plus = True
                            Case "HA+" 'handlowiec+
                                Handlowiec_Plus = True
                        End Select
                    Next

                    ' The flags are passed by position, and this order differs from the order they
                    ' are declared in. Moving an argument requests a different module, so match
                    ' any change against the Login signature and not the Dim list.
                    Login = OPTApplication.Login((JK_OPT_Operator), (JK_OPT_Haslo), (JK_OPT_Firma), Kadry_Plac, Ksiegowosc, Ksiegowosc_Plus, Srodki_Trwale, Faktury, Magazynowy, Produkcja, Produkcja_Plus, CRM, Ksiegowosc_Analityczna, Deklaracje, Bilans_RZIS, Rozliczenia_Wierzytelności, Obrot_Dewizowy, Kasabank, Kasabank_Plus, Handlowiec_Plus, CRM_Plus)

                Else
                    ' With an empty setting, all module arguments are left as Type.Missing, so
                    ' Login uses its own defaults. The log messages call these the operator's
                    ' settings.
                    Login = OPTApplication.Login((JK_OPT_Operator), (JK_OPT_Haslo), (JK_OPT_Firma), Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing)

                End If
            Catch ex As Exception
                ' Any failure of the module-specific login is logged and retried once with no
                ' module flags. If that retry also throws, the outer Catch handles it.
                If Not IsNothing(ex.InnerException) Then
                    _writeFileLOG("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, _form)
                    Login = OPTApplication.Login((JK_OPT_Operator), (JK_OPT_Haslo), (JK_OPT_Firma), Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing)
                Else
                    _writeFileLOG("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbCrLf & ex.Message, _form)
                    Login = OPTApplication.Login((JK_OPT_Operator), (JK_OPT_Haslo), (JK_OPT_Firma), Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing)
                End If
            End Try


            ' Success is decided only by an empty HASPErrorDesc, not by the value returned from
            ' Login. The licence is released in both branches, so the check never keeps a key
            ' seat.
            If OPTApplication.HASPErrorDesc.Trim = "" Then
                'nie wyłaczamy zawsze trzeba się wylogować
                Zwolnij_LicencjeOPT(_form)
                Sprawdz_Haslo_OPT_Local = Return_OK("")
            Else
                Zwolnij_LicencjeOPT(_form)
                Dim _HASPErrorDesc As String = OPTApplication.HASPErrorDesc.Trim
                Wylogowanie_Z_Optimy(_form)
                Sprawdz_Haslo_OPT_Local = Return_Blad("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & _HASPErrorDesc)
                Exit Function
            End If

        Catch ex As Exception
            ' Logging out here clears a session that an earlier call may have left active. Without
            ' it, the next Login on the shared OPTApplication could fail.
            Wylogowanie_Z_Optimy(_form) 'wylogowujemy zabezpieczajac ze wcześniejsze wywolanie moge miec juz aktywnego usera i wywali blad

            If Not IsNothing(ex.InnerException) Then
                ' The password is replaced by *** in the returned error text as well.
                Sprawdz_Haslo_OPT_Local = Return_Blad("BŁĄD logowania do Optimy! (funkcja: Sprawdz_Haslo_OPT; parametry: " & JK_OPT_Operator.Trim & " ; *** ; " & JK_OPT_Firma.Trim & ") " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message)
            Else
                Sprawdz_Haslo_OPT_Local = Return_Blad("BŁĄD logowania do Optimy! (funkcja: Sprawdz_Haslo_OPT; parametry: " & JK_OPT_Operator.Trim & " ; *** ; " & JK_OPT_Firma.Trim & ") " & vbCrLf & ex.Message)
            End If

        End Try
    End Function


End Module
