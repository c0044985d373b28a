' Logs a caller into the CDNBase application and opens a session in the shared Sesja, after
' checking that the caller's key is allowed. The key is first looked up in the '#'-separated
' permanent keys setting, and failing that in the local JK_Session table. The modules named in
' Wymagane_moduły_Optimy choose between a classic module-flag login and a subscription login.
' Wylogowanie_Z_Optimy undoes the login and releases the licence taken by Zablokuj_LicencjeOPT,
' and it runs on every failure after the licence is locked.
Imports System.Reflection
Imports JK_Bibliotekax_4

Partial Module GenerujDokumenty

    Function Logowanie_Do_Optimy(_Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        ' The caller and key are logged before any check, so demo refusals and expired sessions
        ' also leave a trace.
        _writeFileLOG(_Funkcja_Wolajaca & " _KEY:=" & _KEY, _form)

        ' The licence version is compared upper-cased, so "demo" and "Demo" also stop here, before
        ' any session lookup.
        If _Licencja_Wersja.ToUpper = "DEMO" Then Return Return_Blad("Wersja demo nie zapisuje danych do Optimy! ")

        ' The three strings stay empty and _Sesja_OK stays False unless one of the two key sources
        ' below matches.
        Dim _Sesja_OK As Boolean = False
        Dim _LOGIN As String = ""
        Dim _PASS As String = ""
        Dim _BAZA As String = ""

        ' sprawdzam poprawność sesji incjowanej z innego formatki
        ' zmienne bez kodowania np. dla faktury :
        '	_Login      = __JK_Session_User__
        '	_Pass       = __JK_Session_Pass__
        '	_Baza       = __JK_Session_Baza__

        Dim _funkcje_Vektor As String()
        '
        Try

            ' The setting holds entries separated by "#", each of the form
            ' key|caller|login|password|database, for example "A|F|u|p|b#B|G|v|q|c".
            Dim _permanent_keys As String = My.Settings._permanent_keys    ' "PERMANENT_KEY_PLACEHOLDER|_Funkcja_Wolajaca|__JK_Session_User__|__JK_Session_Pass__|__JK_Session_Baza__"

            Dim _permanent_Dictionary As New Dictionary(Of String, System.Array)

            For Each __i In _permanent_keys.Split(New Char() {"#"})

                ' Blank entries are skipped. An entry with fewer than five '|' parts, or a
                ' repeated key, throws here, so the catch drops the whole dictionary and the
                ' JK_Session table is used instead.
                If __i.Trim <> "" Then _permanent_Dictionary.Add(__i.Split(New Char() {"|"})(0), {__i.Split(New Char() {"|"})(0), __i.Split(New Char() {"|"})(1), __i.Split(New Char() {"|"})(2), __i.Split(New Char() {"|"})(3), __i.Split(New Char() {"|"})(4)})

            Next

            ' The dictionary uses the default case-sensitive comparer, so a key that differs only
            ' in case throws KeyNotFoundException and also falls through to the table.
            _funkcje_Vektor = _permanent_Dictionary.Item(_KEY)

        Catch ex As Exception
            _funkcje_Vektor = Nothing
        End Try

        ' Even after a dictionary hit, the stored key and caller must match the arguments
        ' (trimmed, case-insensitive). A permanent key registered for another caller therefore
        ' falls back to the table.
        If _funkcje_Vektor IsNot Nothing AndAlso _funkcje_Vektor(0).Trim.ToUpper = _KEY.Trim.ToUpper AndAlso _funkcje_Vektor(1).Trim.ToUpper = _Funkcja_Wolajaca.Trim.ToUpper Then
            _LOGIN = _funkcje_Vektor(2)
            _PASS = _funkcje_Vektor(3)
            _BAZA = _funkcje_Vektor(4)
            _Sesja_OK = True
        Else

            ' Quotes in the key are doubled before they go into the filter. Only non-archived rows
            ' whose JK_Session_Time is at or after the current moment qualify, so that column
            ' works as an expiry time.
            Dim _tablica As DataTable = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & _KEY.Replace("'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)

            ' If several rows qualify, only the first is used. The credentials are read before the
            ' check, but they are used only if Czy_Sessja_Aktywna confirms the session.
            If _tablica.Rows.Count > 0 Then

                _LOGIN = _tablica.Rows(0)("JK_Session_User")
                _PASS = _tablica.Rows(0)("JK_Session_Pass")
                _BAZA = _tablica.Rows(0)("JK_Session_Baza")

                If Czy_Sessja_Aktywna(_KEY, _Funkcja_Wolajaca, True) Then _Sesja_OK = True
            End If

        End If

        If _Sesja_OK Then

            Try
                ' After the licence is locked, both catch blocks below call Wylogowanie_Z_Optimy,
                ' which releases it again.
                Zablokuj_LicencjeOPT(_form)

                Try
                    ' The working directory is switched to the configured path before the COM
                    ' object is created. Both the process and My.Computer views are updated to the
                    ' same value.
                    System.Environment.CurrentDirectory = My.Settings._Sciezka_Do_Optimy
                    My.Computer.FileSystem.CurrentDirectory = System.Environment.CurrentDirectory

                    OPTApplication = New CDNBase.Application

                    Try
                        If My.Settings.Wymagane_moduły_Optimy.ToString.Trim <> "" Then
                            ' Entries are separated by ";", upper-cased and matched trimmed, so
                            ' "KP; KH" selects KH too. Unknown names are ignored.
                            Dim Moduly_Vektor As String() = My.Settings.Wymagane_moduły_Optimy.ToString.Trim.ToUpper.Split(New Char() {";"})

                            ' Only a return value of exactly 1 selects the subscription login; any
                            ' other value uses the classic module flags.
                            Dim _typ_wersji As Boolean = If(OPTApplication.IsSubscriptionKeyTypeForCompany(_LOGIN, _BAZA) = 1, True, False)

                            If Not _typ_wersji Then
                                Dim _KP As Boolean = False
                                Dim _KH As Boolean = False
                                Dim _ST As Boolean = False
                                Dim _FA As Boolean = False
                                Dim _HA As Boolean = False
                                Dim _PK As Boolean = False
                                Dim _PK_PLUS As Boolean = False
                                Dim _ANL As Boolean = False
                                Dim _CRM As Boolean = False
                                Dim _CRM_PLUS As Boolean = False
                                Dim _KH_PLUS As Boolean = False
                                Dim _DET As Boolean = False
                                Dim _BIU As Boolean = False
                                Dim _SRW As Boolean = False
                                Dim _OBD As Boolean = False
                                Dim _KB As Boolean = False
                                Dim _KB_PLUS As Boolean = False
                                Dim _HA_PLUS As Boolean = False
                                ' The flags start as False and only listed names set them, so an
                                ' empty entry such as the one after a trailing ";" changes
                                ' nothing.
                                For Each __ In Moduly_Vektor
                                    Select Case __.Trim
                                        Case "KP"
                                            _KP = True
                                        Case "KH"
                                            _KH = True
                                        Case "ST"
                                            _ST = True
                                        Case "FA"
                                            _FA = True
                                        Case "MAG", "HA"
                                            _HA = True
                                        Case "PK"
                                            _PK = True
                                        Case "PK+"
                                            _PK_PLUS = True
                                        Case "ANL"
                                            _ANL = True
                                        Case "CRM"
                                            _CRM = True
                                        Case "CRM+"
                                            _CRM_PLUS = True
                                        Case "KH+"
                                            _KH_PLUS = True
                                        Case "DET"
                                            _DET = True
                                        Case "BIU"
                                            _BIU = True
                                        Case "SRW"
                                            _SRW = True
                                        Case "OBD"
                                            _OBD = True
                                        Case "KB"
                                            _KB = True
                                        Case "KB+"
                                            _KB_PLUS = True
                                        Case "HA+"
                                            _HA_PLUS = True
                                    End Select
                                Next
                                ' The arguments are positional and do not follow the order of the
                                ' declarations: KH+ comes right after KH, CRM before ANL, and CRM+
                                ' comes last. Keep this order when adding a module.
                                Login = OPTApplication.Login(_LOGIN, _PASS, _BAZA, _KP, _KH, _KH_PLUS, _ST, _FA, _HA, _PK, _PK_PLUS, _CRM, _ANL, _DET, _BIU, _SRW, _OBD, _KB, _KB_PLUS, _HA_PLUS, _CRM_PLUS)
                            Else

                                ' These are Objects left as Nothing, so modules that are not
                                ' selected are passed as Nothing rather than False.
                                Dim _PODSTAWOWY As Object = Nothing
                                Dim _FINANSEBASIC As Object = Nothing
                                Dim _FINANSEPRO As Object = Nothing
                                Dim _LOGISTYKABASIC As Object = Nothing
                                Dim _LOGISTYKAPRO As Object = Nothing
                                Dim _RETAILBASIC As Object = Nothing
                                Dim _RETAILPRO As Object = Nothing
                                Dim _HRBASIC As Object = Nothing
                                Dim _HRPRO As Object = Nothing
                                Dim _DODATKOWY_FA As Object = Nothing
                                Dim _DODATKOWY_CRM As Object = Nothing
                                Dim _DODATKOWY_KH As Object = Nothing
                                Dim _DODATKOWY_OBD As Object = Nothing
                                Dim _DODATKOWY_OW As Object = Nothing
                                Dim _DODATKOWY_ST As Object = Nothing

                                For Each __ In Moduly_Vektor
                                    Select Case __.Trim
                                        Case "PODSTAWOWY"
                                            _PODSTAWOWY = True
                                        Case "FINANSEBASIC"
                                            _FINANSEBASIC = True
                                        Case "FINANSEPRO"
                                            _FINANSEPRO = True
                                        Case "LOGISTYKABASIC"
                                            _LOGISTYKABASIC = True
                                        Case "LOGISTYKAPRO"
                                            _LOGISTYKAPRO = True
                                        Case "RETAILBASIC"
                                            _RETAILBASIC = True
                                        Case "RETAILPRO"
                                            _RETAILPRO = True
                                        Case "HRBASIC"
                                            _HRBASIC = True
                                        Case "HRPRO"
                                            _HRPRO = True
                                        Case "DODATKOWY_FA"
                                            _DODATKOWY_FA = True
                                        Case "DODATKOWY_CRM"
                                            _DODATKOWY_CRM = True
                                        Case "DODATKOWY_KH"
                                            _DODATKOWY_KH = True
                                        Case "DODATKOWY_OBD"
                                            _DODATKOWY_OBD = True
                                        Case "DODATKOWY_OW"
                                            _DODATKOWY_OW = True
                                        Case "DODATKOWY_ST"
                                            _DODATKOWY_ST = True
                                    End Select
                                Next

                                ' As with Login, each flag's position in this call decides which
                                ' module it requests.
                                Login = OPTApplication.LoginSubscription(_LOGIN, _PASS, _BAZA, _PODSTAWOWY, _FINANSEBASIC, _FINANSEPRO, _LOGISTYKABASIC, _LOGISTYKAPRO, _RETAILBASIC, _RETAILPRO, _HRBASIC, _HRPRO, _DODATKOWY_FA, _DODATKOWY_CRM, _DODATKOWY_KH, _DODATKOWY_OBD, _DODATKOWY_OW, _DODATKOWY_ST)

                            End If
                        Else

                            ' With no modules configured, every optional flag is Missing.Value, so
                            ' the operator's own settings decide the modules.
                            Login = OPTApplication.Login(_LOGIN, _PASS, _BAZA, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value)

                        End If
                    Catch ex As Exception
                        ' jeżeli coś jest nie tak z modułami - logowanie wg ustawień operatora

                        Login = OPTApplication.Login(_LOGIN, _PASS, _BAZA, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value)

                        ' The module problem is logged and the login goes on with the fallback.
                        If Not IsNothing(ex.InnerException) Then
                            ' The inner exception's message is added when there is one, because
                            ' the outer message alone may not show the cause.
                            _writeFileLOG("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, _form)
                        Else
                            _writeFileLOG("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & ex.Message, _form)
                        End If

                    End Try

                    ' A non-empty HASP description stops the login before a session is created; the login is undone.
                    If OPTApplication.HASPErrorDesc.Trim <> "" Then
                        ' The description is copied before logging out, because
                        ' Wylogowanie_Z_Optimy sets OPTApplication to Nothing.
                        Dim _HASPErrorDesc As String = OPTApplication.HASPErrorDesc.Trim
                        Wylogowanie_Z_Optimy(_form)
                        Return Return_Blad("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & _HASPErrorDesc)
                    End If

                    ' Sesja and Login are module-level and shared with the rest of
                    ' GenerujDokumenty. Wylogowanie_Z_Optimy clears Login but not Sesja.
                    Sesja = Login.CreateSession

                    ' An empty Return_OK marks success; every other exit from this function goes
                    ' through Return_Blad.
                    Return Return_OK("")

                Catch ex As Exception

                    ' This catches failures in the directory change, the COM creation, the
                    ' fallback login or CreateSession. Each one is undone so the licence is not
                    ' left locked.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("#CBłąd logowania do Optimy! " & vbNewLine & ex.Message)

                End Try

            Catch ex As Exception

                ' This is reached when Zablokuj_LicencjeOPT itself throws, or when the inner catch
                ' block throws.
                Wylogowanie_Z_Optimy(_form)

                Return Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)

            End Try

        Else
            ' This covers a key with no permanent entry and no live table row, as well as a row
            ' that Czy_Sessja_Aktywna rejects.
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    ''' <summary>
    ''' Can be called in any state. If OPTApplication is already Nothing, LoginOut fails silently
    ''' and UnlockApp throws, but the outer catch still calls Zwolnij_LicencjeOPT.
    ''' </summary>
    Sub Wylogowanie_Z_Optimy(_form As Object)

        Try

            Try
                ' LoginOut errors are ignored so that UnlockApp and the licence release still run
                ' when no login succeeded.
                OPTApplication.LoginOut()
            Catch ex As Exception
            End Try

            ' Login is cleared before UnlockApp, so it ends up Nothing even if UnlockApp throws.
            Login = Nothing
            OPTApplication.UnlockApp()
            OPTApplication = Nothing
            Zwolnij_LicencjeOPT(_form)

        Catch ex As Exception

            ' On this path OPTApplication may stay set, but the licence is still released.
            Zwolnij_LicencjeOPT(_form)

        End Try

    End Sub

End Module
