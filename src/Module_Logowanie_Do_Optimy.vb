''' <summary>
''' Logs a user in through a new CDNBase.Application object and leaves the application, its login
''' and the session in shared members of GenerujDokumenty, where other code reads them. The single
''' function sets the working directory and an optional HASPServerCommandLine. It then builds a
''' login from the configured module list and checks HASPErrorDesc before creating the session.
''' Every failure path calls GenerujDokumenty.Wylogowanie_Z_Optimy and returns text from
''' Return_Blad, while success returns Return_OK(""). Key numbers and module problems are written
''' through _writeFileLOG, with the caller's _form passed along.
''' </summary>
Public Module Module_Logowanie_Do_Optimy

    ''' <summary>
    ''' The result is whatever string Return_OK or Return_Blad builds, so callers must tell success
    ''' from failure through those helpers rather than by catching exceptions. pU and pB are passed
    ''' to both the key-type check and every login call, and pP only to the login calls.
    ''' </summary>
    Public Function Optima_Logowanie(ByVal pU As String, ByVal pP As String, ByVal pB As String, _form As Object) As String
        Try
            Try

                'Uruchomienie aplikacji
                'LOGOWANIE DO AKTUALNEJ KONFIGURACJI

                Environment.CurrentDirectory = My.Settings._Sciezka_Do_Optimy
                ' Both the process directory and the My.Computer.FileSystem directory are set
                ' before the application object is created, so it is constructed with the
                ' configured path current. This is process-wide, so relative paths elsewhere in
                ' the program resolve against it afterwards.
                My.Computer.FileSystem.CurrentDirectory = Environment.CurrentDirectory
                ' A new object replaces any earlier one in the shared field on every call. The
                ' later login, the key-number logging and the logout all read it from there.
                GenerujDokumenty.OPTApplication = New CDNBase.Application
                Dim Serwer_HASP As String = My.Settings.Serwer_HASP.ToString.Trim
                ' A blank or whitespace-only setting leaves the object's default server command
                ' line untouched.
                If Serwer_HASP <> "" Then
                    GenerujDokumenty.OPTApplication.HASPServerCommandLine = Serwer_HASP
                End If
                Try
                    ' When no modules are configured, the code skips both the key-type check and
                    ' the module flags and goes straight to the three-argument login.
                    If My.Settings.Wymagane_moduły_Optimy.ToString.Trim <> "" Then
                        ' Entries are uppercased and trimmed before the Select, so "KP; FA" selects
                        ' FA too. Empty entries from ";;" are ignored.
                        Dim modulyOptimy() As String = My.Settings.Wymagane_moduły_Optimy.ToString.Trim.ToUpper.Split(";"c)
                        ' A key type of 1 selects the subscription licence names further down, and
                        ' any other value selects the classic module codes. For example, "KP;FA"
                        ' under a non-1 key sets kp and fa. Under a key type of 1 the same text
                        ' matches nothing, so every licence argument stays Nothing.
                        If GenerujDokumenty.OPTApplication.IsSubscriptionKeyTypeForCompany(pU, pB) <> 1 Then

                            ' Every flag starts False. Unknown codes fall through the Select
                            ' untouched, and a code listed twice just sets its flag again.
                            Dim kp, kh, st, fa, mag, pk, pkplus, anl, crm, crmplus, kh_plus, det, biu, srw, obd, kb, kbplus, haplus As Boolean
                            kp = False
                            kh = False
                            st = False
                            fa = False
                            mag = False
                            pk = False
                            pkplus = False
                            anl = False
                            crm = False
                            crmplus = False
                            kh_plus = False
                            det = False
                            biu = False
                            srw = False
                            obd = False
                            kb = False
                            kbplus = False
                            haplus = False

                            For Each m In modulyOptimy

                                Select Case m.Trim
                                    Case "KP"
                                        kp = True
                                    Case "KH"
                                        kh = True
                                    Case "ST"
                                        st = True
                                    Case "FA"
                                        fa = True
                                    ' Two spellings map to the same flag.
                                    Case "MAG", "HA"
                                        mag = True
                                    Case "PK"
                                        pk = True
                                    Case "PK+"
                                        pkplus = True
                                    Case "ANL"
                                        anl = True
                                    Case "CRM"
                                        crm = True
                                    Case "CRM+"
                                        crmplus = True
                                    Case "KH+"
                                        kh_plus = True
                                    Case "DET"
                                        det = True
                                    Case "BIU"
                                        biu = True
                                    Case "SRW"
                                        srw = True
                                    Case "OBD"
                                        obd = True
                                    Case "KB"
                                        kb = True
                                    Case "KB+"
                                        kbplus = True
                                    Case "HA+"
                                        haplus = True
                                End Select
                            Next

                            ' The argument order is not the declaration order: kh_plus follows kh,
                            ' crm comes before anl, and crmplus is last. Because these are
                            ' positional Booleans, reordering them would silently request
                            ' different modules.
                            GenerujDokumenty.Login = GenerujDokumenty.OPTApplication.Login(pU, pP, pB, kp, kh, kh_plus, st, fa, mag, pk, pkplus, crm, anl, det, biu, srw, obd, kb, kbplus, haplus, crmplus)
                        Else

                            ' These stay Nothing rather than False when their name is not listed.
                            ' As a result, only the listed licences reach LoginSubscription as
                            ' True, and every other one is passed as Nothing.
                            Dim _Licencja_Regularna As System.Object = Nothing
                            Dim _Licencja_FinanseBasic As System.Object = Nothing
                            Dim _Licencja_FinanseProfessional As System.Object = Nothing
                            Dim _Licencja_LogistykaBasic As System.Object = Nothing
                            Dim _Licencja_LogistykaProfessional As System.Object = Nothing
                            Dim _Licencja_RetailBasic As System.Object = Nothing
                            Dim _Licencja_RetailProfessional As System.Object = Nothing
                            Dim _Licencja_HR_PAY_Basic As System.Object = Nothing
                            Dim _Licencja_HR_PAY_Professional As System.Object = Nothing
                            Dim _DodatkowyModuł_FA As System.Object = Nothing
                            Dim _DodatkowyModuł_CRM As System.Object = Nothing
                            Dim _DodatkowyModuł_KH As System.Object = Nothing
                            Dim _DodatkowyModuł_OBD As System.Object = Nothing
                            Dim _DodatkowyModuł_Obieg_Dokumentów As System.Object = Nothing
                            Dim _DodatkowyModuł_Menadżer_Serwisu As System.Object = Nothing

                            ' As in the classic branch, entries are trimmed, so spaces after ';'
                            ' are accepted.
                            For Each m In modulyOptimy
                                Select Case m.Trim
                                    Case "PODSTAWOWY"
                                        _Licencja_Regularna = True
                                    Case "FINANSEBASIC"
                                        _Licencja_FinanseBasic = True
                                    Case "FINANSEPRO"
                                        _Licencja_FinanseProfessional = True
                                    Case "LOGISTYKABASIC"
                                        _Licencja_LogistykaBasic = True
                                    Case "LOGISTYKAPRO"
                                        _Licencja_LogistykaProfessional = True
                                    Case "RETAILBASIC"
                                        _Licencja_RetailBasic = True
                                    Case "RETAILPRO"
                                        _Licencja_RetailProfessional = True
                                    Case "HRBASIC"
                                        _Licencja_HR_PAY_Basic = True
                                    Case "HRPRO"
                                        _Licencja_HR_PAY_Professional = True
                                    Case "DODATKOWY_FA"
                                        _DodatkowyModuł_FA = True
                                    Case "DODATKOWY_CRM"
                                        _DodatkowyModuł_CRM = True
                                    ' Both spellings set the same flag.
                                    Case "DODATKOWY_KH", "KDODATKOWY_KH"
                                        _DodatkowyModuł_KH = True
                                    Case "DODATKOWY_OBD"
                                        _DodatkowyModuł_OBD = True
                                    Case "DODATKOWY_OW"
                                        _DodatkowyModuł_Obieg_Dokumentów = True
                                    Case "DODATKOWY_ST"
                                        _DodatkowyModuł_Menadżer_Serwisu = True
                                End Select
                            Next
                            ' The positional order here must match LoginSubscription, just as the
                            ' classic flags must match Login.
                            GenerujDokumenty.Login = GenerujDokumenty.OPTApplication.LoginSubscription(pU, pP, pB, _Licencja_Regularna, _Licencja_FinanseBasic, _Licencja_FinanseProfessional, _Licencja_LogistykaBasic, _Licencja_LogistykaProfessional, _Licencja_RetailBasic, _Licencja_RetailProfessional, _Licencja_HR_PAY_Basic, _Licencja_HR_PAY_Professional, _DodatkowyModuł_FA, _DodatkowyModuł_CRM, _DodatkowyModuł_KH, _DodatkowyModuł_OBD, _DodatkowyModuł_Obieg_Dokumentów, _DodatkowyModuł_Menadżer_Serwisu)
                        End If
                    Else
                        GenerujDokumenty.Login = GenerujDokumenty.OPTApplication.Login(pU, pP, pB)
                    End If

                Catch _err As Exception
                    ' Any failure in the module path falls back to login by operator settings. The
                    ' module problem is logged and the login goes on with the fallback. If this
                    ' call throws, the exception reaches the outer catch.
                    GenerujDokumenty.Login = GenerujDokumenty.OPTApplication.Login(pU, pP, pB)
                    ' The key numbers are logged after the fallback login, so they reflect the
                    ' object's state following that second attempt.
                    _writeFileLOG(" chyba użyty numer klucza HASP :" & GenerujDokumenty.OPTApplication.HASPKeyNumber & " / " & GenerujDokumenty.OPTApplication.HASPKeyNumberEx, _form)
                    ' The inner exception's message is appended only when one exists, which avoids
                    ' dereferencing Nothing.
                    If Not IsNothing(_err.InnerException) Then
                        _writeFileLOG("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & _err.Message & vbNewLine & _err.InnerException.Message, _form)
                    Else
                        _writeFileLOG("#CBłąd logowania do Optimy - problem z modułami - logowanie wg ustawień operatora! " & vbNewLine & _err.Message, _form)
                    End If
                End Try

                ' A non-blank HASPErrorDesc is treated as a failed login even when no exception
                ' occurred. The session is then never created.
                If GenerujDokumenty.OPTApplication.HASPErrorDesc.Trim <> "" Then
                    _writeFileLOG(" chyba użyty numer klucza HASP :" & GenerujDokumenty.OPTApplication.HASPKeyNumber & " / " & GenerujDokumenty.OPTApplication.HASPKeyNumberEx, _form)
                    ' The description is copied into a local before logout, so the returned
                    ' message does not read the application object after Wylogowanie_Z_Optimy has
                    ' run.
                    Dim _HASPErrorDesc As String = GenerujDokumenty.OPTApplication.HASPErrorDesc.Trim
                    GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad("#CHASPError (sprawdź w konfiguracji aplikacji ustawienia wymaganych modułów): " & _HASPErrorDesc)
                End If
                ' Key numbers are logged on the success path as well.
                _writeFileLOG(" chyba użyty numer klucza HASP :" & GenerujDokumenty.OPTApplication.HASPKeyNumber & " / " & GenerujDokumenty.OPTApplication.HASPKeyNumberEx, _form)
                ' The session depends on GenerujDokumenty.Login having been set by one of the
                ' login calls above. If no login call assigned it, the failure lands in the catch
                ' below.
                GenerujDokumenty.Sesja = GenerujDokumenty.Login.CreateSession
                Return Return_OK("")
            Catch ex As Exception
                ' This catch covers a failing fallback login, HASPErrorDesc access, logging and
                ' CreateSession. Each case logs out first and then returns a "#C"-prefixed
                ' message.
                GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
                Return Return_Blad("#CBłąd logowania do Optimy! " & vbNewLine & ex.Message)
            End Try
        Catch ex2 As Exception
            ' Catches exceptions raised inside the inner handlers, for example a failing logout in
            ' the catch above. This message has no "#C" prefix.
            GenerujDokumenty.Wylogowanie_Z_Optimy(_form)
            ' The outer handler repeats the logout call, which can throw again. Any exception from
            ' this handler leaves the function to the caller.
            Return Return_Blad("BŁĄD logowania do Optimy! " & ex2.Message)
        End Try

    End Function

End Module
